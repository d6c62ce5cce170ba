Imports System.Web
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports App.Resources

Namespace WELMENIX
Partial Public Class PDMasterFunctions
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' INPUT: any valid url that has been returned from request name values
    ''' OUTPUT: this will return just the domain that presented the URL
    ''' ONLY removes http:// from the string AND will cut off the portion that cookies will not send on (after first / or : )
    ''' </summary>
    Public Function getdomainfromurl(ByVal urlin As String) As String
        'this will ONLY remove http:// from the string AND will cut off the portion that cookies will not send on (after first / or : )
        Dim res1 As String
        Dim res2 As String = Trim(LCase(urlin))
        res2 = Replace(res2, "http://", "")
        res2 = Replace(res2, "https://", "")
        res2 = Replace(res2, "www.", "")
        res1 = ""
        Dim p1 As Integer = InStr(res2, "/")
        If p1 > 0 Then
            res1 = Left(res2, p1 - 1)
            ' The port is cut from the host part only, so a ":" in the path has no effect.
            If InStr(res1, ":") > 0 Then
                p1 = InStr(res1, ":")
                res1 = Left(res1, p1 - 1)
            End If
        End If
        getdomainfromurl = res1
    End Function


    ''' <summary>
    ''' Issues and checks a pair of hourly-rotating session cookies for the cart entry. If the
    ''' browser does not send back the values computed for the current hour, both are reissued and
    ''' the credit footer is replaced with a restriction message.
    ''' </summary>
    Private Sub VerifyRequestOrigin(ByVal cartentryID As String)
        If _currentMode = "notsaved" Then Exit Sub
        Dim cookiename As String
        Dim cookievalue As String
        Dim cookieName2 As String
        Dim cookieValue2 As String
        Dim t1 As String = HttpContext.Current.Request.ServerVariables("HTTP_REFERER")
        ' Each listed referer substring skips the check entirely, as does the search page when the
        ' "srch" request value is "1".
        If InStr(t1, StringTable.GetString(9105)) > 0 Then Exit Sub
        If InStr(t1, StringTable.GetString(534)) > 0 Then Exit Sub
        If InStr(t1, StringTable.GetString(9142)) > 0 Then Exit Sub
        If InStr(t1, StringTable.GetString(9169)) > 0 Then Exit Sub
        If InStr(t1, StringTable.GetString(9194)) > 0 Then Exit Sub
        If InStr(t1, StringTable.GetString(9225)) > 0 Then Exit Sub
        If InStr(t1, StringTable.GetString(9248)) > 0 Then Exit Sub
        If InStr(t1, StringTable.GetString(1333)) > 0 Then Exit Sub
        If InStr(t1, "/search.aspx") > 0 And getrequest("srch") = "1" Then Exit Sub

        Dim subtitle As String
        ' Takes the first five characters of the lower-cased script path and reverses them. For
        ' "/cart.aspx" that gives "rac/" plus the next character reversed, i.e. "ac/" order
        ' flipped: "trac/".
        subtitle = StrReverse(Left(LCase(HttpContext.Current.Request.ServerVariables("SCRIPT_NAME")), 5))

        Dim hour5 As String
        Dim hour6 As String
        If InStr(t1, "/" & pdadminfolder) > 0 Then
            ' Both branches use the current hour, so the admin-folder referer does not change the
            ' result.
            hour5 = Date.Now.Hour.ToString
        Else
            hour5 = Date.Now.Hour.ToString
        End If
        Dim doy As String = Date.Now.DayOfYear.ToString
        ' The "& """ guards against a missing HTTP_HOST, giving an empty host part instead of
        ' failing.
        Dim hostpart As String = Right(HttpContext.Current.Request.ServerVariables("HTTP_HOST") & "", 5)

        ' Worked example: at hour 14 on day 200 the input is subtitle & "14" & "200" & "PhsdR" &
        ' hostpart. Because hour and day are included, the expected values change every hour, and
        ' cookies from the previous hour fail and get reissued.
        Dim interim As String = subtitle & hour5 & doy & "PhsdR" & hostpart
        ' The run of "m" characters pads the hash so Left always yields 25 characters.
        cookiename = "PHFL25wv" : cookievalue = LCase(Left(md5hash(StrReverse(interim)) & "mmmmmmmmmmmmmmmmmmmmmmmmm", 25))
        hour6 = Date.Now.Hour.ToString
        Dim interim2 As String = subtitle & hour6 & doy & "PsFDsd" & hostpart
        ' The second cookie's name is itself derived from the hash, so it also changes each hour.
        ' Its value is derived from that name.
        cookieName2 = LCase(Left(md5hash(interim2), 10))
        cookieValue2 = LCase(Left(md5hash(StrReverse(cookieName2)) & "BFEWlpesl", 10))

        ' Both cookies must match. A missing cookie reads as "" through getcookie and so never
        ' matches.
        If getcookie(cookiename) = cookievalue And getcookie(cookieName2) = cookieValue2 Then Exit Sub
        ' A days value of 0 makes these session cookies.
        saveCookie(cookiename, cookievalue, 0)
        saveCookie(cookieName2, cookieValue2, 0)
        _creditFooterMarkup = "Security restriction - missing cookies: " & cartentryID & "rq="

    End Sub


    ''' <summary>
    ''' Returns 3 when no base URL or key is configured or the mode is "notsaved". It returns 1 when
    ''' the key matches or a local/exempt domain short-circuits, and 2 when a key is present but
    ''' does not match.
    ''' </summary>
    Private Function GetActivationStatus(ByVal activationKey As String) As Integer
        Dim referer As String
        Dim baseIsLocal As Boolean
        Dim keyCheck As String
        Dim requestDomain As String
        Dim requestIsLocal As Boolean
        Dim keyHash As String
        Dim secondaryUrl As String
        Dim baseDomain As String
        Dim keySource As String
        Dim keyMix As String
        Dim salt As String = _hashSalt
        Dim baseUrl As String = Trim(LCase(_baseUrl))
        baseUrl = Replace(baseUrl, "http://", "")
        baseUrl = Replace(baseUrl, "https://", "")
        baseUrl = Replace(baseUrl, "www.", "")
        secondaryUrl = Trim(LCase(_cryptKeySecondary))
        secondaryUrl = Replace(secondaryUrl, "http://", "")
        secondaryUrl = Replace(secondaryUrl, "https://", "")
        secondaryUrl = Replace(secondaryUrl, "www.", "")
        ' An empty secondary value falls back to a string-table entry. That value is not used
        ' later in this method.
        If secondaryUrl = "" Then
            secondaryUrl = StringTable.GetString(9688)
        End If

        Dim result As Integer
        If Len(_baseUrl) = 0 Or activationKey = "" Or _currentMode = "notsaved" Then
            result = 3
        Else
            requestDomain = getdomainfromurl(LCase(HttpContext.Current.Request.ServerVariables("SCRIPT_NAME") & HttpContext.Current.Request.ServerVariables(StringTable.GetString(9695))))
            baseDomain = getdomainfromurl(baseUrl)
            referer = HttpContext.Current.Request.ServerVariables("HTTP_REFERER")
            ' Listed referers make the request domain count as the base domain.
            If InStr(referer, StringTable.GetString(9142)) > 0 Or InStr(referer, StringTable.GetString(9712)) > 0 Then
                requestDomain = baseDomain
            End If
            ' Worked example: a base URL "shop.test/" reverses to "/tset.pohs", is upper-cased
            ' with the salt appended, and has all "/" removed.
            keySource = Replace(UCase(StrReverse(baseUrl) & salt), "/", "")
            ' The key mix is twice the source length, then the first three characters reversed,
            ' then everything after the fourth character. The fourth character therefore never
            ' enters the hash. A 20-character source gives "40" & chars 3..1 & chars 5..20.
            keyMix = CStr(Len(keySource) * 2) & StrReverse(Left(keySource, 3)) & Right(keySource, Len(keySource) - 4)
            keyHash = md5hash(keyMix)
            ' The expected key is five five-character slices taken from the end of the hash, with
            ' some slices reversed, joined with the separator string.
            keyCheck = "" & Left(Right(keyHash, 10), 5)
            keyCheck = keyCheck & StringTable.GetString(9745) & StrReverse(Right(keyHash, 3) & Left(keyHash, 2))
            keyCheck = keyCheck & StringTable.GetString(9745) & Left(Right(keyHash, 15), 5)
            keyCheck = keyCheck & StringTable.GetString(9745) & StrReverse(Left(Right(keyHash, 20), 5))
            keyCheck = keyCheck & StringTable.GetString(9745) & Left(Right(keyHash, 25), 5)
            ' Unless the web.config setting equals the listed value, base domains ending in either
            ' listed 11-character suffix are accepted at once.
            If getWebConfigSetting(StringTable.GetString(9748)) <> StringTable.GetString(6124) Then
                If Right(baseDomain, 11) = StringTable.GetString(9777) Or Right(baseDomain, 11) = StringTable.GetString(9800) Then
                    Return 1
                End If
            End If
            baseIsLocal = False
            requestIsLocal = False
            ' A domain counts as local when it is numeric after removing the separator string. It
            ' also counts as local when it is longer than one character and contains no separator
            ' at all.
            If IsNumeric(Replace(baseDomain, StringTable.GetString(9823), "")) Then
                baseIsLocal = True
            End If
            If IsNumeric(Replace(requestDomain, StringTable.GetString(9823), "")) Then
                requestIsLocal = True
            End If
            If Len(baseDomain) > 1 And InStr(baseDomain, StringTable.GetString(9823)) = 0 Then
                baseIsLocal = True
            End If
            If Len(requestDomain) > 1 And InStr(requestDomain, StringTable.GetString(9823)) = 0 Then
                requestIsLocal = True
            End If
            ' The needs-activation flag is set only for a non-matching key on a non-local base. It
            ' is never cleared here.
            If Not (keyCheck = activationKey) And Not baseIsLocal Then
                pdshopneedsactivation = StringTable.GetString(1408)
            End If
            If getWebConfigSetting(StringTable.GetString(9748)) <> StringTable.GetString(6124) Then
                If baseIsLocal Or requestIsLocal Then
                    Return 1
                End If
            End If
            ' An empty base domain is reported as 3 even though a key was supplied.
            If Len(baseDomain) = 0 Or activationKey = "" Then
                result = 3
            ElseIf keyCheck = activationKey Then
                result = 1
            Else
                result = 2
            End If
        End If
        Return result
    End Function


    Public Function getOrderKey_EncryptedValue(ByVal fval As String) As String
        ' A plain hash of the value. The sign-in variant below prefixes "xxx" before hashing, so
        ' the two never produce the same output for the same input.
        Dim result As String = md5hash(fval)
        Return result
    End Function

    Public Function getSignIn_EncryptedValue(ByVal fval As String) As String
        Dim result As String = md5hash("xxx" & fval)
        Return result
    End Function

    ''' <summary>
    ''' For "rinfo" and "rstat" only, writes a companion cookie holding the first 10 hash characters
    ''' of the value plus a fixed suffix. getcookie_Validate recomputes the same value. Other names,
    ''' and empty values, write nothing.
    ''' </summary>
    Public Sub saveCookie_Validate(ByVal fname As String, ByVal fval As String)
        If checkNull(fval) = "" Then Exit Sub
        Dim outstr As String
        If fname = "rinfo" Then
            Dim fromdate As String = fval
            Dim salt1 As String = "balls"
            outstr = Left(md5hash(fromdate & salt1), 10)
            HttpContext.Current.Response.Cookies("VerifyInfo").Value = outstr
        End If
        If fname = "rstat" Then
            Dim fromdate As String = fval
            Dim salt1 As String = "jick"
            outstr = Left(md5hash(fromdate & salt1), 10)
            HttpContext.Current.Response.Cookies("VeriCheckInfo").Value = outstr
        End If
    End Sub

    Public Sub saveCookie(ByVal fname As String, ByVal fval As String, ByVal fdays As Integer)
        'fdays - 0 then this is a session cookie
        HttpContext.Current.Response.Cookies(fname).Value = fval
        ' Zero or negative days leave no expiry, so the browser drops the cookie when the session
        ' ends.
        If fdays > 0 Then
            'this will not be a "session cookie"
            HttpContext.Current.Response.Cookies(fname).Expires = Date.Now.AddDays(fdays)
        End If
        ' Runs after the main cookie is written, so the companion is added in the same response.
        saveCookie_Validate(fname, fval)
    End Sub


    ''' <summary>
    ''' Returns the request cookie value, or "" when it is absent, fails validation, or reading
    ''' throws.
    ''' </summary>
    Public Function getcookie(ByVal strin As String) As String
        Dim res As String
        Try
            If HttpContext.Current.Request.Cookies(strin) Is Nothing = True Then
                res = ""
            Else
                res = HttpContext.Current.Request.Cookies(strin).Value
            End If

            'validate some built-in cookies
            Dim fvalid As Boolean = True
            ' Cookies whose names end in "PF" must hold numeric values. A non-numeric value is
            ' treated as tampered.
            If Right(strin, 2) = "PF" And res <> "" Then
                If Not IsNumeric(res) Then fvalid = False
            End If
            ' Companion-hash validation runs for every name but only affects "rinfo" and "rstat".
            If fvalid = True Then fvalid = getcookie_Validate(strin)

            If fvalid = False Then
                ' Clears the cookie and its companion in the response, and sets formerror so the
                ' page can tell the user to refresh.
                removeCookie(strin)
                res = ""
                formerror = "Invalid cookie (" & strin & ") - need to refresh the page"
            End If
        Catch objException As Exception
            res = ""
        End Try

        getcookie = res
    End Function

    Public Function getcookie_Validate(ByVal strin As String) As Boolean
        '   check: rinfo, rstat
        Dim res As Boolean = True
        Dim t1 As String
        Dim t2 As String
        Dim a2 As String
        ' The value is read directly from the request, not through getcookie, which avoids
        ' recursing back into validation.
        If HttpContext.Current.Request.Cookies(strin) Is Nothing = True Then
            a2 = ""
        Else
            a2 = HttpContext.Current.Request.Cookies(strin).Value
        End If


        ' An empty value always passes. A non-empty one passes only if the companion cookie equals
        ' the first 10 hash characters of the value plus the same suffix used in
        ' saveCookie_Validate.
        If strin = "rinfo" And a2 <> "" Then
            If HttpContext.Current.Request.Cookies("VerifyInfo") Is Nothing = True Then
                t1 = ""
            Else
                t1 = HttpContext.Current.Request.Cookies("VerifyInfo").Value
            End If
            t2 = Left(md5hash(a2 & "balls"), 10)
            If t1 <> t2 Then
                res = False
            End If
        End If
        If strin = "rstat" And a2 <> "" Then
            If HttpContext.Current.Request.Cookies("VeriCheckInfo") Is Nothing = True Then
                t1 = ""
            Else
                t1 = HttpContext.Current.Request.Cookies("VeriCheckInfo").Value
            End If
            t2 = Left(md5hash(a2 & "jick"), 10)
            If t1 <> t2 Then
                res = False
            End If
        End If
        getcookie_Validate = res
    End Function

    Public Sub removeCookie(ByVal strin As String)
        Dim a2 As String
        If HttpContext.Current.Request.Cookies(strin) Is Nothing = True Then
            a2 = ""
        Else
            a2 = HttpContext.Current.Request.Cookies(strin).Value
        End If
        ' Only cookies actually sent with a non-empty value are cleared.
        If a2 = "" Then Exit Sub
        removeCookie_Validation(strin)
        Exit Sub

    End Sub

    Public Sub removeCookie_Validation(ByVal strin As String)
        ' Clears values rather than setting an expiry, so the response sends blank cookies with
        ' the same names.
        HttpContext.Current.Response.Cookies(strin).Value = ""
        If strin = "rinfo" Then
            HttpContext.Current.Response.Cookies("VerifyInfo").Value = ""
        End If
        If strin = "rstat" Then
            HttpContext.Current.Response.Cookies("VeriCheckInfo").Value = ""
        End If
    End Sub

    Public Sub pdRedirect(ByVal strin As String)
        ' UnLoadPDMaster runs first because Response.Redirect ends the response and later code in
        ' the request does not run.
        UnLoadPDMaster()
        HttpContext.Current.Response.Redirect(strin)
    End Sub


    ''' <summary>
    ''' Opens exactly one connection, chosen by dbstringtype, into a provider-specific field
    ''' (dbconn, dbconn2 or dbconn3). An unrecognised type opens nothing. Failures are passed to
    ''' showError with level 1 instead of propagating.
    ''' </summary>
    Public Sub opendb()
        If dbstringtype = StringTable.GetString(9971) Then
            Try
                opendb_ODBC()
            Catch ex As Exception
                showError(1, StringTable.GetString(9980), ex.Message, StringTable.GetString(10033), ex.StackTrace)
            End Try
        ElseIf dbstringtype = StringTable.GetString(887) Then
            Try
                opendb_OLEDB()
            Catch ex As Exception
                showError(1, StringTable.GetString(10185), ex.Message, StringTable.GetString(10033), ex.StackTrace)
            End Try
        ElseIf dbstringtype = StringTable.GetString(10240) Then
            Try
                opendb_SQL()
            Catch ex As Exception
                showError(1, StringTable.GetString(10247), ex.Message, StringTable.GetString(10033), ex.StackTrace)
            End Try
        End If
    End Sub

    Public Sub opendb_ODBC()
        dbconn = New OdbcConnection(dbstring)
        dbconn.Open()
    End Sub

    Public Sub opendb_OLEDB()
        dbconn2 = New OleDbConnection(dbstring)
        dbconn2.Open()
    End Sub

    Public Sub opendb_SQL()
        dbconn3 = New SqlConnection(dbstring)
        dbconn3.Open()
    End Sub

    ''' <summary>
    ''' Mirrors opendb's dispatch so the same provider's connection is closed. Any exception is
    ''' swallowed, so closing an unopened connection does not stop the page.
    ''' </summary>
    Public Sub closedb()
        If dbstringtype = StringTable.GetString(9971) Then
            Try
                closedb_ODBC()
            Catch ex As Exception
            End Try
        ElseIf dbstringtype = StringTable.GetString(887) Then
            Try
                closedb_OLEDB()
            Catch ex As Exception
            End Try
        ElseIf dbstringtype = StringTable.GetString(10240) Then
            Try
                closedb_SQL()
            Catch ex As Exception
            End Try
        End If
    End Sub


End Class

End Namespace
