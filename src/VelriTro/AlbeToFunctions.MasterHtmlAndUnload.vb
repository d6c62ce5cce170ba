' Builds a page's final HTML from a template and splits it into the text before and after a
' content marker. getMasterHtml reads shared class fields (template text, colours, flags,
' snippets), fills more of them through helper calls, and writes its results back to fields,
' ending with templateleft_html and templateright_html. UnLoadAlbeTo saves an event before the
' master unload runs. OpenSetupDataWriter sets the target table and node and starts new field,
' value and type lists for a later write of setup data.
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.IO
Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page
    Public Sub getMasterHtml(ByVal xpage As String)
        '<-- #main header section 
        title_html = dooptionalhtmlencode(pagetitle)

        sitedesc_html = dooptionalhtmlencode(sitedesc)
        keywords_html = dooptionalhtmlencode(keywords)
        '<-- #Column A & B content and columns 
        leftcolumndata_html = getcoldata(xpage, "A")
        middlecolumndata_html = getcoldata(xpage, "B")
        rightcolumndata_html = getcoldata(xpage, "C")


        '<-- #Page column widths 

        setpagewidths(xpage)
        ' These copies must follow setpagewidths, because they read the width fields it has just
        ' set for this page.
        leftcolumnwidth_html = leftcolw
        middlecolumnwidth_html = middlecolw
        rightcolumnwidth_html = rightcolw
        spacercolumnwidth_html = spacercolw
        spacercolumnwidth2_html = spacercolw2
        '<-- #Page dynamic sections 
        getDynamicHtml()

        getDynamicJS()
        ' Built only after getDynamicHtml and getDynamicJS have run, so any snippet fields those
        ' calls set are included.
        mischead_html = imenucss_html + highslidejs_html + jsredirect_html
        miscbody_html = ppicjs_html + imenujs_html + quickaddform_html + alert_html + googleanalytics_html + pinterestjs_html + googleplusjs_html
        ' When hidemobilebanners is anything but "no", banners 1 and 4 each carry a desktop span
        ' and a mobile span.
        If mobileon = "1" Then
            If hidemobilebanners <> "no" Then
                banner1_html = "<span id='desktop_banner1'>" + banner1_html + "</span>"
                banner1_html += "<span id='mob_banner1'>" + mobbanner1_html + "</span>"
            End If

            If hidemobilebanners <> "no" Then
                banner4_html = "<span id='desktop_banner1'>" + banner4_html + "</span>"
                banner4_html += "<span id='mob_banner1'>" + mobbanner2_html + "</span>"
            End If
        End If
        '<-- #Template file selection 
        If shopmaster = "no" Then
            templateleft_html = ""
            templateright_html = ""
            Return
        Else
            If shopmaster = "mobile" Then
                templateleft_html = ""
                templateright_html = ""
                Return
            End If
        End If

        Dim Strb1 As New System.Text.StringBuilder
        Strb1.Append(templatefile_html)
        ' The split at the end needs this marker. If the template lacks it, the marker is
        ' appended, so all template text falls into the left half.
        If InStr(templatefile_html, "<!-- #pdfullcontent start -->") = 0 Then
            Strb1.Append("<!-- #pdfullcontent start -->")
        End If

        If mobileon = "1" Then
            ' These InStr checks read the original template text, not the builder, so inserts made
            ' earlier in the builder do not change them.
            If InStr(templatefile_html, "<!-- #pagewrap start -->") = 0 Then
                Dim pwrap As String = getWebConfigSetting("pagewrap_style")
                Dim pwrapstyle As String
                If pwrap = "" Then
                    pwrapstyle = "<div id='pagewrap'>"
                Else
                    pwrapstyle = "<div id='pagewrap' " + pwrap + ">"
                End If
                ' StringBuilder.Replace changes every "</head>", so the wrapper div goes before
                ' each one.
                Strb1.Replace("</head>", pwrapstyle + "</head>")
            End If

            If InStr(templatefile_html, "<!-- #header section -->") = 0 Then
                Dim headstyle As String = "<div class='pdheader'>"
                Strb1.Replace("</head>", headstyle + "</head>")
            End If

            If InStr(templatefile_html, "<!-- #sband start -->") > 0 Then
                Strb1.Replace("<!-- #sband start -->", "<div id='pagebanners'><!-- #sband start -->")
            End If

            If InStr(templatefile_html, "<!-- #footer section -->") > 0 Then
                Strb1.Replace("<!-- #footer section -->", "<div class='pdfooter'></div></div><!-- #footer section -->")
            End If

        End If

        ' Relative stylesheet links are prefixed with pdshopvpath so they resolve from the shop's
        ' virtual path.
        Strb1.Replace("<link rel='stylesheet' href='styles.css' />", "<link rel='stylesheet' href='" + pdshopvpath + "styles.css' />")
        If thisismobilepage = 1 Then
            Strb1.Replace("<link rel='stylesheet' href='styles2.css' />", "<link rel='stylesheet' href='" + pdshopvpath + "styles2.css' />")
        End If
        '<-- #Page variables 
        Strb1.Replace("*00001", title_html)
        Strb1.Replace("*00002", sitedesc_html)
        Strb1.Replace("*00003", keywords_html)
        '<-- #Page width
        Strb1.Replace("*00005", pagewidth_html)
        Strb1.Replace("*00006", contentwidth_html)
        Strb1.Replace("*00007", leftcolumnwidth_html)
        Strb1.Replace("*00008", spacercolumnwidth_html)
        Strb1.Replace("*00009", middlecolumnwidth_html)
        Strb1.Replace("*00010", spacercolumnwidth2_html)
        Strb1.Replace("*00011", rightcolumnwidth_html)

        ' '<-- #Left, center and right column content 
        Strb1.Replace("*00012", leftcolumndata_html)
        Strb1.Replace("*00013", rightcolumndata_html)
        Strb1.Replace("*00014", middlecolumndata_html)

        ' '<-- #sub-main header 
        Strb1.Replace("*00015", slogan_html)
        Strb1.Replace("*00016", menutabs_html)
        Strb1.Replace("*00017", banner1_html)
        Strb1.Replace("*00018", banner2_html)
        Strb1.Replace("*00019", banner3_html)
        Strb1.Replace("*00020", banner4_html)
        Strb1.Replace("*00021", checkoutbuttons_html)
        Strb1.Replace("*00022", searchform_html)

        Strb1.Replace("*00024", imenu_html)
        Strb1.Replace("*00025", menulinks_html)
        Strb1.Replace("*00026", moblinks_html)
        Strb1.Replace("*00027", mobbanner1_html)
        Strb1.Replace("*00028", mobbanner2_html)
        Strb1.Replace("*00029", currency_html)
        Strb1.Replace("*00030", minicart_html)
        ' '<-- #Google translator 
        Strb1.Replace("*00032", googletranslator_html)
        Strb1.Replace("*00088", facebook_html)
        Strb1.Replace("*00091", twitter_html)
        Strb1.Replace("*00090", pinterest_html)
        Strb1.Replace("*00096", googleplus_html)
        ' '<-- #Style sheet section 
        Strb1.Replace("*10001", bgtopsec)
        Strb1.Replace("*10002", bgbotsec)
        Strb1.Replace("*10003", bgbanner1)
        Strb1.Replace("*10006", bgbanner4) 'switched
        Strb1.Replace("*10004", bgbanner2)
        Strb1.Replace("*10005", bgbanner3)
        Strb1.Replace("*10016", bgbanner5)
        Strb1.Replace("*10007", bordsectop)
        Strb1.Replace("*10008", bordsecbot)
        Strb1.Replace("*10009", bordbanner1)
        Strb1.Replace("*10010", bordbanner2)
        Strb1.Replace("*10011", bordbanner3)
        Strb1.Replace("*10014", bordbanner4) 'switched
        Strb1.Replace("*10015", bordbanner5)
        Strb1.Replace("*10012", HeaderBackColor)
        Strb1.Replace("*10013", mmtxcolor)
        Strb1.Replace("*10017", mmbgcolor)
        Strb1.Replace("*10021", pdcolor1)
        Strb1.Replace("*10023", pdcolor2)
        Strb1.Replace("*10024", pdcolor3)
        Strb1.Replace("*10025", pdcolor4)
        Strb1.Replace("*10026", pdcolor5)
        Strb1.Replace("*10030", formbgcolor)
        Strb1.Replace("*10034", leftbgcolor)
        Strb1.Replace("*10035", spacercolh)
        Strb1.Replace("*10036", midbgcolor)
        Strb1.Replace("*10040", rightbgcolor)
        Strb1.Replace("*10041", butttxcolor)
        Strb1.Replace("*10042", bancolor)
        Strb1.Replace("*10044", buttbgcolor)
        Strb1.Replace("*10045", hdtxcolor)
        Strb1.Replace("*10051", bgpage)
        Strb1.Replace("*10052", sbancolor)
        Strb1.Replace("*10053", pdfont)
        Strb1.Replace("*10054", mmtabalign)
        ' Head snippets go before "</head>". The body snippets go before both "<body>" and
        ' "</form>".
        Strb1.Replace("</head>", mischead_html + "</head>")
        Strb1.Replace("<body>", miscbody_html + "<body>")
        Strb1.Replace("</form>", miscbody_html + "</form>")

        ' A template with the server form tag but no server head tag gets that form tag turned
        ' into the head tag. The form tag is then put back just before "</head>".
        If InStr(templatefile_html, "<form id='pdiframem' runat='server'>") > 0 And InStr(templatefile_html, "<head id='pdhead' runat='server'>") = 0 Then
            Strb1.Replace("<form id='pdiframem' runat='server'>", "<head id='pdhead' runat='server'>")
            Dim actionstring As String = "<form id='pdiframem' runat='server'>"
            Strb1.Replace("</head>", actionstring + "</head>")
        End If

        ' The marked iframe block is removed first. The next Replace then removes a bare iframe
        ' tag that has no markers.
        Strb1.Replace("<!-- #pdiframe load --><iframe id='pdmainiframe' name='pdmainiframe' class='nodisplay' src=''></iframe><!-- #pdiframe end -->", "")

        Strb1.Replace("<iframe id='pdmainiframe' name='pdmainiframe' class='nodisplay' src=''></iframe>", "")

        Strb1.Replace("<div id='pdiframezone' class='pdiframe' style='visibility:hidden; left:50px; position:absolute; border:1px solid blue;'>", "")

        Strb1.Replace("<script src='albeto.js'></script>", "<script src='" + pdshopvpath + "albeto.js'></script>")
        Strb1.Replace("*00100", pdshopvpath)


        templatefile_html = Strb1.ToString()
        ' Setting Length to 0 empties the builder once its text has been copied out.
        Strb1.Length = 0
        '<-- #Strip left and right sides of html 
        templatefile_html = makeurlsrelative(templatefile_html)
        ' Example: tlen 100 and mmpos 40 give a left half of 39 characters. The 29-character
        ' marker fills positions 40 to 68, so the right half is the last 100-40-28 = 32
        ' characters, which leaves the marker in neither half.
        Dim mmpos As Integer = InStr(templatefile_html, "<!-- #pdfullcontent start -->")
        Dim tlen As Integer = Len(templatefile_html)
        templateleft_html = Left(templatefile_html, mmpos - 1)
        templateright_html = Right(templatefile_html, tlen - mmpos - 28)
    End Sub ' getMasterHtml





    ''' <summary>
    ''' The event is saved before the master is unloaded.
    ''' </summary>
    Sub UnLoadAlbeTo()
        SavePDEvent()
        MasterFunctions.UnLoadPDMaster()

    End Sub

    Sub OpenSetupDataWriter(ByVal stable As String, ByVal snodes As String)
        AddDatatable = stable
        ' An empty node gives "Merchants"; "items" gives "Merchants/items".
        If snodes = "" Then
            Adddatanode = "Merchants"
        Else
            Adddatanode = "Merchants/" + snodes
        End If
        ' New lists drop any fields, values and types gathered for an earlier write.
        AddDatafields = New ArrayList
        AddDatavalues = New ArrayList
        AddDatatypes = New ArrayList
        writingpdsetup = 1
        ' In demo mode only formerror is set here. The table, node, lists and writingpdsetup flag
        ' above are still assigned.
        If demomode = "YES" Then
            formerror = "Demo Mode on - No Writes allowed"
        End If
    End Sub
End Class
End Namespace
