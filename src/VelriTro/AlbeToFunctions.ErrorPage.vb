' Renders an error page for the current request and then ends the response. showErrorMessage is a
' shortcut that calls showError at level 0 with only a heading text. showError matches the
' lowercased message against known phrases to choose a heading and a hint, builds an HTML body
' whose detail depends on the level and the debugging setting, merges it into config/error.htm or
' a built-in template, and writes it out. At level 1 with debugging set to NO, a masked dump of
' cookies, form and query string goes through WriteDataToFile, once per distinct subject per
' browser, tracked by the ErrorString cookie.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Configuration
Imports System.IO

Namespace VelriTro
Partial Public Class AlbeToFunctions
	Inherits System.Web.UI.Page

    ''' <summary>
    ''' Level 0 with the text passed as smessage2, so the text becomes the page heading and none of
    ''' the phrase matching on smessage applies.
    ''' </summary>
    Sub showErrorMessage(ByVal exstrin As String)
        showError(0, "", "", exstrin, "")
    End Sub
    ''' <summary>
    ''' slevel 1 is the detailed level; any other value shows only the heading and the caller text.
    ''' Because of the Response.End at the end, code after a call to this method does not run.
    ''' </summary>
    Sub showError(ByVal slevel As Integer, ByVal sfunction As String, ByVal smessage As String, ByVal smessage2 As String, ByVal sstack As String)
        Dim sndmail As String
        Dim exstr1 As String
        Dim mailmessage As String
        Dim errorhint As String
        Dim appendstr As String
        Dim iniStr2 As String
        Dim strSubj As String
        Dim rstr5 As String
        Dim mybody As String
        Dim sbltemp As String
        Dim sr As StreamReader
        Dim functionRef As String = "Unknown Function"
        appendstr = ""
        errorhint = ""
        ' Only the exact value NO switches to the short customer message and turns on file
        ' logging; any other value, including empty, shows full details.
        Dim dbg As String = getWebConfigSetting("debugging")

        sndmail = HttpContext.Current.Request.ServerVariables("SCRIPT_NAME") & ""
        pderror = "Store Screen Error"
        If (Not (IsDBNull(smessage))) Then
            ' The matches below are run in order against the lowercased message, so when several
            ' phrases match, the last matching block sets errorhint.
            exstr1 = LCase(smessage)
            appendstr = smessage
            If ((InStr(exstr1, "fatal error") > 0) Or (InStr(exstr1, "syntax error") > 0)) Then
                functionRef = "Check the Output Below"
                errorhint = "Not a Problem preventing page from executing :Code in the ASpdtJ.asp IIS Package "
            End If
            If ((InStr(exstr1, "microsoft jet database engine error") > 0)) Then
                functionRef = "ERROR: Database Connectivity Problem(FatalError)"
                errorhint = "Database Connecitivy problem: Check if the Database is not corrupt/ToUpper big/Table Does not Exist/Database File Does not Exist/Check if the Database Driver used is compatible with the server"
            End If
            If ((InStr(exstr1, "invalid column name") > 0) Or (InStr(exstr1, "parameter is incorrect") > 0) Or (InStr(exstr1, "item cannot be found") > 0) Or (InStr(exstr1, "invalid table name") > 0)) Then
                functionRef = "ERROR: Database Inconsistency  Problem (Fatal Error)"
                errorhint = "Database Inconsistency: Check whether a field is missing in the table,ALSO Check whether the web config setting and the database name used in the project are consisted across the package."
            End If
            If ((InStr(exstr1, "erations are not allowed when the object is open") > 0)) Then
                errorhint = "ProgrammerError: Check the Coding ,The Function might be used more,please check before you close a record set object,only after checking close your Open Record Set Object.."
            End If
            If ((InStr(exstr1, "specified cast is not valid") > 0)) Then
                errorhint = "ProgrammerError: Check whether the value is an integer type or a string type..(Error is raised when  a Numeric type is passed a string variable ).."
            End If
            If Trim(exstr1) = "500" Then
                errorhint = "ProgrammerError: 500  Error is raised when a Software Module,function or a Variable [if Option Strict is ON ) is  not declared in the CodeBehind and yet is Referenced in the Asp Page..."
            End If
            If ((InStr(exstr1, "window.onload") > 0)) Then
                errorhint = "ProgrammerError: 500  Error is raised when  you forget to include a Reference to A Javascript Function passed to the window.onload for an e.g <BODY onload=aa(av), if the Javascript Function is Not Defined you get this error"
            End If
            ' Clearing dbg here means this message is always shown with full details and is never
            ' written to the log.
            If ((InStr(exstr1, "fossos loaded the log4net") > 0)) Then
                dbg = ""
            End If

        End If
        ' A non-empty smessage2 overrides any heading chosen by the phrase matching above.
        If (smessage2 <> "") Then
            functionRef = smessage2
        End If
        mybody = ""
        mybody = mybody & "<Center><b><font size=3 color=blue>Document Produced on " & functionRef & "</font></b></Center>"
        ' For example, sfunction "LoadCart" and smessage "invalid column name" give "LoadCart Call
        ' from invalid column name".
        If (sfunction <> "") Then
            appendstr = sfunction & " Call from " & appendstr
        End If
        ' With debugging NO at level 1, visitors get only the generic contact line; at level 0 the
        ' caller text is still shown whatever the debugging value.
        If ((dbg = "NO") And (slevel = 1)) Then
            mybody = mybody & " <Center><b><font size=3 color=red>Please Contact Us.  We will fix the problem as soon as possible.</font></b></Center>"
        Else
            If appendstr <> "" Then
                mybody = mybody & "<Center><b><font color=blue>sFunctionname=</font></b></Center>"
                mybody = mybody & "<Center><b><font color=red> " & dohtmlencode(appendstr) & "</font></b></Center>"
            End If
            If (slevel = 1) Then
                If (errorhint <> "") Then
                    mybody = mybody & "<DIV><center><b><font size=+2 color=red>Error Description:</font></b></center></DIV>"
                    mybody = mybody & "<Center><b><font color=red> " & dohtmlencode(errorhint) & "</font></b></Center>"
                End If
                ' This block is added only when adminerrors is 1 and the body built so far already
                ' contains that exact phrase, which can only come from the caller text or the
                ' hint.
                If (((adminerrors = 1)) And (InStr(mybody, "Please Post The Problem") <> 0)) Then
                    mybody = mybody & "<p align=""center""><b><font color=red>"
                    If (InStr(sndmail, "manager/") > 0) Then
                        mybody = mybody & "An error occured while processing the page. Check the error log for details."
                    Else
                        mybody = mybody & "Some error in processing has occured. "
                        mybody = mybody & "Please notify Your Webmaster ."
                    End If
                    mybody = mybody & "</font></b></Center>"
                End If
                ' File name, version and framework version are always added at level 1 once this
                ' branch is reached, even when no hint matched.
                mybody = mybody & "<Center><b><font size=+2 color=red>File Name</font></b></Center>"
                mybody = mybody & "<Center><b><font color=red> " & dohtmlencode(sndmail) & "</font></b></Center>"
                mybody = mybody & "<Center><b><font size=+2 color=red>Version</font></b></Center>"
                mybody = mybody & "<Center><b><font color=red> " & getversion() & "</font></b></Center>"
                mybody = mybody & "<Center><b><font size=+2 color=red>Framework Version</font></b></Center>"
                mybody = mybody & "<Center><b><font color=red> " & System.Environment.Version.ToString() & "</font></b></Center><Br>"
                mybody = mybody & "<Br>"
                If (((Not (IsDBNull(sstack))) And (sstack <> ""))) Then
                    mybody = mybody & "<Center><b><font size=+2 color=red>Error Stack</font></b></Center>"
                    mybody = mybody & "<Center><b><font color=red> " & dohtmlencode(sstack) & "</font></b></Center>"
                End If
                mybody = mybody & "</font></b></Center>"
            End If
        End If
        ' Replace with start 1 and the default count rewrites every occurrence; the compare is
        ' case-sensitive, so the check and the replacement must match the phrase exactly.
        If ((adminerrors = 1) And (InStr(sndmail, "manager/") = 0)) Then
            If (InStr(mybody, "Please Post The Problem") <> 0) Then mybody = Replace(mybody, "Please Post The Problem", "Some Error has occured please notify the Administrator", 1)
            If (InStr(mybody, "PLEASE INCLUDE THE INFO LISTED BELOW") <> 0) Then mybody = Replace(mybody, "INFO LISTED BELOW", "XXXX", 1)
        End If
        mailmessage = ""
        sbltemp = ""
        Dim relpath As String
        relpath = ""
        ' Pages under manager/ sit one folder deeper, so the template path steps up one level;
        ' MapPath resolves it against the current request.
        If (adminerrors = 1) Then
            Try
                Dim rpath As String
                If (InStr(sndmail, "manager/") > 0) Then
                    rpath = "../config/error.htm"
                Else
                    rpath = "config/error.htm"
                End If
                relpath = HttpContext.Current.Server.MapPath(rpath)
                If (System.IO.File.Exists(relpath)) Then
                    sr = New StreamReader(relpath)
                    mailmessage = sr.ReadToEnd()
                    sr.Close()
                End If

            Catch ex As Exception
                ' A missing file or a read failure leaves mailmessage empty, which selects the
                ' built-in template below.
                mailmessage = ""
            End Try
        End If
        ' When AdminEmail is set, the body built above is discarded and the page shows that
        ' setting's value, plus the heading at level 0.
        If ((getWebConfigSetting("AdminEmail") & "") <> "") Then

            mybody = getWebConfigSetting("AdminEmail")
            If (slevel = 0) Then
                mybody = mybody & "<br/><font color=red><b>" & functionRef & " </b></font>"
            End If

        End If
        ' Built-in template carrying the three placeholder comments that the replacements below
        ' fill in.
        If (mailmessage = "") Then
            mailmessage = "<HTML>"
            mailmessage = mailmessage & "<head><title>Error has occured in the processing</title>  </head>"
            mailmessage = mailmessage & "<body bgcolor=""FFFFFF"">"
            mailmessage = mailmessage & "<font color=""#FF0000"" size=""+2"">Auto Generated Error Mail</font></p></DIV>"
            mailmessage = mailmessage & "<DIV align=""center"" id=""v1"">"
            mailmessage = mailmessage & "<center>"
            mailmessage = mailmessage & "<Br><BR>"
            mailmessage = mailmessage & "<!--BodyMessage-->"
            mailmessage = mailmessage & "<Br>"
            mailmessage = mailmessage & "<!--notetofolks-->"
            mailmessage = mailmessage & "<Br>"
            mailmessage = mailmessage & "<!--### Customize here -->"
            mailmessage = mailmessage & "</center>"
            mailmessage = mailmessage & "</DIV>"
            mailmessage = mailmessage & "<Br><BR>"
            mailmessage = mailmessage & "</body>"
            mailmessage = mailmessage & "</HTML>"
        End If

        ' Start 1 and count -1 replace every occurrence, with a case-sensitive compare; sbltemp is
        ' still empty here, so the customize marker is removed.
        mailmessage = Replace(mailmessage, "<!--BodyMessage-->", mybody, 1, -1, CompareMethod.Binary)
        mailmessage = Replace(mailmessage, "<!--notetofolks-->", "", 1, -1, CompareMethod.Binary)
        mailmessage = Replace(mailmessage, "<!--### Customize here -->", sbltemp, 1, -1, CompareMethod.Binary)
        HttpContext.Current.Response.Write(mailmessage)
        ' Failures during unloading are ignored so the cache headers, logging and Response.End
        ' still happen.
        Try
            MasterFunctions.UnLoadPDMaster()
        Catch ex As Exception
        End Try
        ' These headers are set after the body is written, which works only while the response is
        ' still buffered.
        HttpContext.Current.Response.Expires = 60
        HttpContext.Current.Response.AddHeader("pragma", "no-cache")
        HttpContext.Current.Response.AddHeader("cache-control", "private")
        HttpContext.Current.Response.CacheControl = "no-cache"
        ' Dedupe key made from the browser string and the message length, e.g. agent Mozilla/5.0
        ' with a 42-character message gives "Mozilla/5.0 has an error 42"; a different message of
        ' the same length counts as a repeat.
        strSubj = HttpContext.Current.Request.ServerVariables("HTTP_USER_AGENT") & " has an error " & Len(appendstr)

        Dim olderr As String

        If (HttpContext.Current.Request.Cookies("ErrorString") Is Nothing) Then
            olderr = ""
        Else
            olderr = HttpContext.Current.Request.Cookies("ErrorString").Value & ""
        End If

        ' The report is logged only when this key differs from the one stored in the cookie by an
        ' earlier logged error.
        If ((slevel = 1) And (dbg = "NO") And (olderr <> strSubj)) Then
            rstr5 = "Error has Occured in the processing <BR> <BR> File Path : " & HttpContext.Current.Request.ServerVariables("SERVER_NAME") & "<BR> <BR>Error Details:"
            rstr5 = rstr5 & "<BR>Function Name: " & functionRef
            rstr5 = rstr5 & "<BR> Error Message: " & appendstr
            rstr5 = rstr5 & "<BR>Called From:" & errorhint
            rstr5 = rstr5 & "<BR>Server Info:" & HttpContext.Current.Request.ServerVariables("SCRIPT_NAME")
            rstr5 = rstr5 & "<BR>Cookies:"

            Dim iterator As Object
            ' Enumerating the cookie, form and query collections yields their key names; each
            ' value is looked up by key and passed through maskLoggedValue.
            For Each iterator In HttpContext.Current.Request.Cookies
                rstr5 = rstr5 & "" & iterator & "=" & maskLoggedValue(iterator, HttpContext.Current.Request.Cookies(iterator).Value()) & "<BR>"
            Next

            rstr5 = rstr5 & "<BR>"
            rstr5 = rstr5 & "Form:"
            For Each iterator In HttpContext.Current.Request.Form
                rstr5 = rstr5 & "" & iterator & "=" & maskLoggedValue(iterator, HttpContext.Current.Request.Form(iterator)) & "<BR>"
            Next
            rstr5 = rstr5 & "<BR>"
            rstr5 = rstr5 & "QueryString:"
            For Each iterator In HttpContext.Current.Request.QueryString
                rstr5 = rstr5 & "" & iterator & "=" & maskLoggedValue(iterator, HttpContext.Current.Request.QueryString(iterator)) & "<BR>" & "<BR>"
            Next
            rstr5 = rstr5 & "User Agent: "
            rstr5 = rstr5 & HttpContext.Current.Request.ServerVariables("HTTP_USER_AGENT") & "<BR>"
            ' The stack argument is recorded under the ThrowGuid label.
            rstr5 = rstr5 & "ThrowGuid:" & sstack
            rstr5 = rstr5 & "<BR>Asp.net MixerLink Version :" & getversion() & "<BR>Framework Version:" & System.Environment.Version.ToString()

            iniStr2 = getWebConfigSetting("notify")
            ' The notify setting and the fixed tag errre are passed to WriteDataToFile along with
            ' the report.
            WriteDataToFile("errre", iniStr2, rstr5)
            ' Storing the key as a cookie without an expiry keeps it for the browser session,
            ' which suppresses duplicate logs from that browser.
            HttpContext.Current.Response.Cookies("ErrorString").Value = strSubj
        End If
        ' Response.End stops page processing immediately, so nothing rendered or run after this
        ' call reaches the client.
        HttpContext.Current.Response.End()

    End Sub

    ''' <summary>
    ''' Replaces the value with **** when the lowercased key contains any of the listed fragments as
    ''' a substring. For example, "UserPassword" matches pass and "ASP.NET_SessionId" matches
    ''' session, but the fragments also catch unrelated names such as "author". A Nothing key
    ''' becomes an empty string and is returned unmasked.
    ''' </summary>
    Private Function maskLoggedValue(ByVal key As Object, ByVal value As Object) As Object
        Dim lkey As String = LCase(CStr(key) & "")
        If (InStr(lkey, "pass") > 0) Or (InStr(lkey, "pwd") > 0) Or (InStr(lkey, "card") > 0) Or (InStr(lkey, "cvv") > 0) Or (InStr(lkey, "ccnum") > 0) Or (InStr(lkey, "session") > 0) Or (InStr(lkey, "auth") > 0) Or (InStr(lkey, "token") > 0) Then
            Return "****"
        End If
        Return value
    End Function

End Class
End Namespace
