' Builds an HTML error page for the current request, writes it out and then ends the response.
' showError picks a heading and an extra hint by looking for fixed substrings in the lowercased
' message, and collects an HTML fragment in slist whose content depends on a web config debug
' setting, on slevel and on the admin flag adminerrors. That fragment is dropped into a template,
' read from disk when adminerrors is 1 or otherwise assembled from StringTable pieces. After
' output it calls UnLoadPDMaster and sets no-cache headers; at level 1, under one debug setting,
' it also appends cookies, form fields, query string and stack to a log file. Response.End closes
' the request, so nothing after this call runs.
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports App.Resources

Namespace WELMENIX
Partial Public Class PDMasterFunctions
    Inherits Page

    ''' <summary>
    ''' slevel 9 adds a debug block and slevel 1 allows file logging, while other values affect
    ''' neither. A non-empty smessage2 replaces the chosen heading, and a non-empty sfunction is
    ''' placed in front of the details.
    ''' </summary>
    Public Sub showError(ByVal slevel As Integer, ByVal sfunction As String, ByVal smessage As String, ByVal smessage2 As String, ByVal sstack As String)
        Dim serrortemplatehtml As String
        Dim sremoteuser As String
        Dim pdenableerrorwebsiteadmin As Object
        Dim sdetailstring As String
        Dim sheading2 As String
        Dim sdetails As String
        Dim sheading As String
        Dim pdlastpagecookie As String
        Dim snewpageurl As String
        Dim pdenableerrorwebsiteuser As Object
        Dim errorlogfilepath As String
        Dim sadmincreditimagehtml As String
        Dim pdwebconfig11debug As String
        Dim sdebugline As String
        Dim slist As String
        Dim sappvirpath As Object
        Dim serrortemplatepath As String
        Dim strFilePath As String
        Dim sformitem As Object
        Dim sformvalue As Object

        ' Default heading, kept unless a keyword test below or smessage2 replaces it.
        sheading = StringTable.GetString(10491)
        sdetails = ""
        sheading2 = ""
        pdwebconfig11debug = getWebConfigSetting(StringTable.GetString(10594))
        ' Appending "" turns a missing server variable into an empty string, so the InStr tests on
        ' sremoteuser further down never get Nothing.
        sremoteuser = System.Web.HttpContext.Current.Request.ServerVariables(StringTable.GetString(498)) & ""

        If IsDBNull(smessage) = False Then
            Dim lmessage As String
            lmessage = LCase(smessage)
            sdetails = smessage

            ' The keyword tests run in order and each match overwrites the earlier one. Only the
            ' first three tests set sheading, so a message matching both the third and fifth tests
            ' gets the third test's heading and the fifth test's hint.
            If InStr(lmessage, StringTable.GetString(10621)) > 0 Or InStr(lmessage, StringTable.GetString(10676)) > 0 Then
                sheading = StringTable.GetString(10715)
                sheading2 = StringTable.GetString(10983)
            End If
            If InStr(lmessage, StringTable.GetString(11589)) > 0 Then
                sheading = StringTable.GetString(11666)
                sheading2 = StringTable.GetString(11820)
            End If
            If InStr(lmessage, StringTable.GetString(12398)) > 0 Or InStr(lmessage, StringTable.GetString(12499)) > 0 Or InStr(lmessage, StringTable.GetString(12536)) > 0 Or InStr(lmessage, StringTable.GetString(12565)) > 0 Then
                sheading = StringTable.GetString(12604)
                sheading2 = StringTable.GetString(12838)
            End If
            If InStr(lmessage, StringTable.GetString(13408)) > 0 Then
                sheading2 = StringTable.GetString(13475)
            End If
            If InStr(lmessage, StringTable.GetString(13665)) > 0 Then
                sheading2 = StringTable.GetString(13766)
            End If
            ' This test needs the whole trimmed message to equal the string, unlike the substring
            ' tests around it.
            If Trim(lmessage) = StringTable.GetString(14046) Then
                sheading2 = StringTable.GetString(14077)
            End If
            If InStr(lmessage, StringTable.GetString(14651)) > 0 Then
                sheading2 = StringTable.GetString(14700)
            End If

        End If

        ' This runs after keyword matching, so smessage2 replaces only the heading and the matched
        ' hint in sheading2 stays.
        If smessage2 <> "" Then
            sheading = smessage2
        End If

        slist = ""

        slist = slist & StringTable.GetString(15024) & sheading & StringTable.GetString(5944)

        If sfunction <> "" Then
            ' For example, sfunction "Save" gives details of "Save", then the separator, then the
            ' original message.
            sdetails = sfunction & StringTable.GetString(15077) & sdetails
        End If

        ' When the debug setting equals this value, only a fixed fragment is added and the details
        ' and hint are hidden. Otherwise they are shown html-encoded.
        If pdwebconfig11debug = StringTable.GetString(486) Then
            slist = slist & StringTable.GetString(15102)
        Else
            ' InStr returns a position, so the test holds when adminerrors is 1 and either heading
            ' contains the marker anywhere (position 1 or more).
            If (adminerrors = 1 And (InStr(sheading, StringTable.GetString(15258)) Or InStr(sheading2, StringTable.GetString(15258)))) Then
                slist = slist & StringTable.GetString(15305)
                ' The text shown depends on whether the remote user contains a marker string. The
                ' same test picks the template file further down.
                If InStr(sremoteuser, StringTable.GetString(15362)) > 0 Then
                    slist = slist & StringTable.GetString(15377)
                Else
                    slist = slist & StringTable.GetString(15691)
                    slist = slist & StringTable.GetString(16201)
                End If
                slist = slist & StringTable.GetString(5944)
            End If
            If sdetails <> "" Then
                slist = slist & StringTable.GetString(16415)
                slist = slist & StringTable.GetString(16518) & dohtmlencode(sdetails) & StringTable.GetString(5944)
            End If

            If sheading2 <> "" Then
                slist = slist & StringTable.GetString(16563)
                slist = slist & StringTable.GetString(16518) & dohtmlencode(sheading2) & StringTable.GetString(5944)
            End If
        End If

        ' Because this is ElseIf, level 9 shows only the encoded server variable line and never
        ' the user, version, runtime and stack block, even when the debug setting is empty.
        If slevel = 9 Then
            slist = slist & StringTable.GetString(16666)
            snewpageurl = System.Web.HttpContext.Current.Request.ServerVariables(StringTable.GetString(9695)) & ""
            sdebugline = StringTable.GetString(16677) & dohtmlencode(snewpageurl) & StringTable.GetString(16821)
            slist = slist & StringTable.GetString(16866)
            slist = slist & StringTable.GetString(16973)
            slist = slist & StringTable.GetString(15305)
            slist = slist & sdebugline
            slist = slist & StringTable.GetString(5944)
            slist = slist & StringTable.GetString(5944)
        ElseIf pdwebconfig11debug = "" Then
            slist = slist & StringTable.GetString(17137)
            slist = slist & StringTable.GetString(16518) & dohtmlencode(sremoteuser) & StringTable.GetString(5944)
            slist = slist & StringTable.GetString(17210)
            slist = slist & StringTable.GetString(16518) & getversion() & StringTable.GetString(5944)
            slist = slist & StringTable.GetString(17301)
            slist = slist & StringTable.GetString(16518) & Environment.Version.ToString & StringTable.GetString(17394)
            slist = slist & StringTable.GetString(17532)
            ' The stack section is added only for a non-empty stack.
            If IsDBNull(sstack) = False And sstack <> "" Then
                slist = slist & StringTable.GetString(17619)
                slist = slist & StringTable.GetString(16518) & dohtmlencode(sstack) & StringTable.GetString(5944)
            End If
            slist = slist & StringTable.GetString(5944)
        End If

        ' For users without the marker, every occurrence of the marker text in the assembled list
        ' is swapped for another string before output.
        If adminerrors = 1 And InStr(sremoteuser, StringTable.GetString(15362)) = 0 Then
            If InStr(slist, StringTable.GetString(15258)) Then
                slist = Replace(slist, StringTable.GetString(15258), StringTable.GetString(17692))
            End If
        End If

        ' The image URL is built from the application path, the shop folder setting (normalised by
        ' fixfolderpaths) and a fixed suffix. pdshopfolder, pdimgurl and pdadmincreditimagehtml
        ' are not declared in this method, so this writes class-level state as a side effect.
        sappvirpath = System.Web.HttpContext.Current.Request.ApplicationPath & StringTable.GetString(2142)
        sappvirpath = Replace(CStr(sappvirpath), StringTable.GetString(17822), StringTable.GetString(2142))
        pdshopfolder = getWebConfigSetting(StringTable.GetString(225))
        pdshopfolder = fixfolderpaths(pdshopfolder, StringTable.GetString(407))
        pdimgurl = sappvirpath & pdshopfolder & StringTable.GetString(2101)
        pdadmincreditimagehtml = StringTable.GetString(17827) & pdimgurl & StringTable.GetString(17959)

        pdenableerrorwebsiteuser = getWebConfigSetting(StringTable.GetString(5957))
        pdenableerrorwebsiteadmin = getWebConfigSetting(StringTable.GetString(5974))

        ' The credit image is left out when either setting matches its value. Otherwise the stored
        ' image HTML is used.
        If (pdenableerrorwebsiteuser = StringTable.GetString(486) Or pdenableerrorwebsiteadmin = StringTable.GetString(7261)) Then
            sadmincreditimagehtml = ""
        Else
            sadmincreditimagehtml = pdadmincreditimagehtml
        End If

        serrortemplatehtml = ""

        ' A template file is read only when adminerrors is 1. The path depends on the remote user
        ' marker, and a missing file or any read error leaves the template empty, so the built-in
        ' template below is used.
        If adminerrors = 1 Then
            Try
                If InStr(sremoteuser, StringTable.GetString(15362)) > 0 Then
                    serrortemplatepath = StringTable.GetString(18119)
                Else
                    serrortemplatepath = StringTable.GetString(18150)
                End If
                strFilePath = HttpContext.Current.Server.MapPath(serrortemplatepath)
                If System.IO.File.Exists(strFilePath) Then
                    Dim MyStreamReader As StreamReader = New StreamReader(strFilePath)
                    serrortemplatehtml = MyStreamReader.ReadToEnd()
                    MyStreamReader.Close()
                End If
            Catch ex As Exception
                serrortemplatehtml = ""
            End Try
        End If

        ' A non-empty config value replaces the whole assembled list, dropping every heading and
        ' detail built above.
        If (getWebConfigSetting(StringTable.GetString(18169)) & "") <> "" Then
            slist = getWebConfigSetting(StringTable.GetString(18169))
        End If

        ' Built-in template used whenever no file template was loaded.
        If serrortemplatehtml = "" Then
            serrortemplatehtml = StringTable.GetString(18206)
            serrortemplatehtml = serrortemplatehtml & StringTable.GetString(18454)
            serrortemplatehtml = serrortemplatehtml & StringTable.GetString(18467)
            serrortemplatehtml = serrortemplatehtml & StringTable.GetString(18480)
            serrortemplatehtml = serrortemplatehtml & StringTable.GetString(18495)
            serrortemplatehtml = serrortemplatehtml & StringTable.GetString(18580)
            serrortemplatehtml = serrortemplatehtml & StringTable.GetString(18681)
            serrortemplatehtml = serrortemplatehtml & StringTable.GetString(18815)
            serrortemplatehtml = serrortemplatehtml & StringTable.GetString(18914)
            serrortemplatehtml = serrortemplatehtml & StringTable.GetString(19058)
            serrortemplatehtml = serrortemplatehtml & StringTable.GetString(19157)
            serrortemplatehtml = serrortemplatehtml & StringTable.GetString(19274)
            serrortemplatehtml = serrortemplatehtml & StringTable.GetString(19291)
            serrortemplatehtml = serrortemplatehtml & StringTable.GetString(19779)
            serrortemplatehtml = serrortemplatehtml & StringTable.GetString(19794)
            serrortemplatehtml = serrortemplatehtml & StringTable.GetString(19807)
            serrortemplatehtml = serrortemplatehtml & StringTable.GetString(19834)
        End If

        ' The placeholders are swapped for the list, a fixed string and the credit image. If a
        ' file template lacks a placeholder, Replace leaves it unchanged and that content simply
        ' does not appear.
        serrortemplatehtml = Replace(serrortemplatehtml, StringTable.GetString(19968), slist)
        serrortemplatehtml = Replace(serrortemplatehtml, StringTable.GetString(19991), StringTable.GetString(20036))
        serrortemplatehtml = Replace(serrortemplatehtml, StringTable.GetString(20049), sadmincreditimagehtml)

        ' The activation status is set before output and before UnLoadPDMaster runs.
        _activationStatus = StringTable.GetString(1408)

        'Start of error output
        System.Web.HttpContext.Current.Response.Write(serrortemplatehtml)

        ' The header and cache calls below come after the page is written, so they rely on the
        ' response still being buffered, because headers cannot be added once output has been
        ' flushed. Expires is in minutes.
        UnLoadPDMaster()

        System.Web.HttpContext.Current.Response.Expires = 60
        System.Web.HttpContext.Current.Response.AddHeader(StringTable.GetString(10384), StringTable.GetString(10397))
        System.Web.HttpContext.Current.Response.AddHeader(StringTable.GetString(10414), StringTable.GetString(10441))
        System.Web.HttpContext.Current.Response.CacheControl = StringTable.GetString(10397)

        ' A missing cookie counts as an empty last-page value, so the first error from a client is
        ' always eligible for logging.
        If System.Web.HttpContext.Current.Request.Cookies(StringTable.GetString(20084)) Is Nothing Then
            pdlastpagecookie = ""
        Else
            pdlastpagecookie = System.Web.HttpContext.Current.Request.Cookies(StringTable.GetString(20084)).Value & ""
        End If
        ' Logging needs level 1, the matching debug setting and a last-page cookie that differs
        ' from sfunction. For example, two "Save" errors in a row from one client log only the
        ' first.
        If slevel = 1 And pdwebconfig11debug = StringTable.GetString(486) And pdlastpagecookie <> sfunction & "" Then
            sdetailstring = StringTable.GetString(20093) & HttpContext.Current.Request.ServerVariables(StringTable.GetString(20146)) & StringTable.GetString(20169)
            sdetailstring = sdetailstring & StringTable.GetString(20236) & sheading
            sdetailstring = sdetailstring & StringTable.GetString(20273) & sdetails
            sdetailstring = sdetailstring & StringTable.GetString(20336) & sheading2
            sdetailstring = sdetailstring & StringTable.GetString(20375) & HttpContext.Current.Request.ServerVariables(StringTable.GetString(498))
            sdetailstring = sdetailstring & StringTable.GetString(20420)

            ' Cookie values are logged in full, one name and value pair per line.
            For Each sformitem In HttpContext.Current.Request.Cookies
                sdetailstring = sdetailstring & StringTable.GetString(20465) & sformitem & StringTable.GetString(20468) & HttpContext.Current.Request.Cookies(sformitem).Value & StringTable.GetString(6131)
            Next

            sdetailstring = sdetailstring & StringTable.GetString(6131)
            sdetailstring = sdetailstring & StringTable.GetString(20491)
            For Each sformitem In HttpContext.Current.Request.Form
                sformvalue = HttpContext.Current.Request.Form(sformitem)
                ' Form fields whose lowercased name contains "pass" or "card", such as "Password"
                ' or "CardNumber", are logged as "***" instead of their value.
                If InStr(LCase(sformitem & ""), "pass") > 0 Or InStr(LCase(sformitem & ""), "card") > 0 Then
                    sformvalue = "***"
                End If
                sdetailstring = sdetailstring & StringTable.GetString(20465) & sformitem & StringTable.GetString(20468) & sformvalue & StringTable.GetString(6131)
            Next

            sdetailstring = sdetailstring & StringTable.GetString(6131)
            sdetailstring = sdetailstring & StringTable.GetString(20524)
            For Each sformitem In HttpContext.Current.Request.QueryString
                ' Each query string pair ends with the line separator twice, unlike the cookie and
                ' form entries.
                sdetailstring = sdetailstring & StringTable.GetString(20465) & sformitem & StringTable.GetString(20468) & HttpContext.Current.Request.QueryString(sformitem) & StringTable.GetString(6131) & StringTable.GetString(6131)
            Next

            sdetailstring = sdetailstring & StringTable.GetString(20571)
            sdetailstring = sdetailstring & HttpContext.Current.Request.ServerVariables(StringTable.GetString(9321)) & StringTable.GetString(6131)
            sdetailstring = sdetailstring & StringTable.GetString(20620) & sstack
            sdetailstring = sdetailstring & StringTable.GetString(20665) & getversion() & StringTable.GetString(20744) & Environment.Version.ToString

            ' The log path comes from the web config and is passed with a fixed first argument to
            ' WriteDataToFile.
            errorlogfilepath = getWebConfigSetting(StringTable.GetString(20783))
            WriteDataToFile(StringTable.GetString(20810), errorlogfilepath, sdetailstring)

            ' The cookie stores sfunction so the next error from this client with the same
            ' sfunction skips the check above.
            System.Web.HttpContext.Current.Response.Cookies(StringTable.GetString(20084)).Value = sfunction 'This cookie is used to track last page to allow for testing if cookie overwrite is needed
        End If

        ' Response.End stops the request, so code in callers after showError does not run.
        System.Web.HttpContext.Current.Response.End()

    End Sub

End Class
End Namespace
