' Assembles the page stylesheet in one StringBuilder and stores it in TemplateCss. A base template
' is chosen first, style entries from cssdata and cssdata2 are merged in unless a config setting
' skips that, and stored CSS sections from getcss are appended. Then every placeholder in the
' whole buffer is replaced with the instance's colour, width, path and image fields. Those fields,
' cssdata and cssdata2 must be filled before GetTemplateCss runs.
Option Strict Off
Imports System
Imports System.Web
Imports System.Web.HttpRequest
Imports System.Data
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Text
Imports App.Resources
Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page
    'templatecolors
    ''' <summary>
    ''' Builds the page stylesheet into TemplateCss. The colour, width, path and style-list fields
    ''' must be set before calling, because they are only read here.
    ''' </summary>
    Public Sub GetTemplateCss()
        Dim tmptext, tpl_code As String
        Dim sb As New StringBuilder
        ' A mobile page loads only one template and leaves tmptext empty, so the marker test below
        ' always falls to the Else branch and the base template is used.
        If thisismobilepage = 1 Then
            tpl_code = Me.LoadTemplateFile(StringTable.GetString(72781))
            tmptext = ""
        Else
            tpl_code = LoadTemplateFile(StringTable.GetString(67151))
            tmptext = Me.LoadTemplateFile(StringTable.GetString(60063))
        End If
        ' The second file replaces the base template only when it contains both markers. The
        ' buffer then starts empty and tmptext is kept for the duplicate check in the cssdata
        ' loop; otherwise tmptext is cleared and tpl_code becomes the buffer.
        If InStr(tmptext, StringTable.GetString(72818)) > 0 And InStr(tmptext, StringTable.GetString(72833)) > 0 Then
            sb.Append("")
        Else
            tmptext = ""
            sb.Append(tpl_code)
        End If

        ' Six different looked-up strings are each rewritten to the same replacement before the
        ' snapshot below is taken.
        sb.Replace(StringTable.GetString(20891), StringTable.GetString(20465))
        sb.Replace(StringTable.GetString(72848), StringTable.GetString(20465))
        sb.Replace(StringTable.GetString(72861), StringTable.GetString(20465))
        sb.Replace(StringTable.GetString(72872), StringTable.GetString(20465))
        sb.Replace(StringTable.GetString(72881), StringTable.GetString(20465))
        sb.Replace(StringTable.GetString(72888), StringTable.GetString(20465))

        ' The snapshot holds only the base template, so the cssdata duplicate check ignores
        ' anything appended later. When tmptext was kept, the snapshot is empty.
        Dim script As String = sb.ToString

        ' When the setting matches, one fixed string is appended and all style-list merging and
        ' getcss sections are skipped. The placeholder replacements further down still run.
        If Me.getWebConfigSetting(StringTable.GetString(72893)) = StringTable.GetString(486) Then
            sb.Append(StringTable.GetString(72926))
        Else
            sb.Append(StringTable.GetString(73076))
            Dim i As Integer
            For i = 0 To cssdata.Count - 1
                Dim mystyle As String = cssdata(i)
                ' The selector is the text before the first separator. Every entry must contain
                ' the separator, since Left is given posdd - 1.
                Dim posdd As Integer = InStr(mystyle, StringTable.GetString(72778))
                mystyle = Left(mystyle, posdd - 1)
                ' An entry is appended only if its selector is absent from the template snapshot
                ' and, when tmptext is in use, its trimmed selector is also absent from tmptext.
                If tmptext = "" Then
                    If InStr(script, mystyle) = 0 Then
                        sb.Append(StringTable.GetString(6131) & cssdata(i))
                    End If
                Else
                    If InStr(script, mystyle) = 0 And InStr(tmptext, Trim(mystyle)) = 0 Then
                        sb.Append(StringTable.GetString(6131) & cssdata(i))
                    End If
                End If
            Next
            sb.Append(StringTable.GetString(73131))
            sb.Append(StringTable.GetString(73184))

            Dim j As Integer
            For j = 0 To cssdata2.Count - 1
                Dim acsstypes() As String = Split(cssdata2(j), StringTable.GetString(72778))
                Dim getmycsstype As String = Trim(acsstypes(0))
                ' getCssClass searches the buffer as it stands now, so earlier cssdata2 entries
                ' for the same selector are seen. The list is read once per entry, so properties
                ' added by this same entry are not rechecked.
                Dim ot_ItemsSelected1 As String = Me.getCssClass(getmycsstype, sb.ToString)
                Dim ot_cssArray1() As String = Split(ot_ItemsSelected1, StringTable.GetString(24849))
                ' The last character of the property part is dropped before it is split into
                ' declarations.
                Dim plusstuff As String = Left(acsstypes(1), Len(acsstypes(1)) - 1)
                Dim plusarray As String() = Split(plusstuff, StringTable.GetString(24849))
                Dim k As Integer
                ' The loop stops one short of UBound: if plusarray has 3 pieces, UBound is 2 and
                ' only pieces 0 and 1 are used. The same bound applies to the existing-property
                ' loop below.
                For k = 0 To UBound(plusarray) - 1
                    Dim arcss() As String = Split(plusarray(k), StringTable.GetString(9685))
                    Dim CSS_Property1 As String = Trim(arcss(0))
                    Dim CSS_Value1 As String = Trim(arcss(1))

                    Dim f, i1 As Integer
                    f = 0
                    For i1 = 0 To UBound(ot_cssArray1) - 1
                        Dim Split_Tip1() As String = Split(ot_cssArray1(i1), StringTable.GetString(9685))
                        Dim CSS_Property_TEMP As String = Trim(Split_Tip1(0))
                        ' Property names are compared case-insensitively, so a declaration whose
                        ' name differs only in case counts as already present.
                        If LCase(CSS_Property1) = LCase(CSS_Property_TEMP) Then
                            f = 1
                        End If
                    Next
                    ' A missing property is inserted after every occurrence of the selector text
                    ' in the buffer and is also appended as a separate rule.
                    If f = 0 Then
                        Dim myorigcss As String = getmycsstype & StringTable.GetString(73239)
                        Dim mynewcss As String = getmycsstype & StringTable.GetString(73239) & CSS_Property1 & StringTable.GetString(73244) & CSS_Value1 & StringTable.GetString(73249)
                        sb.Replace(myorigcss, mynewcss)
                        sb.Append(StringTable.GetString(73254) & getmycsstype & StringTable.GetString(32495) & CSS_Property1 & StringTable.GetString(73244) & CSS_Value1 & StringTable.GetString(73285))
                    End If
                Next
            Next

            sb.Append(StringTable.GetString(73292))
            sb.Append(StringTable.GetString(73347))
            Dim resultss As String = Me.getcss(StringTable.GetString(73410))
            ' If the stored section matches the looked-up value, upgradecss runs first. getcss is
            ' then called again so the upgraded content is appended instead of the earlier result.
            If resultss = StringTable.GetString(73419) Then
                'upgrade styles
                upgradecss()
                sb.Append(StringTable.GetString(73456))
                sb.Append(getcss(StringTable.GetString(73410)))
            Else
                sb.Append(getcss(StringTable.GetString(73410)))
            End If

            sb.Append(getcss(StringTable.GetString(73513)))
            sb.Append(getcss(StringTable.GetString(73528)))

            sb.Append(StringTable.GetString(73535))
        End If


        ' These replacements run over the whole buffer, so placeholders inside appended getcss
        ' sections are filled too. StringBuilder.Replace treats a Nothing value as empty, so an
        ' unset field removes its placeholder.
        sb.Replace(StringTable.GetString(69809), bgpage)
        sb.Replace(StringTable.GetString(68938), bgtopsec)
        sb.Replace(StringTable.GetString(68963), bgbotsec)
        sb.Replace(StringTable.GetString(68988), bgbanner1)
        'topsectionbar
        sb.Replace(StringTable.GetString(69123), bordsectop)
        sb.Replace(StringTable.GetString(69152), bordsecbot)

        '########################################################template colors
        sb.Replace(StringTable.GetString(69830), sbancolor)
        sb.Replace(StringTable.GetString(69015), bgbanner4)
        sb.Replace(StringTable.GetString(69042), bgbanner2)
        sb.Replace(StringTable.GetString(69069), bgbanner3)
        sb.Replace(StringTable.GetString(69096), bgbanner5)

        sb.Replace(StringTable.GetString(69181), bordbanner1)
        sb.Replace(StringTable.GetString(69212), bordbanner2)
        sb.Replace(StringTable.GetString(69243), bordbanner3)
        sb.Replace(StringTable.GetString(69274), bordbanner4)
        sb.Replace(StringTable.GetString(69305), bordbanner5)

        sb.Replace(StringTable.GetString(69336), HeaderBackColor)
        sb.Replace(StringTable.GetString(69363), mmtxcolor)
        sb.Replace(StringTable.GetString(69390), mmbgcolor)

        sb.Replace(StringTable.GetString(69417), pdcolor1)
        sb.Replace(StringTable.GetString(69442), pdcolor2)
        sb.Replace(StringTable.GetString(69467), pdcolor3)
        sb.Replace(StringTable.GetString(69492), pdcolor4)
        sb.Replace(StringTable.GetString(69517), pdcolor5)

        sb.Replace(StringTable.GetString(69542), formbgcolor)
        sb.Replace(StringTable.GetString(69573), leftbgcolor)
        sb.Replace(StringTable.GetString(69604), spacercolh)
        sb.Replace(StringTable.GetString(69633), midbgcolor)
        sb.Replace(StringTable.GetString(69662), rightbgcolor)
        sb.Replace(StringTable.GetString(69695), butttxcolor)
        sb.Replace(StringTable.GetString(69726), bancolor)
        sb.Replace(StringTable.GetString(69751), buttbgcolor)
        sb.Replace(StringTable.GetString(69782), hdtxcolor)
        sb.Replace(StringTable.GetString(69857), pdfont)

        '#######################################################menu////
        sb.Replace(StringTable.GetString(73594), CStr(imenuwidth1))
        sb.Replace(StringTable.GetString(73625), CStr(imenuwidth2))

        sb.Replace(StringTable.GetString(73656), icolor1)
        sb.Replace(StringTable.GetString(73679), icolor2)
        sb.Replace(StringTable.GetString(73702), icolor3)
        sb.Replace(StringTable.GetString(73725), icolor4)
        sb.Replace(StringTable.GetString(73748), icolor5)
        sb.Replace(StringTable.GetString(73771), icolor6)
        sb.Replace(StringTable.GetString(73794), icolor7)
        sb.Replace(StringTable.GetString(73817), icolor8)
        sb.Replace(StringTable.GetString(73840), icolor9)
        sb.Replace(StringTable.GetString(73863), icolor10)

        sb.Replace(StringTable.GetString(68205), pagewidth_html)
        sb.Replace(StringTable.GetString(68232), contentwidth_html)
        ' Only secsround values 1 and 2 fill these three placeholders; value 2 embeds pdshopvpath.
        ' Any other value leaves them unchanged in the output.
        If secsround = 1 Then
            sb.Replace(StringTable.GetString(73888), StringTable.GetString(73929))
            sb.Replace(StringTable.GetString(74177), StringTable.GetString(74228))
            sb.Replace(StringTable.GetString(74486), StringTable.GetString(74521))
        End If
        If secsround = 2 Then
            sb.Replace(StringTable.GetString(73888), StringTable.GetString(74763) & pdshopvpath & StringTable.GetString(75043))
            sb.Replace(StringTable.GetString(74177), StringTable.GetString(75084) & pdshopvpath & StringTable.GetString(75043))
            sb.Replace(StringTable.GetString(74486), StringTable.GetString(75374) & pdshopvpath & StringTable.GetString(75043))
        End If

        ' An empty pgbackimg gets a fixed replacement; otherwise the image path is wrapped between
        ' two fixed strings.
        If pgbackimg = "" Then
            sb.Replace(StringTable.GetString(75648), StringTable.GetString(75675))
        Else
            sb.Replace(StringTable.GetString(75648), StringTable.GetString(75684) & pgbackimg & StringTable.GetString(75715))
        End If
        sb.Replace(StringTable.GetString(75720), pgbackrep)
        sb.Replace(StringTable.GetString(75747), pgbackpos)
        sb.Replace(StringTable.GetString(75774), StringTable.GetString(75813))
        sb.Replace(StringTable.GetString(75874), StringTable.GetString(75905))

        ' These three replacements run after every getCssClass call. The separator text they
        ' produce was therefore not in the buffer when those calls searched it.
        sb.Replace(StringTable.GetString(75958), "")
        sb.Replace(StringTable.GetString(76005), StringTable.GetString(72778))
        sb.Replace(StringTable.GetString(76024), StringTable.GetString(24849))
        sb.Append(StringTable.GetString(76045))
        ' The finished text passes through makeurlsrelative before being stored. The builder is
        ' then emptied.
        TemplateCss = Me.makeurlsrelative(sb.ToString)
        sb.Length = 0

    End Sub

End Class
End Namespace
