' Builds HTML and script fragments for this page class from StringTable pieces and shared
' settings. It rewrites URL prefixes in markup, renders a button in one of several styles, and
' fills the shared fields alert_html, jsredirect_html and ppicjs_html for other code to emit.
' jssecureredirect only stores a target in gotosecurepage. That target takes effect only if it is
' set before getDynamicJS runs, because getDynamicJS reads gotosecurepage to decide on a redirect
' block. getButton reads its style values through Readlangtag between paired openlangnode and
' closelangnode calls.
Imports System.Web
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Nine search-and-replace passes run in a fixed order, each on the previous pass's output, so
    ''' a later pattern can match text an earlier pass produced. Each replacement is a looked-up
    ''' prefix followed by pdimgurl, pdimagesurl or pdurl.
    ''' </summary>
    Public Function makeurlsrelative(ByVal strin As String) As String

        strin = Replace(strin, StringTable.GetString(96112), StringTable.GetString(96131) & pdimgurl)
        strin = Replace(strin, StringTable.GetString(96142), StringTable.GetString(96159) & pdimgurl)
        strin = Replace(strin, StringTable.GetString(75684), StringTable.GetString(96131) & pdimagesurl)
        strin = Replace(strin, StringTable.GetString(96168), StringTable.GetString(20468) & pdimgurl)
        strin = Replace(strin, StringTable.GetString(96179), StringTable.GetString(70402) & pdimgurl)
        strin = Replace(strin, StringTable.GetString(96198), StringTable.GetString(96227) & pdimagesurl)
        strin = Replace(strin, StringTable.GetString(96236), StringTable.GetString(70402) & pdimagesurl)
        strin = Replace(strin, StringTable.GetString(96267), StringTable.GetString(96284) & pdurl)
        strin = Replace(strin, StringTable.GetString(96295), StringTable.GetString(68002) & pdurl)
        ' Runs only when pdsecurepage and urlfix both equal 1. The first two steps swap
        ' pdurl-based prefixes written by the passes above for pdsslurl, so they depend on running
        ' after those passes.
        If pdsecurepage = 1 And urlfix = 1 Then
            strin = Replace(strin, StringTable.GetString(96227) & pdurl, StringTable.GetString(96227) & pdsslurl)
            strin = Replace(strin, StringTable.GetString(70402) & pdurl, StringTable.GetString(70402) & pdsslurl)
            strin = Replace(strin, StringTable.GetString(96314), StringTable.GetString(96337))
            strin = Replace(strin, StringTable.GetString(96372), StringTable.GetString(96397))
        End If

        makeurlsrelative = strin
    End Function
    ''' <summary>
    ''' Only records the target; the redirect markup is built later by getDynamicJS when
    ''' gotosecurepage is non-empty.
    ''' </summary>
    Public Sub jssecureredirect(ByVal strin As String)
        gotosecurepage = strin
    End Sub
    Public Function getButton(ByVal buttfield As String, ByVal butttext As String, ByVal buttlink As String, ByVal buttpost As String) As String
        Dim buttname As String
        Dim button_html As String
        Dim linkurl As String
        ' A non-empty buttpost wraps buttpost in looked-up text to form linkurl, and buttlink is
        ' then not used for linkurl. Some style branches below still embed buttlink directly.
        If Len(buttpost) > 0 Then
            linkurl = StringTable.GetString(96434) & buttpost & StringTable.GetString(96509)
        Else
            linkurl = buttlink
        End If
        Dim buttstylename As String = ""
        ' CBool on this string yields False for "False" or "0", and throws InvalidCastException
        ' for text that is neither a boolean nor a number.
        Dim cpnode As String = openlangnode(StringTable.GetString(96532) & buttfield)
        Dim buttcolor As String
        Dim buttbackgroundcolor As String
        Dim buttstyletype_t As String
        Dim buttstyletext As String
        ' Without a node, the store-level text color, background color and style type are used as
        ' they are.
        If Not CBool(cpnode) Then
            buttcolor = butttxcolor
            buttbackgroundcolor = buttbgcolor
            buttstyletype_t = buttstyletype
            butttext = ""
        Else
            buttcolor = fixcolor(Readlangtag(StringTable.GetString(25222)))
            buttbackgroundcolor = fixcolor(Readlangtag(StringTable.GetString(91421)))
            Dim buttname_w As String = Readlangtag(StringTable.GetString(91426))
            Dim buttname_h As String = Readlangtag(StringTable.GetString(91431))
            Dim buttname_bgcolor As String = Readlangtag(StringTable.GetString(91436))
            buttstyletype_t = Readlangtag(StringTable.GetString(91441))
            buttstylename = Readlangtag(StringTable.GetString(91446))
            buttstyletext = Readlangtag(StringTable.GetString(91451))
            'if text color not defined, default to store setting for text
            If buttstyletype_t = StringTable.GetString(9299) Then
                If buttcolor = "" Or IsDBNull(buttcolor) Then
                    buttcolor = pdcolor5
                End If
            End If
            ' This second fallback runs for every style type; it applies only if the
            ' style-specific fallback above left the color empty.
            If buttcolor = "" Or IsDBNull(buttcolor) Then
                buttcolor = butttxcolor
            End If
            'if bg not defined default to store setting
            If buttbackgroundcolor = "" Or IsDBNull(buttbackgroundcolor) Then
                buttbackgroundcolor = buttbgcolor
            End If
            ' An empty style type or a mobile page discards every per-node value and restores all
            ' three store defaults, overriding the fallbacks just applied.
            If buttstyletype_t = "" Or IsDBNull(buttstyletype_t) Or thisismobilepage = 1 Then
                buttcolor = butttxcolor
                buttbackgroundcolor = buttbgcolor
                buttstyletype_t = buttstyletype
            End If

            butttext = buttstyletext
            ' A style name containing neither looked-up marker is treated as relative and prefixed
            ' with pdimagesurl; for example, "b.gif" becomes pdimagesurl & "b.gif".
            If InStr(buttstylename, StringTable.GetString(2110)) = 0 And InStr(buttstylename, StringTable.GetString(2125)) = 0 Then
                buttstylename = pdimagesurl & buttstylename
            End If
        End If
        ' Called on both paths, so every openlangnode call above is paired with a close before any
        ' markup is built.
        closelangnode()
        ' Runs after every earlier choice, so mobile pages always use this style type whatever the
        ' node or defaults say.
        If thisismobilepage = 1 Then
            buttstyletype_t = StringTable.GetString(25518)
        End If
        ' The name attribute text is built only for a non-empty buttfield; otherwise an empty name
        ' is embedded in the markup.
        If buttfield <> "" Then
            buttname = StringTable.GetString(20465) & buttfield
        Else
            buttname = ""
        End If

        ' The first matching style wins, and any unmatched type, including an empty one, falls to
        ' the final Else. The forcebuttaslink case is tested before the plain case of the same
        ' type and differs only in leaving buttcolor out.
        If buttstyletype_t = StringTable.GetString(9299) And forcebuttaslink = 1 Then
            button_html = StringTable.GetString(96549) & buttname & StringTable.GetString(96588) & linkurl & StringTable.GetString(6448) & butttext & StringTable.GetString(85766)
        ElseIf buttstyletype_t = StringTable.GetString(9299) Then
            button_html = StringTable.GetString(96549) & buttname & StringTable.GetString(96588) & linkurl & StringTable.GetString(96605) & buttcolor & StringTable.GetString(6448) & butttext & StringTable.GetString(85766)
        ElseIf buttstyletype_t = StringTable.GetString(25529) Then
            ' This style renders buttstylename, which may carry the pdimagesurl prefix added
            ' above, rather than text or colors.
            button_html = StringTable.GetString(63479) & linkurl & StringTable.GetString(96638) & buttstylename & StringTable.GetString(96699)
        ElseIf buttstyletype_t = StringTable.GetString(29365) Then
            ' With buttpost present the markup carries no buttlink. Otherwise LCase makes the
            ' substring test case-insensitive, and its result chooses between two forms that both
            ' embed buttlink.
            If Len(buttpost) > 0 Then
                button_html = StringTable.GetString(96712) & buttname & StringTable.GetString(96799) & buttbackgroundcolor & StringTable.GetString(96854) & buttcolor & StringTable.GetString(96873) & butttext & StringTable.GetString(96892)
            Else
                button_html = ""
                If InStr(LCase(buttlink), StringTable.GetString(96901)) > 0 Then
                    button_html = button_html & StringTable.GetString(96924) & buttname & StringTable.GetString(96799) & buttbackgroundcolor & StringTable.GetString(96854) & buttcolor & StringTable.GetString(97011) & buttlink & StringTable.GetString(96873) & butttext & StringTable.GetString(96892)
                Else
                    button_html = button_html & StringTable.GetString(96924) & buttname & StringTable.GetString(96799) & buttbackgroundcolor & StringTable.GetString(96854) & buttcolor & StringTable.GetString(97034) & buttlink & StringTable.GetString(97101) & butttext & StringTable.GetString(96892)
                End If
                button_html = button_html & ""
            End If
        ElseIf buttstyletype_t = StringTable.GetString(25518) Then
            ' Mirrors the branch above without colors, using the same buttpost-then-substring test
            ' order.
            If Len(buttpost) > 0 Then
                button_html = StringTable.GetString(97122) & buttname & StringTable.GetString(96873) & butttext & StringTable.GetString(96892)
            ElseIf InStr(LCase(buttlink), StringTable.GetString(96901)) > 0 Then
                button_html = StringTable.GetString(97203) & buttname & StringTable.GetString(97011) & buttlink & StringTable.GetString(96873) & butttext & StringTable.GetString(6448)
            Else
                button_html = StringTable.GetString(97203) & buttname & StringTable.GetString(97034) & buttlink & StringTable.GetString(97101) & butttext & StringTable.GetString(6448)
            End If
        Else
            button_html = StringTable.GetString(97284) & buttname & StringTable.GetString(97397) & buttcolor & StringTable.GetString(97428) & buttbackgroundcolor & StringTable.GetString(97467) & linkurl & StringTable.GetString(6448) & butttext & StringTable.GetString(97486)
        End If
        ' When the config setting matches, two different substrings in the finished markup are
        ' both replaced by the same text. This applies to every style branch.
        If getWebConfigSetting(StringTable.GetString(72893)) = StringTable.GetString(486) Then
            button_html = Replace(button_html, StringTable.GetString(94659), StringTable.GetString(94694))
            button_html = Replace(button_html, StringTable.GetString(94794), StringTable.GetString(94694))
        End If
        getButton = button_html
    End Function
    ''' <summary>
    ''' alert_html is assigned only when checkNull(alertmessage) is non-empty; otherwise any earlier
    ''' value of alert_html is left as it was.
    ''' </summary>
    Public Sub getDynamicHtml()
        If checkNull(alertmessage) <> "" Then
            alert_html = StringTable.GetString(6131)
            alert_html = alert_html & StringTable.GetString(97511)
            alert_html = alert_html & StringTable.GetString(97576)
            ' fixjavavar is applied to the message before it is embedded in the script text. One
            ' popuptype value adds an extra line after the message, while the other uses a
            ' different lead-in.
            If popuptype = StringTable.GetString(29420) Then
                alert_html = alert_html & StringTable.GetString(97583) & fixjavavar(alertmessage) & StringTable.GetString(97610)
                alert_html = alert_html & StringTable.GetString(97621)
            Else
                alert_html = alert_html & StringTable.GetString(97658) & fixjavavar(alertmessage) & StringTable.GetString(97610)
            End If
            alert_html = alert_html & StringTable.GetString(64832)
            alert_html = alert_html & StringTable.GetString(64850)
        End If
    End Sub
    Public Sub getDynamicJS()
        'GO SECURE when requested
        Dim thispagepath As String = HttpContext.Current.Request.ServerVariables(StringTable.GetString(498))
        ' Split returns a one-element array holding an empty string when the path is empty. In
        ' that case UBound is 0 and thispagepath becomes empty.
        Dim pathsplits As Array = Split(thispagepath, StringTable.GetString(2142))
        ' Only the last segment after the split is kept, so the pathsplits element taken is always
        ' the final one.
        thispagepath = pathsplits(UBound(pathsplits))
        ' When all three conditions hold, this overwrites any target stored earlier by
        ' jssecureredirect with shopsslurl followed by the page segment. InStr over LCase makes
        ' the shopsslurl test case-insensitive.
        If enforceSSL = True And urlen = StringTable.GetString(491) And Not (InStr(LCase(shopsslurl), StringTable.GetString(97673)) = 0) Then
            gotosecurepage = shopsslurl & thispagepath
        End If
        ' A target yields a full redirect block. An empty target resets jsredirect_html to empty,
        ' so no value from an earlier call survives.
        If Len(gotosecurepage) > 0 Then
            jsredirect_html = StringTable.GetString(63874)
            jsredirect_html = jsredirect_html & StringTable.GetString(72153)
            jsredirect_html = jsredirect_html & StringTable.GetString(6131)
            jsredirect_html = jsredirect_html & StringTable.GetString(72248)
            jsredirect_html = jsredirect_html & StringTable.GetString(72269) & gotosecurepage & StringTable.GetString(72304)
            jsredirect_html = jsredirect_html & StringTable.GetString(64832)
            jsredirect_html = jsredirect_html & StringTable.GetString(64850)
        Else
            jsredirect_html = ""
        End If
        ' The block is added only if showppexpress matches, ppincontext is 1 and the lowercased
        ' page segment contains either looked-up substring. It is appended to ppicjs_html rather
        ' than assigned, so repeated calls in one request would repeat the block.
        If showppexpress = StringTable.GetString(491) And ppincontext = 1 And (InStr(LCase(thispagepath), StringTable.GetString(60486)) > 0 Or InStr(LCase(thispagepath), StringTable.GetString(97684)) > 0) Then
            ppicjs_html = ppicjs_html & StringTable.GetString(97713)
            ppicjs_html = ppicjs_html & StringTable.GetString(97734)
            ' ppmerchantid is inserted between fixed pieces, and pdshopvpath is inserted the same
            ' way a few lines below. Both are embedded without any escaping step in this method.
            ppicjs_html = ppicjs_html & StringTable.GetString(97823) & ppmerchantid & StringTable.GetString(97870)
            ppicjs_html = ppicjs_html & StringTable.GetString(97883)
            ppicjs_html = ppicjs_html & StringTable.GetString(97934)
            ppicjs_html = ppicjs_html & StringTable.GetString(64839)
            ppicjs_html = ppicjs_html & StringTable.GetString(64832)
            ppicjs_html = ppicjs_html & StringTable.GetString(97991)
            ppicjs_html = ppicjs_html & StringTable.GetString(98042) & pdshopvpath & StringTable.GetString(98065)
            ppicjs_html = ppicjs_html & StringTable.GetString(98128)
            ppicjs_html = ppicjs_html & StringTable.GetString(98157)
            ppicjs_html = ppicjs_html & StringTable.GetString(98252)
            ppicjs_html = ppicjs_html & StringTable.GetString(98343)
            ppicjs_html = ppicjs_html & StringTable.GetString(98428)
            ppicjs_html = ppicjs_html & StringTable.GetString(98513)
            ppicjs_html = ppicjs_html & StringTable.GetString(98552)
            ppicjs_html = ppicjs_html & StringTable.GetString(98627)
            ppicjs_html = ppicjs_html & StringTable.GetString(98706)
            ppicjs_html = ppicjs_html & StringTable.GetString(98795)
            ppicjs_html = ppicjs_html & StringTable.GetString(98910)
            ppicjs_html = ppicjs_html & StringTable.GetString(64832)
            ppicjs_html = ppicjs_html & StringTable.GetString(64832)
            ppicjs_html = ppicjs_html & StringTable.GetString(98977)
            ppicjs_html = ppicjs_html & StringTable.GetString(99012)
            ppicjs_html = ppicjs_html & StringTable.GetString(64832)
            ppicjs_html = ppicjs_html & StringTable.GetString(64850)
            ppicjs_html = ppicjs_html & StringTable.GetString(99087)
        End If
    End Sub
End Class
End Namespace
