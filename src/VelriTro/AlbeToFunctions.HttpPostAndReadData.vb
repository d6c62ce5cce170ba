' Sends HTTP POSTs and returns the response body, builds time- and random-based sequence strings
' and short affiliate codes, and reads named fields for the page. payflow_httppost takes its
' request ID header from getlongrandseq, so it needs no ID from the caller. ReadData, ReadDataN
' and ReadDataN2 hand off to the setup readers when readingpdsetup is 1. Otherwise they look the
' field up in ReadDataItem, and on an exception they report through showError and return "" or 0.
' The notry variants do the same lookup but let exceptions reach the caller.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Data
Imports System.Data.OleDb
Imports System.Text
Imports System.IO
Imports System.Web.Configuration
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Neither POST helper catches anything, so connection failures, timeouts and error statuses
    ''' raised by GetResponse reach the caller as exceptions. The body is the whole response read as
    ''' text.
    ''' </summary>
    Public Function httppost(ByVal surl As String, ByVal sdata As String) As String
        Dim req As System.Net.HttpWebRequest = System.Net.WebRequest.Create(surl)
        req.Method = "POST"
        req.ContentType = "application/x-www-form-urlencoded"
        req.Timeout = 30000

        ' Closing the writer closes the request stream, and that has to happen before GetResponse
        ' is called.
        Dim objStream = New StreamWriter(req.GetRequestStream())
        objStream.Write(sdata)
        objStream.Close()

        Dim response As System.Net.HttpWebResponse = req.GetResponse()
        Dim objReader = New StreamReader(response.GetResponseStream())

        Dim RData As String
        RData = objReader.ReadToEnd()
        objReader.Close()
        response.Close()

        httppost = RData
    End Function
    ''' <summary>
    ''' Unlike httppost, this sets Content-Length explicitly, uses the name-value content type and a
    ''' 45-second timeout, and adds a fresh request ID header on every call.
    ''' </summary>
    Public Function payflow_httppost(ByVal surl As String, ByVal sdata As String) As String
        Dim req As System.Net.HttpWebRequest = System.Net.WebRequest.Create(surl)
        req.Method = "POST"
        ' This is the UTF-8 byte count, matching the bytes the StreamWriter sends.
        req.ContentLength = Encoding.UTF8.GetByteCount(sdata)
        req.ContentType = "text/namevalue"
        req.Timeout = 45000
        ' getlongrandseq returns 16 to 30 characters, so taking the first 30 never cuts it.
        req.Headers.Add("X-VPS-Request-ID", Left(getlongrandseq, 30))
        ' The gateway is allowed 45 seconds, the same as req.Timeout above.
        req.Headers.Add("X-VPS-CLIENT-TIMEOUT", "45")
        Dim objStream = New StreamWriter(req.GetRequestStream())
        objStream.Write(sdata)
        objStream.Flush()
        objStream.Close()

        Dim response As System.Net.HttpWebResponse = req.GetResponse()
        Dim objReader = New StreamReader(response.GetResponseStream())

        Dim RData As String
        RData = objReader.ReadToEnd()
        objReader.Close()
        response.Close()

        payflow_httppost = RData
    End Function
    ''' <summary>
    ''' Starts from the current culture's short date, strips separators, applies the table
    ''' replacements, drops spaces and AM/PM, and then reverses the text. For example, "3/7/2024"
    ''' gives "372024" and then "420273", assuming none of the table replacements match.
    ''' </summary>
    Public Function getshortdateseq() As String
        Dim tn As DateTime = DateTime.Now
        Dim sRet As String

        sRet = UCase(tn.ToShortDateString)
        sRet = Replace(sRet, "/", "")
        sRet = Replace(sRet, ":", "")
        sRet = Replace(sRet, "\", "")
        sRet = Replace(sRet, StringTable.GetString(108269), StringTable.GetString(25437))
        sRet = Replace(sRet, StringTable.GetString(108278), StringTable.GetString(25440))
        sRet = Replace(sRet, StringTable.GetString(108287), StringTable.GetString(25421))
        sRet = Replace(sRet, " ", "")
        sRet = Replace(sRet, StringTable.GetString(9823), "")
        sRet = Replace(sRet, "AM", "")
        sRet = Replace(sRet, "PM", "")
        sRet = StrReverse(sRet)

        getshortdateseq = sRet
    End Function
    ''' <summary>
    ''' Seeding from a new Guid's hash gives each call its own seed, even for calls in the same
    ''' clock tick. Each of the three random values is between 0 and 49,999,999.
    ''' </summary>
    Public Function getrandseq() As String
        Dim sRet As String
        Dim dRN1 As Double
        Dim dRN2 As Double
        Dim dRN3 As Double
        Dim randy As New Random(Guid.NewGuid().GetHashCode())
        dRN1 = randy.Next(50000000)
        dRN2 = randy.Next(50000000)
        dRN3 = randy.Next(50000000)
        Dim tn As DateTime = DateTime.Now
        Dim format As String
        ' hh is the 12-hour clock, so the formatted date is 14 digits.
        format = "yyMMddhhmmssff"
        Dim dd As String = tn.ToString(format)
        ' If the formatted date has anything other than digits, the third random value takes its
        ' place.
        If Not IsNumeric(dd) Then
            dd = dRN3
        End If

        ' For example, "24030709150512" followed by 1234567 and 42 gives 23 characters, which is
        ' under the 24-character cap and is kept whole.
        sRet = Left(dd & dRN1 & dRN2, 24)

        getrandseq = sRet
    End Function
    ''' <summary>
    ''' The random values come first here and the date comes last. Each random value is 1 to 8
    ''' digits and the date is 14, so the result is 16 to 30 characters and the 49-character cap
    ''' never applies.
    ''' </summary>
    Public Function getlongrandseq() As String
        Dim sRet As String
        Dim dRN1 As Double
        Dim dRN2 As Double
        Dim dRN3 As Double
        Dim randy As New Random(Guid.NewGuid().GetHashCode())
        dRN1 = randy.Next(50000000)
        dRN2 = randy.Next(50000000)
        dRN3 = randy.Next(50000000)
        Dim tn As DateTime = DateTime.Now
        Dim format As String
        format = "yyMMddhhmmssff"
        Dim dd As String = tn.ToString(format)
        If Not IsNumeric(dd) Then
            dd = dRN2
        End If

        sRet = Left(dRN1 & dRN3 & dd, 49)

        getlongrandseq = sRet
    End Function
    Public Function createaffillink(ByVal zaffilurl As String) As String
        Dim dRN1 As Double
        Dim dRN2 As Double
        ' This Random uses the default time-based seed rather than a Guid-based one.
        Dim randy As New Random
        dRN1 = randy.Next(50000)
        Dim tn As DateTime = DateTime.Now
        Dim sRet As String
        Dim ddate As String = UCase(tn.ToString)
        ddate = Replace(ddate, "/", "")
        ddate = Replace(ddate, ":", "")
        ddate = Replace(ddate, " ", "")
        ddate = Replace(ddate, StringTable.GetString(9823), "")
        ddate = Replace(ddate, "AM", "")
        ddate = Replace(ddate, "PM", "")

        Dim zurl As String = zaffilurl
        zurl = Replace(zurl, "http://", "")
        zurl = Replace(zurl, StringTable.GetString(9676), "")
        zurl = Replace(zurl, StringTable.GetString(9823), "")
        Dim zlenn As Integer
        zlenn = Len(zurl)
        ' Left returns the whole string when it is shorter than the requested length, so both
        ' branches give the same prefix.
        If zlenn > 4 Then
            sRet = Left(UCase(zurl), 5) & dRN1
        Else
            sRet = Left(UCase(zurl), zlenn) & dRN1
        End If

        createaffillink = sRet
    End Function

    ''' <summary>
    ''' Field reader that returns text: it routes to the setup data, to the demo substitutes, or to
    ''' ReadDataItem.
    ''' </summary>
    Public Function ReadData(ByVal sfield As String) As String
        If readingpdsetup = 1 Then
            ReadData = ReadSetupData(sfield)
        Else
            ' Demo substitution applies only when demomode is exactly "YES" and adminlevel is 0 or
            ' more. Every check runs, so when more than one matches, the last match wins.
            If demomode = "YES" And adminlevel > -1 Then
                ' this is deliberate obfuscation in the demo mode so login info cannot be hacked
                ReadData = ""
                If sfield = StringTable.GetString(22154) Then ReadData = StringTable.GetString(22171)
                If sfield = StringTable.GetString(22190) Then ReadData = StringTable.GetString(22201)
                If sfield = StringTable.GetString(22226) Then ReadData = StringTable.GetString(22241)
                If sfield = StringTable.GetString(22274) Then ReadData = StringTable.GetString(22287)
                If sfield = StringTable.GetString(22294) Then ReadData = StringTable.GetString(22171)
                If sfield = StringTable.GetString(22305) Then ReadData = StringTable.GetString(22171)
                If sfield = StringTable.GetString(22318) Then ReadData = StringTable.GetString(22171)
                If sfield = StringTable.GetString(22335) Then ReadData = StringTable.GetString(22356)
                If sfield = StringTable.GetString(22391) Then ReadData = StringTable.GetString(22171)
                If sfield = StringTable.GetString(22410) Then ReadData = StringTable.GetString(22427)
                If sfield = StringTable.GetString(22468) Then ReadData = StringTable.GetString(22483)
                If InStr(sfield, StringTable.GetString(22518)) > 0 Then ReadData = StringTable.GetString(22533)
                If InStr(sfield, StringTable.GetString(22564)) > 0 Then ReadData = StringTable.GetString(22579)
                If InStr(sfield, StringTable.GetString(22590)) > 0 Then ReadData = StringTable.GetString(22599)
                If InStr(sfield, StringTable.GetString(22618)) > 0 Then ReadData = StringTable.GetString(22629)
                If InStr(sfield, StringTable.GetString(22634)) > 0 Then ReadData = StringTable.GetString(22641)
                If InStr(sfield, StringTable.GetString(22652)) > 0 Then ReadData = StringTable.GetString(22667)
                If sfield = StringTable.GetString(22694) Then ReadData = StringTable.GetString(22703)
                If sfield = StringTable.GetString(22732) Then ReadData = StringTable.GetString(22171)
                If sfield = StringTable.GetString(22749) Then ReadData = StringTable.GetString(22766)
                If sfield = StringTable.GetString(23018) Then ReadData = StringTable.GetString(23037)
                If InStr(sfield, StringTable.GetString(23106)) > 0 Then ReadData = StringTable.GetString(22356)
                ' Only a non-empty substitute skips the lookup; when no check matches, the field
                ' is read normally below.
                If ReadData <> "" Then Exit Function
            End If
            Try
                ' Appending "" turns a Nothing item into an empty string before it reaches
                ' checkNull.
                ReadData = checkNull(ReadDataItem.item(sfield) & "")
            Catch ex As Exception
                ' A failed lookup is reported with the field name and gives an empty string, so
                ' callers cannot tell it apart from an empty field.
                showError(1, StringTable.GetString(23117), ex.Message, StringTable.GetString(23134) & sfield & " from database file Mysqldb.xml", "")
                ReadData = ""
            End Try
        End If
    End Function
    ''' <summary>
    ''' There is no try block and no "" append, so a missing field or an exception goes straight to
    ''' the caller.
    ''' </summary>
    Public Function ReadDatanotry(ByVal sfield As String) As String
        ReadDatanotry = checkNull(ReadDataItem.item(sfield))
    End Function
    Public Function ReadDataNnotry(ByVal sfield As String) As String
        ReadDataNnotry = checkNullN(ReadDataItem.item(sfield))
    End Function
    ''' <summary>
    ''' On success, the number from checkNullN is formatted with shownum; on failure, the result is
    ''' an empty string.
    ''' </summary>
    Public Function ReadDataN(ByVal sfield As String) As String
        If readingpdsetup = 1 Then
            ReadDataN = ReadSetupDataN(sfield)
        Else
            Try
                ReadDataN = shownum(checkNullN(ReadDataItem.item(sfield)))
            Catch ex As Exception
                showError(1, StringTable.GetString(23117), ex.Message, StringTable.GetString(23134) & sfield & " from database file Mysqldb.xml", "")
                ReadDataN = ""
            End Try
        End If
    End Function
    ''' <summary>
    ''' Returns the raw Double from checkNullN without formatting; a failed lookup is reported and
    ''' gives 0.
    ''' </summary>
    Public Function ReadDataN2(ByVal sfield As String) As Double
        If readingpdsetup = 1 Then
            ReadDataN2 = ReadSetupDataN2(sfield)
        Else
            Try
                ReadDataN2 = checkNullN(ReadDataItem.item(sfield))
            Catch ex As Exception
                showError(1, StringTable.GetString(23117), ex.Message, StringTable.GetString(23431) & sfield & " from database file Mysqldb21.xml - not a number", "")
                ReadDataN2 = 0
            End Try
        End If
    End Function
End Class
End Namespace
