' Builds the HTML for a titled content section: a heading row, a bordered body opening, an
' optional top message and sort controls, and the supplied body markup. getpdHeading opens a
' language node keyed by the heading text. It reads colours, image settings and a message through
' Readlangtag, or falls back to page-level defaults, and then closes the node. It then picks one
' markup template according to the shared hdstyle value. getsecspace supplies the leading spacer
' for every section and also appends it to the shared tempcolumdata_html buffer, while fields such
' as hdstyle, the default colours, pdimgurl and recordcount are class-level and read or changed
' here.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpUtility
Imports System.Web.Mail
Imports System.Web.Security
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Text
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Web.UI.Page
Imports App.Resources

Namespace VelriTro

    Partial Public Class AlbeToFunctions
        Inherits Page


        ''' <summary>
        ''' Returns the section markup or an empty string; thetext selects the layout node and
        ''' several special cases, hdfield can supply the heading or image name, and secbody is body
        ''' HTML, a table marker asking for a list header, or blank.
        ''' </summary>
        Function getpdHeading(ByVal thetext As String, ByVal hdfield As String, ByVal secbody As String, ByVal coltype As String) As String

            Dim applyheadtext As String

            Dim headtext As String
            If (Len(thetext) > 0) Then
                headtext = Trim(thetext)
            Else
                headtext = Trim(hdfield)
            End If

            Dim endfonttag As String
            If (coltype = StringTable.GetString(29362)) Then
                endfonttag = StringTable.GetString(79472)
            End If
            If (coltype = StringTable.GetString(29365)) Then
                endfonttag = StringTable.GetString(24857)
            End If
            If (coltype = StringTable.GetString(25529)) Then
                endfonttag = StringTable.GetString(91399)
            End If

            Dim thecheck, hdtxcolor1, hdbgcolor1, hdbordcolor1, hdseccolor1 As String
            Dim hdsecbord1, hdimageheader As String
            Dim hdimagename, topmsg, hdsectext As String

            ' The open result is turned into a string and compared with False, so a failed open
            ' selects the page defaults below, while the other branch reads its layout through
            ' Readlangtag while the node is open.
            thecheck = CStr(openlangnode(StringTable.GetString(91402) & thetext))
            If (thecheck = False) Then
                hdtxcolor1 = hdtxcolor
                hdbgcolor1 = HeaderBackColor
                hdbordcolor1 = hdbordcolor
                hdseccolor1 = hdseccolor
                hdsecbord1 = hdsecbord
                ' With no layout node there is no image, top message or heading text, so the
                ' heading is suppressed later unless the prefix check below restores one.
                hdimageheader = ""
                hdimagename = ""
                topmsg = ""
                headtext = ""
                ' Only a heading text whose first six characters match the table prefix keeps a
                ' heading here, and that heading is taken from hdfield instead of thetext.
                If (Left(thetext, 6) = StringTable.GetString(33111)) Then
                    headtext = hdfield 'for image header the hdfield field is the name of the image
                End If

            Else 'get the layout
                ' Each colour passes through fixcolor, and any that comes back empty is replaced
                ' by the matching page-level default in the checks that follow.
                hdtxcolor1 = fixcolor(Readlangtag(StringTable.GetString(25222)))
                hdbgcolor1 = fixcolor(Readlangtag(StringTable.GetString(91421)))
                hdbordcolor1 = fixcolor(Readlangtag(StringTable.GetString(91426)))
                hdseccolor1 = fixcolor(Readlangtag(StringTable.GetString(91431)))
                hdsecbord1 = fixcolor(Readlangtag(StringTable.GetString(91436)))
                hdimageheader = Readlangtag(StringTable.GetString(91441))
                hdimagename = Readlangtag(StringTable.GetString(91446))
                topmsg = Readlangtag(StringTable.GetString(91451))
                hdsectext = Readlangtag(StringTable.GetString(91456))

                If (hdtxcolor1 = "" Or IsDBNull(hdtxcolor1)) Then : hdtxcolor1 = hdtxcolor : End If
                If (hdbgcolor1 = "" Or IsDBNull(hdbgcolor1)) Then : hdbgcolor1 = HeaderBackColor : End If
                If (hdbordcolor1 = "" Or IsDBNull(hdbordcolor1)) Then : hdbordcolor1 = hdbordcolor : End If
                If (hdseccolor1 = "" Or IsDBNull(hdseccolor1)) Then : hdseccolor1 = hdseccolor : End If
                If (hdsecbord1 = "" Or IsDBNull(hdsecbord1)) Then : hdsecbord1 = hdsecbord : End If

                ' The heading shown for a node-backed section is the node's section text, not
                ' thetext or hdfield.
                headtext = hdsectext

                ' The image name is treated as relative and prefixed with pdimagesurl unless it
                ' already contains either table marker; a bare name containing neither marker gets
                ' the prefix.
                If (InStr(hdimagename, StringTable.GetString(2110)) = 0 And InStr(hdimagename, StringTable.GetString(2125)) = 0) Then
                    hdimagename = pdimagesurl + hdimagename
                End If
            End If
            ' This runs after both branches, so the node opened above is closed on every path
            ' before any markup is built.
            closelangnode()

            ' hdstyle is not local, so forcing the mobile style here also changes it for every
            ' later heading rendered on the same page; any colours read from the node are replaced
            ' by the defaults.
            If (thisismobilepage = 1) Then 'use the mobile header style
                hdstyle = StringTable.GetString(25518)
                hdtxcolor1 = hdtxcolor
                hdbgcolor1 = HeaderBackColor
                hdbordcolor1 = hdbordcolor
                hdseccolor1 = hdseccolor
                hdsecbord1 = hdsecbord
            End If

            Dim pldcontenthold As String
            ' Every section starts with the spacer, and getsecspace may also append that spacer to
            ' tempcolumdata_html as a side effect.
            pldcontenthold = getsecspace()

            ' An empty heading with no image flag adds nothing here, so only the spacer and any
            ' body markup follow.
            If ((headtext = "" Or IsDBNull(headtext)) And Not (hdimageheader = StringTable.GetString(486))) Then ' no header just print the body text

            ElseIf (hdimageheader = StringTable.GetString(486)) Then 'print the image
                ' The image branch combines the heading text with the resolved image URL; the
                ' image flag is compared with the same table value that the configuration check
                ' below uses.
                pldcontenthold = pldcontenthold & StringTable.GetString(91461) & headtext & StringTable.GetString(63130) & hdimagename & StringTable.GetString(63422)

            Else

                ' Each template block runs only when hdstyle equals its table string, and if none
                ' match, the heading contributes no markup; several templates embed pdimgurl and
                ' the background colour more than once.
                If (hdstyle = StringTable.GetString(29365)) Then
                    pldcontenthold = pldcontenthold & StringTable.GetString(91492) & hdbgcolor1 & StringTable.GetString(91806) & headtext & StringTable.GetString(91863) & pdimgurl & StringTable.GetString(91874) & hdbgcolor1 & StringTable.GetString(92006) & hdtxcolor1 & StringTable.GetString(92079) & headtext & StringTable.GetString(92094) & hdbgcolor1 & StringTable.GetString(92175) & pdimgurl & StringTable.GetString(92232) & pdimgurl & StringTable.GetString(92678)
                End If

                If (hdstyle = StringTable.GetString(25529)) Then
                    pldcontenthold = pldcontenthold & StringTable.GetString(92870) & hdbgcolor1 & StringTable.GetString(93014) & pdimgurl & StringTable.GetString(93053) & hdtxcolor1 & StringTable.GetString(93209) & hdbgcolor1 & StringTable.GetString(22151) & headtext & StringTable.GetString(93262) & hdbgcolor1 & StringTable.GetString(93014) & pdimgurl & StringTable.GetString(93319)
                End If

                If (hdstyle = StringTable.GetString(25521)) Then
                    pldcontenthold = pldcontenthold & StringTable.GetString(93424) & hdbgcolor1 & StringTable.GetString(93537) & hdtxcolor1 & StringTable.GetString(93584) & hdbgcolor1 & StringTable.GetString(93625) & pdimgurl & StringTable.GetString(93738) & headtext & StringTable.GetString(93831) & pdimgurl & StringTable.GetString(93952)
                End If

                If (hdstyle = StringTable.GetString(25460)) Then
                    pldcontenthold = pldcontenthold & StringTable.GetString(94059) & hdtxcolor1 & StringTable.GetString(93584) & hdbgcolor1 & StringTable.GetString(93625) & pdimgurl & StringTable.GetString(93738) & headtext & StringTable.GetString(93831) & pdimgurl & StringTable.GetString(93952)
                End If

                If (hdstyle = StringTable.GetString(29362)) Then
                    pldcontenthold = pldcontenthold & StringTable.GetString(94168) & hdbgcolor1 & StringTable.GetString(94269) & hdbordcolor1 & StringTable.GetString(94300) & hdtxcolor1 & StringTable.GetString(94317) & headtext & StringTable.GetString(5944)
                End If

                If (hdstyle = StringTable.GetString(25409)) Then
                    pldcontenthold = pldcontenthold & StringTable.GetString(94404) & hdbgcolor1 & StringTable.GetString(94269) & hdbordcolor1 & StringTable.GetString(94300) & hdtxcolor1 & StringTable.GetString(94317) & headtext & StringTable.GetString(5944)
                End If

                If (hdstyle = StringTable.GetString(25502)) Then
                    pldcontenthold = pldcontenthold & StringTable.GetString(94503) & hdbgcolor1 & StringTable.GetString(94269) & hdbordcolor1 & StringTable.GetString(94300) & hdtxcolor1 & StringTable.GetString(94317) & headtext & StringTable.GetString(5944)
                End If

                If (hdstyle = StringTable.GetString(25518)) Then
                    pldcontenthold = pldcontenthold & StringTable.GetString(94604) & headtext & StringTable.GetString(5944)
                End If

                ' When the configuration setting equals that table value, five table substrings in
                ' the heading markup are each replaced by the same table string, at every
                ' occurrence from the first character on.
                If (getWebConfigSetting(StringTable.GetString(72893)) = StringTable.GetString(486)) Then
                    pldcontenthold = Replace(pldcontenthold, StringTable.GetString(94659), StringTable.GetString(94694), 1, -1)
                    pldcontenthold = Replace(pldcontenthold, StringTable.GetString(94713), StringTable.GetString(94694), 1, -1)
                    pldcontenthold = Replace(pldcontenthold, StringTable.GetString(94740), StringTable.GetString(94694), 1, -1)
                    pldcontenthold = Replace(pldcontenthold, StringTable.GetString(94767), StringTable.GetString(94694), 1, -1)
                    pldcontenthold = Replace(pldcontenthold, StringTable.GetString(94794), StringTable.GetString(94694), 1, -1)
                End If

            End If

            Dim bordervar As String

            ' bordervar depends on which of the section colour and section border are non-empty
            ' after checkNull: neither gives no style, colour only uses the colour template,
            ' border only uses the border template, and both combine them; for example, a colour
            ' set with an empty border takes the second case.
            If (checkNull(hdseccolor1) = "" And checkNull(hdsecbord1) = "") Then
                bordervar = ""
            ElseIf (Not (checkNull(hdseccolor1) = "") And (checkNull(hdsecbord1) = "")) Then
                bordervar = StringTable.GetString(94807) & hdseccolor1 & StringTable.GetString(24837)
            ElseIf (checkNull(hdseccolor1) = "" And Not (checkNull(hdsecbord1) = "")) Then
                bordervar = StringTable.GetString(94858) & hdsecbord1 & StringTable.GetString(94901)
            Else
                bordervar = StringTable.GetString(94807) & hdseccolor1 & StringTable.GetString(94984) & hdsecbord1 & StringTable.GetString(94901)
            End If

            ' The same configuration setting that rewrites the heading markup also drops the
            ' border styling entirely.
            If (getWebConfigSetting(StringTable.GetString(72893)) = StringTable.GetString(486)) Then
                bordervar = ""
            End If

            ' When secbody is this table marker, no body HTML is copied in; instead a row with the
            ' top message and sort controls may be placed inside the section opening.
            If (secbody = StringTable.GetString(91357)) Then

                pldcontenthold = pldcontenthold & StringTable.GetString(95017) & bordervar & StringTable.GetString(22151)

                Dim errtxt As String = ""

                If (thetext = StringTable.GetString(95080)) Then

                    If (topmsg <> "") Then
                        ' A separator is added only when the node already supplied a message, so
                        ' the request summary follows it instead of running into it.
                        topmsg = topmsg + StringTable.GetString(95093)
                    End If
                    ' The request value passes through dohtmlencode before it is embedded, and
                    ' recordcount is appended as the last part of the message.
                    topmsg = topmsg & getsystext(StringTable.GetString(95102)) & StringTable.GetString(95115) & dohtmlencode(getrequest(StringTable.GetString(95128))) & StringTable.GetString(95141) & getsystext(StringTable.GetString(95162)) & StringTable.GetString(20036) & recordcount

                End If

                If (topmsg <> "") Then
                    errtxt = errtxt & StringTable.GetString(95175) & topmsg & StringTable.GetString(5944)
                End If

                ' Sort controls from getSortbyHtml appear only for these three heading texts.
                If (thetext = StringTable.GetString(32934) Or thetext = StringTable.GetString(32987) Or thetext = StringTable.GetString(95080)) Then
                    errtxt = errtxt & StringTable.GetString(95236) & getSortbyHtml() & StringTable.GetString(5944)
                End If

                ' The wrapper row is emitted only when there is a message or sort controls to
                ' show.
                If (errtxt <> "") Then

                    pldcontenthold = pldcontenthold & StringTable.GetString(95295) & errtxt & StringTable.GetString(95354)
                End If

                pldcontenthold = pldcontenthold & StringTable.GetString(95411)


            ElseIf (Len(Trim(secbody)) > 0) Then


                ' Any non-blank secbody is wrapped in the section opening with the border, an
                ' optional top message, the body itself and a closing string; a blank or
                ' whitespace-only secbody adds no body at all.
                pldcontenthold = pldcontenthold & StringTable.GetString(95017) & bordervar & StringTable.GetString(22151)


                If (topmsg <> "") Then
                    pldcontenthold = pldcontenthold & StringTable.GetString(95464) & topmsg & StringTable.GetString(5944)
                End If


                pldcontenthold = pldcontenthold & StringTable.GetString(95411)

                pldcontenthold = pldcontenthold & secbody

                pldcontenthold = pldcontenthold & StringTable.GetString(91374)

            End If

            ' For these five heading texts with an empty secbody, the whole section, spacer
            ' included, is left out of the result, although getsecspace has already written to
            ' tempcolumdata_html.
            If ((thetext = StringTable.GetString(33008) Or thetext = StringTable.GetString(95523) Or thetext = StringTable.GetString(95542) Or thetext = StringTable.GetString(95557) Or thetext = StringTable.GetString(95572)) And secbody = "") Then

                applyheadtext = "" 'do nothing
            Else

                applyheadtext = pldcontenthold
            End If

            Return applyheadtext

        End Function

        'gets a spacer between sections
        Function getsecspace() As String

            ' The spacer is added to tempcolumdata_html only for a positive height but is returned
            ' regardless; for example, spacercolh = 10 appends and returns it, while 0 still
            ' returns markup built with 0.
            If spacercolh > 0

                tempcolumdata_html += StringTable.GetString(95587) & spacercolh & StringTable.GetString(95672)

            End If
            getsecspace = StringTable.GetString(95587) & spacercolh & StringTable.GetString(95672)
        End Function


    End Class

End Namespace
