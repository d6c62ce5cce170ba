' Handles shop activation in two directions. activatepdshop checks a login and two stored setup
' values, posts them with the password and ShopKey to one of two remote addresses through
' httppost, and stores one field of the reply if the first field matches an expected token.
' activatepdshopremotely serves an incoming request: it checks the caller through a staff query
' and passwordverified, writes setup values according to the block parameter, then answers with
' either a field-by-field block or a plain message and ends the response. Setup access always
' follows the order open, then read or add, then save or close, and failures reach the caller
' through formerror.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Web
Imports App.Resources

Namespace WELMENIX
Partial Public Class PDMasterFunctions
	Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns True only when the remote reply's first field equals the token at 1408 and the
    ''' second field has been saved; every other path sets formerror and returns False.
    ''' </summary>
    Public Function activatepdshop(ByVal slogin As String, ByVal spass As String) As Boolean

        'check user name and password

        If slogin = "" Or IsDBNull(slogin) Then
            formerror = StringTable.GetString(43956)
            Return False
        End If
        ' Logins shorter than five characters are refused: "abcd" (length 4) fails here, while
        ' "abcde" passes.
        If Len(slogin) < 5 Then
            formerror = StringTable.GetString(44001)
            Return False
        End If

        ' This reader must be closed with CloseData before any other setup reader or writer is
        ' opened, which is why CloseData follows straight after the two reads.
        OpenSetupDataReader(StringTable.GetString(1497), StringTable.GetString(1529))
        ' Both stored values are lowercased, so the matches below do not depend on how they were
        ' cased when saved.
        Dim sSurname As String = LCase(ReadData(StringTable.GetString(1564)))
        Dim sName As String = LCase(ReadData(StringTable.GetString(1551)))
        Call CloseData()

        ' InStr returns 0 when the text is not found, so the stored surname value must contain
        ' this string or activation stops here.
        If InStr(sSurname, StringTable.GetString(44046)) = 0 Then
            formerror = StringTable.GetString(44055)
            Return False
        End If
        ' Any nonzero InStr position counts as True, and Or evaluates both calls, so a match on
        ' either string refuses activation.
        If InStr(LCase(sSurname), StringTable.GetString(44223)) Or InStr(LCase(sSurname), StringTable.GetString(44248)) Then
            formerror = StringTable.GetString(44273)
            Return False
        End If

        Dim sextrabits As String

        Dim sdata As String
        sextrabits = spass

        ' Each value is URL-encoded so that characters such as & or = inside a login or password
        ' cannot split the form body; ShopKey is appended as it stands.
        sdata = StringTable.GetString(44439) & HttpContext.Current.Server.UrlEncode(slogin)

        sdata = sdata & StringTable.GetString(44458) & HttpContext.Current.Server.UrlEncode(sextrabits)

        sdata = sdata & StringTable.GetString(44479)

        sdata = sdata & StringTable.GetString(44536) & (HttpContext.Current.Server.UrlEncode(sSurname))
        sdata = sdata & StringTable.GetString(44559) & (HttpContext.Current.Server.UrlEncode(sName))

        sdata = sdata & StringTable.GetString(44588) & ShopKey
        Dim SForm As String
        Try

            ' A web.config setting chooses which of the two remote addresses receives the same
            ' body.
            If getWebConfigSetting(StringTable.GetString(44609)) = StringTable.GetString(486) Then
                SForm = httppost(StringTable.GetString(44630), sdata)
            Else
                SForm = httppost(StringTable.GetString(44729), sdata)
            End If

        Catch exc As Exception

            ' Any failure in httppost, including a WebException from a non-success status, ends
            ' here, and the exception message is added to formerror.
            formerror = StringTable.GetString(44875) & exc.Message
            formerror = formerror & StringTable.GetString(45051)

            Return False
        End Try
        '3. parse the return data received
        Dim passy As Array
        ' Fields are taken by position: 0 is the validity token, 1 is the value that gets stored,
        ' 2 goes to sbalance and 3 is the message. An empty reply splits into one empty element,
        ' so svalid stays "" and activation fails with an empty formerror.
        passy = Split(SForm, StringTable.GetString(45309))
        Dim svalid As String = "", swithdraw As String = "", smessage As String = "", sbalance As String
        Dim j As Integer
        ' The loop accepts replies of any length, ignores fields after index 3, and leaves later
        ' fields at their defaults when the reply is short.
        For j = 0 To UBound(passy)
            If j = 0 Then svalid = passy(j)		'valid token returned
            If j = 1 Then swithdraw = passy(j)
            If j = 2 Then sbalance = passy(j)
            If j = 3 Then smessage = passy(j)
        Next
        If svalid = StringTable.GetString(1408) Then
            OpenSetupDataWriter(StringTable.GetString(1497), StringTable.GetString(1529))

            ' The reply's second field is written under the same setup key that
            ' activatepdshopremotely also writes in its second block branch.
            Call AddData(StringTable.GetString(1540), swithdraw, StringTable.GetString(24288))
            Call SaveData()
            Return True
        Else
            formerror = smessage
            Return False
        End If
    End Function

    ''' <summary>
    ''' All parameters are read up front. Nothing is written to the response unless the block
    ''' parameter is non-empty, and in that case the response is always ended here.
    ''' </summary>
    Public Sub activatepdshopremotely()

        Dim sblock As String = getrequest(StringTable.GetString(45312))
        Dim shash As String = getrequest(StringTable.GetString(45331))
        Dim supass As String = getrequest(StringTable.GetString(45346))
        Dim senders As String = getrequest(StringTable.GetString(45365))
        Dim sfeedback As String = getrequest(StringTable.GetString(45376))
        Dim moderators As String = getrequest(StringTable.GetString(45387))
        Dim smanager As String = ""
        Dim sfirstname As String = getrequest(StringTable.GetString(45398))
        Dim supdatemanagers As Integer = 0
        Dim user As String = getrequest(StringTable.GetString(45409))
        Dim spass As String = getrequest(StringTable.GetString(45434))
        Dim format As String = getrequest(StringTable.GetString(45457))
        Dim sstaff As String = ""
        Dim sactivatecheck As Integer = 0
        Dim serrorcode As Integer = 0
        Dim serrormsg As String = ""
        Dim sactive As String

        ' The first query decides the path. If it returns a row, the user must be found and pass
        ' password verification. If it returns no row, sstaff is set to the accepted token with no
        ' user check.
        If sblock <> "" Then
            OpenDataReader(StringTable.GetString(45468))

            If ReadDataItem.Read Then
                sactive = StringTable.GetString(1408)
            Else
                sactive = StringTable.GetString(2182)
                sstaff = StringTable.GetString(1408)
            End If
            Call CloseData()

            If sactive = StringTable.GetString(1408) Then
                'check for staff
                OpenDataReader(StringTable.GetString(45513) & FormatSqlText(user) & StringTable.GetString(24349))
                ' The numeric field of the found row is passed to passwordverified as a string,
                ' together with the supplied password.
                If ReadDataItem.Read Then
                    'user exists
                    supdatemanagers = ReadDataN(StringTable.GetString(8928))
                    sstaff = StringTable.GetString(1408)
                Else
                    'staff doesnt exist, so refuse
                    serrormsg = StringTable.GetString(45592)
                    ' The error codes are 1 when the user is not found, 2 when the password does
                    ' not match, and 0 otherwise.
                    serrorcode = 1
                    sstaff = StringTable.GetString(2182)
                End If
                Call CloseData()
                'check password match
                If sstaff = StringTable.GetString(1408) Then
                    If Not passwordverified(StringTable.GetString(45681), CStr(supdatemanagers), spass) Then
                        sstaff = StringTable.GetString(2182)

                        serrormsg = StringTable.GetString(45698)
                        serrorcode = 2
                    End If
                End If
            End If
        End If

        ' If any of the three parameters is empty, both flags are set to 0, the three stored
        ' values are cleared and the result is 9. Otherwise the flags are set to 1, the three
        ' parameters are stored and the result is 1.
        If sblock = StringTable.GetString(45787) And sstaff = StringTable.GetString(1408) Then
            If senders = "" Or sfeedback = "" Or moderators = "" Then
                Call OpenSetupDataWriter(StringTable.GetString(1497), StringTable.GetString(29246))
                Call AddData(StringTable.GetString(45808), 0, StringTable.GetString(2182))
                Call AddData(StringTable.GetString(45821), 0, StringTable.GetString(2182))
                sactivatecheck = 9
                Dim sresult As String = SaveData()

                Call OpenSetupDataWriter(StringTable.GetString(21905), StringTable.GetString(32455))
                Call AddData(StringTable.GetString(32203), "", StringTable.GetString(24288))
                Call AddData(StringTable.GetString(32235), "", StringTable.GetString(24288))
                Call AddData(StringTable.GetString(32220), "", StringTable.GetString(24288))
                Call SaveData()
            Else
                Call OpenSetupDataWriter(StringTable.GetString(1497), StringTable.GetString(29246))
                Call AddData(StringTable.GetString(45808), 1, StringTable.GetString(2182))
                Call AddData(StringTable.GetString(45821), 1, StringTable.GetString(2182))
                sactivatecheck = 1
                Dim sresult As String = SaveData()

                Call OpenSetupDataWriter(StringTable.GetString(21905), StringTable.GetString(32455))
                Call AddData(StringTable.GetString(32203), sfeedback, StringTable.GetString(24288))
                Call AddData(StringTable.GetString(32235), senders, StringTable.GetString(24288))
                Call AddData(StringTable.GetString(32220), moderators, StringTable.GetString(24288))
                Call SaveData()
            End If

            ' sfeedback and moderators are then overwritten with the stored setup values, so the
            ' reply reports what was saved rather than what was sent.
            OpenSetupDataReader(StringTable.GetString(1497), StringTable.GetString(1529))
            sfeedback = ReadData(StringTable.GetString(1564))
            moderators = ReadData(StringTable.GetString(1551))
            Call CloseData()
        End If

        If sblock = StringTable.GetString(45832) And sstaff = StringTable.GetString(1408) Then
            Call OpenSetupDataWriter(StringTable.GetString(1497), StringTable.GetString(1529))

            ' The three trimmed parameters are joined into one value. For example, senders " ab",
            ' sfeedback "cd " and moderators "ef" store "abcdef". If all three are empty, an empty
            ' value is stored and the result is 9.
            If senders = "" And sfeedback = "" And moderators = "" Then
                Call AddData(StringTable.GetString(1540), "", StringTable.GetString(24288))
                sactivatecheck = 9
            Else
                Call AddData(StringTable.GetString(1540), Trim(senders) & Trim(sfeedback) & Trim(moderators), StringTable.GetString(24288))
                sactivatecheck = 1
            End If
            Call SaveData()

            OpenSetupDataReader(StringTable.GetString(1497), StringTable.GetString(1529))
            sfeedback = ReadData(StringTable.GetString(1564))
            moderators = ReadData(StringTable.GetString(1551))
            ' smanager is filled only in this branch, so the reply carries an empty value after
            ' any other path.
            smanager = ShopKey
            Call CloseData()
        End If


        ' sactivatecheck is still 0 here when neither block value matched or the staff check
        ' failed; the plain output then reports serrormsg.
        If sblock <> "" Then
            ' In the structured output the request-derived text values are HTML-encoded, while the
            ' two numeric codes and smanager are written as they are.
            If format = StringTable.GetString(45861) Then
                HttpContext.Current.Response.Write(StringTable.GetString(45868))
                HttpContext.Current.Response.Write(StringTable.GetString(45889) & sactivatecheck & StringTable.GetString(45912))
                HttpContext.Current.Response.Write(StringTable.GetString(45937) & serrorcode & StringTable.GetString(45960))
                HttpContext.Current.Response.Write(StringTable.GetString(45985) & HttpUtility.HtmlEncode(senders) & StringTable.GetString(46000))
                HttpContext.Current.Response.Write(StringTable.GetString(46017) & HttpUtility.HtmlEncode(sfeedback) & StringTable.GetString(46032))
                HttpContext.Current.Response.Write(StringTable.GetString(46049) & HttpUtility.HtmlEncode(moderators) & StringTable.GetString(46064))
                HttpContext.Current.Response.Write(StringTable.GetString(46081) & smanager & StringTable.GetString(46096))
                HttpContext.Current.Response.Write(StringTable.GetString(46113))
                ' Response.End stops further page processing, so nothing after this point is sent.
                HttpContext.Current.Response.End()

            Else
                If sactivatecheck = 1 Then
                    HttpContext.Current.Response.Write(StringTable.GetString(46136))
                ElseIf sactivatecheck = 9 Then
                    HttpContext.Current.Response.Write(StringTable.GetString(46185))
                Else
                    HttpContext.Current.Response.Write(StringTable.GetString(46240))
                    HttpContext.Current.Response.Write(serrormsg)
                End If

				HttpContext.Current.Response.End()
            End If
        End If
    End Sub

    'function to make longer random numbers
    Public Function getlongrandseq() As String

        Dim res As String
        Dim x, y, z As Double
        ' Each of x, y and z lies between 0 and 49,999,999.
        x = SecureRandomNext(50000000)
        y = SecureRandomNext(50000000)
        z = SecureRandomNext(50000000)

        Dim vNow As Date
        Dim scode As String


        vNow = Date.Now
        scode = StringTable.GetString(42661)

        ' The current time is formatted with a stored pattern. If the result is not numeric, y
        ' takes its place, so the tail of the sequence is always digits.
        res = vNow.ToString(scode)
        If Not IsNumeric(res) Then
            res = y
        End If
        ' Because x and z can have up to eight digits each, their lengths vary, and the cut to 49
        ' characters can remove part of the time portion.
        getlongrandseq = CStr(x) & CStr(z) & res
        getlongrandseq = Left(getlongrandseq, 49)

    End Function

    ''' <summary>
    ''' Draws a new value from a fresh provider on each call, which is disposed by Using. The result
    ''' lies in [0, maxValue), and a maxValue of 0 raises a division-by-zero error.
    ''' </summary>
    Private Shared Function SecureRandomNext(ByVal maxValue As Integer) As Integer
        Dim buf(3) As Byte
        Using rng As New RNGCryptoServiceProvider()
            rng.GetBytes(buf)
        End Using
        ' Four random bytes are read as an unsigned 32-bit number and reduced modulo maxValue. For
        ' example, 4,123,456,789 Mod 50,000,000 gives 23,456,789.
        Return CInt(BitConverter.ToUInt32(buf, 0) Mod CUInt(maxValue))
    End Function

    Public Function httppost(ByVal surl As String, ByVal sdata As String) As String

        ' Three placeholder strings in the body are replaced with property values before sending,
        ' so callers can build the body without those values.
        sdata = Replace(sdata, StringTable.GetString(46283), ExpdateReplacement)
        sdata = Replace(sdata, StringTable.GetString(46312), AcctnumReplacement)
        sdata = Replace(sdata, StringTable.GetString(46333), TransnumReplacement)
        Dim request As HttpWebRequest = WebRequest.Create(surl)
        request.Method = StringTable.GetString(46354)
        request.ContentType = StringTable.GetString(46363)
        ' The timeout is 30,000 ms, that is 30 seconds, for obtaining the request stream and the
        ' response.
        request.Timeout = 30000
        Dim response As HttpWebResponse
        Dim reader As Object
        ' The writer is closed in Finally, so the request stream is closed before GetResponse
        ' sends the request, even if Write fails.
        Dim swriter As Object = New StreamWriter(request.GetRequestStream())
        Try
            swriter.Write(sdata)
        Finally
            'given request, now write the string...
            swriter.Close()
        End Try
        ' GetResponse raises a WebException for non-success statuses; activatepdshop catches it
        ' and reports it through formerror.
        response = request.GetResponse
        Dim sRet As String = ""
        Try
            'Get response stream
            reader = New StreamReader(response.GetResponseStream())
            Try
                'Read response stream to end
                sRet = reader.ReadToEnd()
            Finally
                ' The reader is closed even if ReadToEnd fails, and the outer Finally still closes
                ' the response.
                reader.Close()
            End Try
        Finally
            response.Close()
        End Try


        Return sRet


    End Function

End Class
End Namespace
