' Three independent helpers: one POSTs form-encoded text to a URL and returns the response body as
' a string, one returns the lowercase hex HMAC-MD5 of a message under a key, and one gives the
' current UTC time as whole seconds since 1970. They share no state and don't call each other, so
' they can be used in any order.
Imports VelriTro.AlbeToFunctions
Imports VelriTro.GlobalAppHttpApplication
Imports VelriTro.AlbeToFunctionsBig
Imports VelriTro.AlbeToFunctionsBig2
Imports VelriTro.PDSFICLib
Imports VelriTro.AlbeToMain
Imports VelriTro.AlbeToHttpModule
Imports System
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.OleDb
Imports System.io
Imports System.Net
Imports System.Net.Mail
Imports System.Text

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits Page

    Public Function taxcloudhttppost(ByVal surl As String, ByVal sdata As String) As String
        Dim oRequest As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(surl), System.Net.HttpWebRequest)
        oRequest.Method = "POST"
        ' ContentLength is the UTF-8 byte count, matching what StreamWriter writes.
        oRequest.ContentLength = System.Text.Encoding.UTF8.GetByteCount(sdata)
        oRequest.ContentType = "application/x-www-form-urlencoded"
        oRequest.Timeout = 30000

        ' Closing the writer finishes the body before GetResponse sends the request and waits for
        ' the reply.
        Dim objStreamWriter As Object = New System.IO.StreamWriter(oRequest.GetRequestStream())
        Try
            objStreamWriter.Write(sdata)
        Finally
            objStreamWriter.Close()
        End Try

        ' A non-success status or the 30-second timeout comes out of GetResponse as a
        ' WebException, not as a returned string.
        Dim oResponse As System.Net.HttpWebResponse = CType(oRequest.GetResponse(), Net.HttpWebResponse)
        Dim objStreamReader As Object = Nothing
        Dim vals As String = Nothing
        Try
            objStreamReader = New System.IO.StreamReader(oResponse.GetResponseStream())
            vals = objStreamReader.ReadToEnd()
        Finally
            If objStreamReader IsNot Nothing Then objStreamReader.Close()
            oResponse.Close()
        End Try

        Return vals

    End Function


    Public Function GetHashHMACMD5(ByVal key As String, ByVal msg As String) As String
        Dim HMACMD5Value As String = String.Empty
        Dim msgByte As Byte() = System.Text.Encoding.Default.GetBytes(msg)
        Dim keyByte As Byte() = System.Text.Encoding.Default.GetBytes(key)
        Dim hash As System.Security.Cryptography.KeyedHashAlgorithm
        hash = System.Security.Cryptography.KeyedHashAlgorithm.Create("HMACMD5")
        hash.Key = keyByte
        Dim mcHash As Byte() = hash.ComputeHash(msgByte)
        ' BitConverter gives text like "AB-01-…". Dropping the dashes and lowercasing turns the
        ' 16-byte hash into 32 hex characters, so 0xAB,0x01 becomes "ab01".
        HMACMD5Value = System.BitConverter.ToString(mcHash).Replace("-", "").ToLower()

        Return HMACMD5Value
    End Function

    Public Shared Function GetfdTimestamp() As Integer
        Dim now As DateTime = DateTime.UtcNow
        Dim origin As DateTime = New DateTime(1970, 1, 1, 0, 0, 0)
        ' CInt rounds to the nearest whole second rather than truncating, so 90.6 seconds after
        ' the epoch gives 91.
        Dim uts As Integer = CInt((now - origin).TotalSeconds)

        Return uts
    End Function

End Class
End Namespace
