' Helpers on a page class that turn values into output text. They do HTML, URL and XML-style
' encoding, wrap error messages and build style text from language nodes. They also produce
' rotating demo image markup. Each helper reads or changes shared class state, such as formerror,
' demomode, adminlevel, demoimageno and the header colour fields. getFormError feeds formerror
' into FixERR, and getCssStyle must open a language node before reading its tags.
Imports System.Web.HttpContext
Imports VelriTro.Langsource
Imports WELMENIX
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Empty input gives an empty string; otherwise every occurrence of table entry 24837 is
    ''' replaced with entry 99231.
    ''' </summary>
    Public Function FixHtmlForm(ByVal strin As String) As String
        Dim tempstr As String = strin
        If IsDBNull(tempstr) Or tempstr = "" Then
            FixHtmlForm = ""
        Else
            Dim newstr As String = Replace(strin, StringTable.GetString(24837), StringTable.GetString(99231))
            FixHtmlForm = newstr
        End If
    End Function

    Public Function dohtmlencode(ByVal strin As Object) As String
        ' checkNull runs first so that CStr gets a usable value; the encoding goes through the
        ' current request's server utility, so a current HttpContext must exist.
        strin = checkNull(strin)
        Dim outstr As String = Current.Server.HtmlEncode(CStr(strin))
        dohtmlencode = outstr
    End Function

    Public Function dooptionalhtmlencode(ByVal strin As Object) As String
        Dim outstr As String
        Dim tempstr As String = checkNull(strin)
        ' The text is HTML-encoded only if it contains at least one of entries 22148, 22151 or
        ' 24837; otherwise it is returned exactly as given.
        If InStr(tempstr, StringTable.GetString(22148)) > 0 Or InStr(tempstr, StringTable.GetString(22151)) > 0 Or InStr(tempstr, StringTable.GetString(24837)) > 0 Then
            outstr = Current.Server.HtmlEncode(tempstr)
        Else
            outstr = tempstr
        End If
        dooptionalhtmlencode = outstr
    End Function

    Public Function dourlencode(ByVal strin As Object) As String
        ' Works the same way as dohtmlencode, but uses URL encoding.
        strin = checkNull(strin)
        Dim outstr As String = Current.Server.UrlEncode(CStr(strin))
        dourlencode = outstr
    End Function

    ''' <summary>
    ''' The three replacements run one after another, each on the previous result, and there is no
    ''' null handling before Replace.
    ''' </summary>
    Public Function doxmlencode(ByVal fdata As String) As String
        fdata = Replace(fdata, StringTable.GetString(24843), StringTable.GetString(42961))
        fdata = Replace(fdata, StringTable.GetString(22148), StringTable.GetString(42972))
        fdata = Replace(fdata, StringTable.GetString(22151), StringTable.GetString(42981))
        doxmlencode = fdata
    End Function

    Public Function FixERR(ByVal strin As Object) As String
        ' In demo mode (demomode equals entry 491), the fixed text 99244 replaces any message.
        ' Otherwise the message is adjusted and wrapped between entries 99472 and 99511.
        If strin = "" Or IsDBNull(strin) Then
            FixERR = ""
        Else
            Dim outstr As String
            If demomode = StringTable.GetString(491) Then
                outstr = StringTable.GetString(99244)
            Else
                ' If the last character equals entry 9823, entry 20878 is appended before the two
                ' substitutions run.
                If Right(CStr(strin), 1) = StringTable.GetString(9823) Then
                    strin = strin & StringTable.GetString(20878)
                End If
                strin = Replace(CStr(strin), StringTable.GetString(70535), StringTable.GetString(99442))
                strin = Replace(CStr(strin), StringTable.GetString(66880), StringTable.GetString(99457))
                ' An adminlevel above zero shows the raw message; other users see
                ' geterrtext(99538) and entry 20878 in front of it.
                If adminlevel > 0 Then
                    outstr = CStr(StringTable.GetString(99472) & strin & StringTable.GetString(99511))
                Else
                    outstr = CStr(StringTable.GetString(99472) & geterrtext(StringTable.GetString(99538)) & StringTable.GetString(20878) & strin & StringTable.GetString(99511))
                End If
            End If
            FixERR = outstr
        End If
    End Function

    Public Function getFormError() As String
        ' The &= changes formerror itself, so each call appends trialmessage again.
        formerror &= MasterFunctions.trialmessage
        getFormError = FixERR(formerror)
    End Function

    Public Function getCssStyle(ByVal thetext As String) As String
        Dim nodefound, thebgcolor, thetxcolor, thebordcolor, theseccolor, thesecbord, extratag1, extratag2 As String
        Dim cssextra As String = ""
        ' CBool on the returned string means openlangnode's result must convert to a Boolean, or
        ' this throws.
        nodefound = CStr(openlangnode(StringTable.GetString(91402) & thetext))
        If Not CBool(nodefound) Then
            thebgcolor = HeaderBackColor
            thetxcolor = hdtxcolor
            theseccolor = hdseccolor
            thesecbord = hdsecbord
        Else
            thebgcolor = Readlangtag(StringTable.GetString(25222))
            thetxcolor = Readlangtag(StringTable.GetString(91421))
            thebordcolor = Readlangtag(StringTable.GetString(91426))
            theseccolor = Readlangtag(StringTable.GetString(91431))
            thesecbord = Readlangtag(StringTable.GetString(91436))
            extratag1 = Readlangtag(StringTable.GetString(91441))
            extratag2 = Readlangtag(StringTable.GetString(91446))
            cssextra = Readlangtag(StringTable.GetString(91451))
            ' When a node is found, an empty background takes hdtxcolor and an empty text colour
            ' takes HeaderBackColor.
            If thebgcolor = "" Or IsDBNull(thebgcolor) Then
                thebgcolor = hdtxcolor
            End If
            If thetxcolor = "" Or IsDBNull(thetxcolor) Then
                thetxcolor = HeaderBackColor
            End If
            If thebordcolor = "" Or IsDBNull(thebordcolor) Then
                thebordcolor = hdbordcolor
            End If
            If theseccolor = "" Or IsDBNull(theseccolor) Then
                theseccolor = hdseccolor
            End If
            If thesecbord = "" Or IsDBNull(thesecbord) Then
                thesecbord = hdsecbord
            End If
        End If
        ' Called in both branches, including when no node was found.
        closelangnode()
        Dim outstr As String
        ' There are four cases. If both are empty, the result is empty. If only the colour is set,
        ' e.g. theseccolor "x", the result is entry 99549, then "x", then entry 24837. If only the
        ' border is set, it goes between 99598 and 99639. If both are set, they are joined by
        ' 94269.
        If checkNull(theseccolor) = "" And checkNull(thesecbord) = "" Then
            outstr = ""
        ElseIf Not (checkNull(theseccolor) = "") And checkNull(thesecbord) = "" Then
            outstr = StringTable.GetString(99549) & theseccolor & StringTable.GetString(24837)
        ElseIf checkNull(theseccolor) = "" And Not (checkNull(thesecbord) = "") Then
            outstr = StringTable.GetString(99598) & thesecbord & StringTable.GetString(99639)
        Else
            outstr = StringTable.GetString(99549) & theseccolor & StringTable.GetString(94269) & thesecbord & StringTable.GetString(99639)
        End If
        ' cssextra is only read in the found branch, so the extra part appears only when the node
        ' exists.
        If cssextra <> "" Then
            outstr = outstr & StringTable.GetString(99718) & cssextra & StringTable.GetString(99783)
        End If
        getCssStyle = outstr
    End Function

    Public Function getdemoimage() As String
        ' Starting from 0 through 5, the number cycles 1 to 5. For example, 5 is emitted and
        ' becomes 6, and the next call resets it and emits 1.
        If checkNullN(demoimageno) = 0 Or demoimageno = 6 Then
            demoimageno = 1
        End If
        Dim outstr As String = StringTable.GetString(99794) & demoimageno & StringTable.GetString(99805)
        demoimageno = demoimageno + 1
        getdemoimage = outstr
    End Function
End Class
End Namespace
