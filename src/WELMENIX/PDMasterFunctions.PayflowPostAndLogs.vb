' Sends name-value payment requests by HTTP POST and returns the raw reply text. It also writes
' text data to files under a server folder and resets setup counters before re-encryption. Both
' write routines name files the same way: a random sequence goes before ".txt", so the name varies
' between calls. Write errors are swallowed, so a failed write never interrupts the caller.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.Security
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Security.Cryptography


Namespace WELMENIX
Partial Public Class PDMasterFunctions
    Inherits System.Web.UI.Page


    Public Overloads Function payflow_httppost(ByVal surl As String, ByVal sdata As String) As String
        ' Replace swaps every occurrence of each placeholder token in the payload before anything
        ' is sent.
        sdata = Replace(sdata, "EXPDATE", ExpdateReplacement)
        sdata = Replace(sdata, "ACCTNUM", AcctnumReplacement)
        sdata = Replace(sdata, "TRANSNUM", TransnumReplacement)

        Dim myWebRequest As HttpWebRequest = DirectCast(WebRequest.Create(surl), HttpWebRequest)

        myWebRequest.Method = "POST"
        ' Length is counted in UTF-8 bytes to match StreamWriter's default encoding; a different
        ' count would break the body write.
        myWebRequest.ContentLength = System.Text.Encoding.UTF8.GetByteCount(sdata)
        myWebRequest.ContentType = "text/namevalue"
        myWebRequest.Timeout = 30000

        ' The request ID is cut to 30 characters, and X-VPS-Timeout is in seconds to match the
        ' 30000 ms client timeout.
        myWebRequest.Headers.Add("X-VPS-Request-ID", Left(getlongrandseq(), 30))
        myWebRequest.Headers.Add("X-VPS-Timeout", "30")

        Dim myWebResponse As HttpWebResponse
        Dim Stream As StreamWriter = New StreamWriter(myWebRequest.GetRequestStream())
        Stream.Write(sdata)
        Stream.Close()


        Dim rr As String
        ' GetResponse throws on timeout or HTTP error, so such failures reach the caller as
        ' exceptions.
        myWebResponse = DirectCast(myWebRequest.GetResponse(), HttpWebResponse)
        Dim objStreamReader = New System.IO.StreamReader(myWebResponse.GetResponseStream())
        rr = objStreamReader.ReadToEnd()
        objStreamReader.Close()
        myWebResponse.Close()

        payflow_httppost = rr
    End Function

    Public Sub logdata(ByVal logname As String, ByVal fdata As String)
        Dim logpath As String = HttpContext.Current.Server.MapPath(pddownloadsfolder)
        Dim sf As String
        ' For example, "pay" and "pay.txt" both become "pay" plus the sequence plus ".txt". A name
        ' like "pay.log" gets no sequence and stays unchanged.
        If InStr(logname, ".") = 0 Then
            sf = logname & getrandseq() & ".txt"
        Else
            sf = Replace(logname, ".txt", getrandseq() & ".txt")
        End If


        Try
            Dim sw As StreamWriter
            ' Passing False overwrites any existing file, and ASCII writes non-ASCII characters as
            ' '?'.
            sw = New StreamWriter(logpath & sf, False, System.Text.Encoding.ASCII)
            sw.WriteLine(fdata)
            sw.Close()

        Catch ex As Exception
            HttpContext.Current.Server.ClearError()
        Finally


        End Try
    End Sub


    Public Sub WriteDataToFile(ByVal logname As String, ByVal logpath As String, ByVal fdata As String)
        Dim sf
        If InStr(logname, ".") = 0 Then
            sf = logname & getrandseq() & ".txt"
        Else
            sf = Replace(logname, ".txt", getrandseq() & ".txt")
        End If

        ' A path containing ":\" is used as given, so it must already end with a separator. Other
        ' paths are normalised, given a trailing "/" and mapped to disk.
        If InStr(logpath, ":\") = 0 Then
            logpath = fixfolderpaths(logpath, "/")

            ' The empty branch leaves the path unprefixed. Otherwise, a path not starting with "/"
            ' or "../" gets "../", so "logs" becomes "../logs/".
            If getWebConfigSetting("UseExactAbsolutePath") = "/" And adminlevel = -1 Then
            ElseIf Left(logpath, 1) <> "/" And Left(logpath, 3) <> "../" Then
                logpath = "../" & logpath
            End If

            If Right(logpath, 1) <> "/" Then
                logpath = logpath & "/"
            End If

            logpath = HttpContext.Current.Server.MapPath(logpath)

        End If


        Try
            Dim logstream As StreamWriter
            logstream = New StreamWriter(logpath & sf, False, System.Text.Encoding.ASCII)
            logstream.WriteLine(fdata)
            logstream.Close()

        Catch ex As Exception
            Server.ClearError()
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Values are added after the setup writer is opened and are saved together by SaveData.
    ''' </summary>
    Public Sub dorecryptstart(ByVal fnewkey As String)
        OpenSetupDataWriter("setup", "AlbeTo")

        ' The table markers restart at 1, the batch counts below at 0, and the new key is kept.
        AddData("maxno1", 1, "f")
        AddData("maxno2", 1, "f")
        AddData("maxno3", 1, "f")
        AddData("maxno4", 1, "f")
        AddData("maxusers", 1, "f")

        AddData("hold1", 0, "f")
        AddData("hold2", 0, "f")
        AddData("hold3", 0, "f")
        AddData("hold4", 0, "f")
        AddData("holduser", 0, "f")
        AddData("tempcryptpass", fnewkey, "text")

        SaveData()
    End Sub
End Class
End Namespace
