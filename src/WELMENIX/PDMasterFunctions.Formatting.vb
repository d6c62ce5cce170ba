' Formats numbers, dates and times for display, turns user-entered dates into a storage order, and
' checks form input, all driven by class-level settings. The flag skipnumfmt chooses between the
' framework's culture formatting and a hand-built layout from cursep1, curdec1, dateplaces1 and
' datesep1, which is used when the flag equals "false". checkForm adds list-item error markup to
' formerror, using savedate, SaveNum and savecurr to test values, while checkchr returns its
' markup instead. Error texts come from geterrtext, which opens a language node, reads its systext
' tag and closes the node again.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Math
Imports System.Security.Cryptography
Imports System.Net.Mail

Namespace WELMENIX
Partial Public Class PDMasterFunctions
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Gives two decimals. Outside the "false" mode FormatNumber uses no digit grouping, while the
    ''' manual path groups the integer part with cursep1 and keeps whatever fraction the input had.
    ''' </summary>
    Public Function showNumC(ByVal numin As String) As String
        Dim n As Integer = 0
        Dim n2 As Integer = 0
        Dim n1 As Integer
        Dim carry0 As Integer

            If skipnumfmt <> "false" Then
                showNumC = FormatNumber(checkNullN(numin), 2, , , TriState.False)
 
            Else
                Dim carry1 As String
                Dim carry5 As String
                ' A minus sign is taken off first, so it is not grouped as a digit and "-0.5" keeps it.
                Dim carrysign As String = ""
                If Left(numin, 1) = "-" Then carrysign = "-" : numin = Mid(numin, 2)
                n = Len(Fix(numin) & "")
                n2 = Len(numin & "")
                carry1 = ""
                carry0 = Fix(numin) & ""
                ' Digits are read right to left, one per pass, and the last pass at n1 = n reads
                ' an empty string. A separator goes in after the third, sixth, ninth and twelfth
                ' digit only when more digits follow, so "1234567.5" builds 1,234,567.
                For n1 = 0 To n
                    carry1 = Right(Left(carry0, n - n1), 1) & carry1
                    If (n1 = 2 Or n1 = 5 Or n1 = 8 Or n1 = 11) And n1 < n - 1 Then
                        carry1 = cursep1 & carry1
                    End If
                Next
                ' The fraction is everything after the one-character decimal point of the input,
                ' so "1234567.5" gives n2 = 9, n = 7 and a fraction of "5". A whole number gets
                ' "00".
                If (n2 > n) Then
                    carry5 = carry1 & curdec1 & Right(numin, n2 - n - 1)
                Else
                    carry5 = carry1 & curdec1 & "00"
                End If
                ' A single fractional digit is padded with a zero, turning 1,234,567.5 into
                ' 1,234,567.50.
                If Left(Right(carry5, 2), 1) = curdec1 Then carry5 = carry5 & "0"
                ' The sign taken off above goes back in front of the grouped digits.
                carry5 = carrysign & carry5
                showNumC = carry5
            End If
    End Function

    ''' <summary>
    ''' Empty or null input gives an empty string before any conversion is tried.
    ''' </summary>
    Public Function showdate(ByVal strin) As String
        Dim dateary As Array
        Dim n As Integer
        If (strin & "") = "" Then
            showdate = ""
        Else
            If skipnumfmt <> "false" Then
                showdate = FormatDateTime(CDate(strin), DateFormat.ShortDate)
            Else
                Dim d As DateTime = Convert.ToDateTime(strin)
                ' Parts follow the order in dateplaces1 with no zero padding, and datesep1 goes
                ' after the first two. With "d,m,y" and "/", day 5 of month 3 comes out as 5/3/
                ' followed by the year.
                dateary = Split(dateplaces1, ",")
                Dim carry0 As String
                carry0 = ""
                For n = 0 To UBound(dateary)
                    If dateary(n) = "m" Then carry0 = carry0 & d.Month
                    If dateary(n) = "d" Then carry0 = carry0 & d.Day
                    If dateary(n) = "y" Then carry0 = carry0 & d.Year
                    If n < 2 Then carry0 = carry0 & datesep1
                Next
                showdate = carry0

            End If
        End If
    End Function

    ''' <summary>
    ''' Returns a time only outside the "false" mode. In the hand-formatted mode the result is
    ''' always empty.
    ''' </summary>
    Public Function showtime(ByVal strin) As String
        If skipnumfmt = "false" Then
            showtime = ""
            Exit Function
        End If
        If (strin & "") = "" Then
            showtime = ""
        Else
            showtime = Convert.ToDateTime(strin).ToShortTimeString()
        End If
    End Function

    ''' <summary>
    ''' Each later failing check overwrites err_msg, so one call adds at most one message to
    ''' formerror. The last failing check in the order type, address shape, length, angle brackets
    ''' is the one kept.
    ''' </summary>
    Public Sub checkForm(ByVal finput As String, ByVal fname As String, ByVal ftype As String, ByVal fmin As Integer, ByVal fmax As Integer)
        setPDshopculture()
        Dim n As Integer
        Dim err_msg As String
        err_msg = ""
        ' Each text falls back to an English default when the language lookup returns empty.
        Dim errnvtext As String = geterrtext("invalid")
        If errnvtext = "" Then errnvtext = "Invalid"
        Dim errfdtext As String
        errfdtext = geterrtext("incorrectdate")
        If errfdtext = "" Then errfdtext = "Date is not a valid date"
        Dim errinvtext As String
        Dim errshorttext As String
        Dim errlongtext As String
        Dim errspectext As String

        errinvtext = geterrtext(("invalid"))
        If errinvtext = "" Then errinvtext = "Invalid"
        errshorttext = geterrtext("tooshort")
        If errshorttext = "" Then errshorttext = "Too Short"
        errlongtext = geterrtext("toolong")
        If errlongtext = "" Then errlongtext = "This is too long"
        errspectext = geterrtext("specialcharacters")
        If errspectext = "" Then errspectext = "This contains invalid characters"

        ' The value is converted with the same routines used for saving, so a number or date is
        ' valid only if its saved form is.
        If ftype = "number" Then
            If IsNumeric(SaveNum(finput)) = False Then
                err_msg = ("<li class=""alert_orange"">" & fname & " - " & errnvtext)
            End If
        End If
        If ftype = "currency" Then
            If IsNumeric(savecurr(finput)) = False Then
                err_msg = ("<li class=""alert_orange"">" & fname & " - " & errnvtext)
            End If
        End If

        If ftype = "date" Then
            If IsDate(savedate(finput)) = False Then
                err_msg = "<li class=""alert_orange"">" & fname & " - " & errfdtext
            End If
        End If


        If ftype = "s3l" And Len(finput) > 0 Then
            Dim siok As Integer
            siok = 1
            If Len(finput) < 6 Or InStr(finput, ("@"), vbBinaryCompare) = 0 Or InStr(Trim(finput), ("%20"), vbBinaryCompare) > 0 Then
                siok = 0
            Else
                If InStr(StrReverse(finput), ("."), vbBinaryCompare) <> 3 And InStr(StrReverse(finput), ("."), vbBinaryCompare) <> 4 And InStr(StrReverse(finput), ("."), vbBinaryCompare) <> 5 Then siok = 0
            End If
            If siok = 0 Then
                err_msg = "<li class=""alert_orange"">" & fname & " - " & errinvtext
            End If
        End If

        ' Length limits are checked on the raw text, and an fmax of 0 means no upper limit.
        If Len(finput) < fmin Then
            err_msg = "<li class=""alert_orange"">" & fname & " - " & errshorttext
        End If
        If Len(finput) > fmax And fmax <> 0 Then
            err_msg = "<li class=""alert_orange"">" & fname & " - " & errlongtext
        End If

        Dim sp(2) As String
        sp(1) = "<"
        sp(2) = ">"
        For n = 1 To UBound(sp)
            If InStr(LCase(finput), sp(n), vbBinaryCompare) > 0 Then
                err_msg = "<li class=""alert_orange"">" & fname & " - " & errspectext
            End If
        Next

        ' formerror is appended to, not reset, so callers can collect messages from several fields
        ' before showing them.
        formerror = formerror & err_msg
    End Sub


    ''' <summary>
    ''' Returns the markup instead of adding it to formerror. Its text has no English fallback, so
    ''' an empty lookup leaves only the field name and dash.
    ''' </summary>
    Public Function checkchr(ByVal strin As String, ByVal fchrname As String) As String

        Dim n As Integer
        n = 0
        If InStr(strin, Chr(34), vbBinaryCompare) > 0 Then n = 1 '  Chr(34)
        If InStr(strin, Chr(39), vbBinaryCompare) > 0 Then n = 1 '  Chr(39)
        If InStr(strin, Chr(40), vbBinaryCompare) > 0 Then n = 1 '  Chr(40)
        If InStr(strin, Chr(41), vbBinaryCompare) > 0 Then n = 1 '  Chr(41)
        If InStr(strin, ";", vbBinaryCompare) > 0 Then n = 1 '  Chr(59)
        If InStr(strin, ("<"), vbBinaryCompare) > 0 Then n = 1 '  Chr(60)
        If InStr(strin, Chr(132), vbBinaryCompare) > 0 Then n = 1
        If InStr(strin, Chr(147), vbBinaryCompare) > 0 Then n = 1
        If InStr(strin, Chr(148), vbBinaryCompare) > 0 Then n = 1
        If InStr(strin, (""""), vbBinaryCompare) > 0 Then n = 1
        If InStr(strin, ("@"), vbBinaryCompare) > 0 Then n = 1
        If InStr(strin, ("<"), vbBinaryCompare) > 0 Then n = 1
        If InStr(strin, (">"), vbBinaryCompare) > 0 Then n = 1
        If InStr(strin, ("%"), vbBinaryCompare) > 0 Then n = 1
        If n = 1 Then
            checkchr = "<li class=""alert_orange"">" & fchrname & " - " & geterrtext("specialcharacters")
        Else
            checkchr = ""
        End If
    End Function

    ''' <summary>
    ''' Rewrites a date from the entry order in dateplaces1 and datesep1 into the order in
    ''' dateplaces2, joined by datesep2.
    ''' </summary>
    Public Function savedate(ByVal strin As String) As String
        Dim n, n1 As Integer
        Dim dateary As Array
        Dim dateo As Array
        Dim datear1 As Array

        ' Outside the "false" mode the text passes through unchanged, except for mysql. There the
        ' storage layout is forced to year-month-day with "-" by overwriting the shared
        ' dateplaces2 and datesep2 fields.
        If skipnumfmt <> "false" And dbtype <> "mysql" Then
            savedate = strin
        Else
            If skipnumfmt <> "false" And dbtype = "mysql" Then
                dateplaces2 = "y,m,d"
                datesep2 = "-"
            End If
            dateo = Split(strin, datesep1)
            datear1 = Split(dateplaces1, ",")
            dateary = Split(dateplaces2, ",")

            Dim carry0 As String
            carry0 = ""

            ' Anything not splitting into exactly three parts gives an empty string, which IsDate
            ' in checkForm rejects.
            If UBound(dateo) <> 2 Then
                savedate = ""
                Exit Function
            Else
                Dim x As String
                ' For each output slot the inner loop finds the input part with the same label.
                ' With entry "d,m,y" and "/" and storage "y,m,d" and "-", "5/3/99" becomes
                ' "99-3-5". Non-numeric parts become empty strings.
                For n = 0 To UBound(dateo)
                    x = dateary(n)
                    For n1 = 0 To UBound(dateo)
                        If Not IsNumeric(dateo(n1)) Then dateo(n1) = ""
                        If x = datear1(n1) Then
                            If n < 2 Then
                                carry0 = carry0 & dateo(n1) & datesep2
                            Else
                                carry0 = carry0 & dateo(n1)
                            End If
                        End If
                    Next
                Next
                savedate = carry0
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads the systext tag under showmessage/vfield, or gives an empty string when that node
    ''' cannot be opened. The node is closed in both cases.
    ''' </summary>
    Function getsystext(ByVal vfield As String) As String
        Dim resx As String
        resx = openlangnode("showmessage" & "/" & vfield)
        If Not resx = True Then
            getsystext = ""
        Else
            getsystext = Readlangtag("systext")
        End If
        closelangnode()
    End Function

    ''' <summary>
    ''' Does the same lookup under errors/vfield, and removes every case-sensitive "/xqz" from the
    ''' text.
    ''' </summary>
    Function geterrtext(ByVal vfield As String) As String
        Dim resx As String
        resx = openlangnode("errors" & "/" & vfield)
        If Not resx = True Then
            geterrtext = ""
        Else
            geterrtext = Replace(Readlangtag("systext"), "/xqz", "", 1, , vbBinaryCompare)
        End If
        closelangnode()
    End Function

End Class
End Namespace
