' Builds the HTML for a category drop-down menu and caches it. GetMenuHtml either returns the
' cached markup or loads two tables into the shared dataset dscat. It then walks the second table
' to emit one top-level entry per qualifying row, and asks getpdmenusubs for each category entry's
' child list. Both methods write into the shared CssBuilder and read the pdm_menu column fields,
' so getpdmenusubs only works after GetMenuHtml has filled dscat, created CssBuilder and set those
' fields for the current row. The finished string goes into the application cache under
' "pdmenugrab", the same key the cached path reads.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Text
Imports System.Web
Imports System.Web.Caching
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports WELMENIX
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page
#Region "Category Menu"
    ''' <summary>
    ''' Returns the full menu markup; the result depends on pdloadfromcache, urlrewriteon,
    ''' CategoryId, SortOrder and IntSlotSix.
    ''' </summary>
    Public Function GetMenuHtml() As String
        Dim i As Integer
        Dim nid As DataColumn
        Dim theoutput As String
        Dim thedynmenu As String
        ' When the cache switch matches, the cached string is returned with no query and no
        ' rebuild, so category changes appear only once the cache entry is replaced.
        If pdloadfromcache = StringTable.GetString(1408) Then
            theoutput = checkNull(HttpContext.Current.Cache("pdmenugrab"))
        Else
            ' CategoryId is appended directly after pdcat, so it must carry the rest of that
            ' condition, and SortOrder follows order by catname; these rows are what getpdmenusubs
            ' later searches by parentcategory.
            Dim thesql As String = "SELECT [id],[subdotmarker],[catname],[catdesc],[columns],[colwidth],[overridetopmenuurl],[menutableft],[pricefromto],[parentcategory] FROM pdcategories where pdcat" & CategoryId & " and (pdshow=0) AND (topshow=0) AND (subdotmarker < 4) order by catname" & SortOrder
            Dim thesql2 As String
            ' The second query differs only in its leading part, picked by whether URL rewriting
            ' is on and then by database type; the CategoryId and IntSlotSix parts are the same in
            ' all three.
            If (urlrewriteon <> "") Then
                If (MasterFunctions.dbtype = "sqlserver") Then
                    thesql2 = StringTable.GetString(222911) & CategoryId & StringTable.GetString(224255) & IntSlotSix & StringTable.GetString(224304)
                Else
                    thesql2 = StringTable.GetString(224385) & CategoryId & StringTable.GetString(224255) & IntSlotSix & StringTable.GetString(224304)
                End If
            Else
                thesql2 = StringTable.GetString(225741) & CategoryId & StringTable.GetString(224255) & IntSlotSix & StringTable.GetString(224304)
            End If
            ' A new dataset each call replaces whatever a previous build left in the shared dscat
            ' field.
            dscat = New DataSet
            FillDataSet2(dscat, thesql, "pdcategories", thesql2, "pditems")
            nid = New DataColumn("pdm_path", GetType(System.String))
            dscat.Tables(0).Columns.Add(nid)
            ' CssBuilder is a field rather than a local because getpdmenusubs appends submenu
            ' markup into the same buffer in the middle of an entry.
            CssBuilder = New StringBuilder
            CssBuilder.Append(StringTable.GetString(226186))
            Dim thecounter As Integer = 0
            Dim m As Integer = 0
            ' lasttop ends as the index of the last row whose catname contains a pipe, or -1 if
            ' none does; pipes in rows 0, 2 and 5 give 5.
            Dim lasttop As Integer = -1
            For i = 0 To dscat.Tables(1).Rows.Count - 1
                If InStr(checkNull(dscat.Tables(1).Rows(i)("catname")), "|") > 0 Then lasttop = i
            Next i
            ' Only rows whose catname contains a pipe become menu entries; other rows are skipped
            ' and do not advance thecounter.
            For i = 0 To dscat.Tables(1).Rows.Count - 1
                If InStr(checkNull(dscat.Tables(1).Rows(i)("catname")), "|") > 0 Then
                    ' subdotmarker picks the link target: fixed pages off the plain or secure base
                    ' URL, category, item or custom links that use the rewrite helpers when
                    ' rewriting is on, or the raw override URL for 9; any other value falls back
                    ' to the base URL.
                    If checkNullN(dscat.Tables(1).Rows(i)("subdotmarker")) = 1 Then
                        thedynmenu = _baseUrl & ""
                    ElseIf checkNullN(dscat.Tables(1).Rows(i)("subdotmarker")) = 2 Then
                        thedynmenu = _baseUrl & StringTable.GetString(60278)
                    ElseIf checkNullN(dscat.Tables(1).Rows(i)("subdotmarker")) = 3 Then
                        thedynmenu = _secureBaseUrl & StringTable.GetString(85368)
                    ElseIf checkNullN(dscat.Tables(1).Rows(i)("subdotmarker")) = 4 Then
                        thedynmenu = _baseUrl & StringTable.GetString(66919)
                    ElseIf checkNullN(dscat.Tables(1).Rows(i)("subdotmarker")) = 5 Then
                        If urlrewriteon = "" Then
                            thedynmenu = _baseUrl & StringTable.GetString(70586) & dscat.Tables(1).Rows(i)("id")
                        Else
                            thedynmenu = getcategoryurl(checkNullN(dscat.Tables(1).Rows(i)("id")), checkNull(dscat.Tables(1).Rows(i)("categoryurl")), checkNull(dscat.Tables(1).Rows(i)("catname")))
                        End If
                    ElseIf checkNullN(dscat.Tables(1).Rows(i)("subdotmarker")) = 6 Then
                        If urlrewriteon = "" Then
                            thedynmenu = _baseUrl & StringTable.GetString(70648) & dscat.Tables(1).Rows(i)("itemurl")
                        Else
                            thedynmenu = getitemurl(checkNullN(dscat.Tables(1).Rows(i)("itemurl")), checkNull(dscat.Tables(1).Rows(i)("categoryurl")), checkNull(dscat.Tables(1).Rows(i)("catname")))
                        End If
                    ElseIf checkNullN(dscat.Tables(1).Rows(i)("subdotmarker")) = 7 Then
                        If urlrewriteon = "" Then
                            thedynmenu = _baseUrl & StringTable.GetString(70708) & dscat.Tables(1).Rows(i)("overridetopmenuurl")
                        Else
                            thedynmenu = getcustomurl(checkNullN(dscat.Tables(1).Rows(i)("overridetopmenuurl")), checkNull(dscat.Tables(1).Rows(i)("categoryurl")), checkNull(dscat.Tables(1).Rows(i)("catname")))
                        End If
                    ElseIf checkNullN(dscat.Tables(1).Rows(i)("subdotmarker")) = 8 Then
                        thedynmenu = _baseUrl & "cart.htm"
                    ElseIf checkNullN(dscat.Tables(1).Rows(i)("subdotmarker")) = 9 Then
                        thedynmenu = dscat.Tables(1).Rows(i)("overridetopmenuurl")
                    ElseIf checkNullN(dscat.Tables(1).Rows(i)("subdotmarker")) = 10 Then
                        thedynmenu = _secureBaseUrl & "&p=custom.htm"
                    ElseIf checkNullN(dscat.Tables(1).Rows(i)("subdotmarker")) = 11 Then
                        thedynmenu = _baseUrl & "giftreg.htm"
                    Else
                        thedynmenu = _baseUrl & ""
                    End If
                    ' A zero column count or width falls back to one column of 350; menutableft is
                    ' used as stored.
                    pdm_menucols = checkNullN(dscat.Tables(1).Rows(i)("columns"))
                    pdm_menucolwidth = checkNullN(dscat.Tables(1).Rows(i)("colwidth"))
                    pdm_menutableft = checkNullN(dscat.Tables(1).Rows(i)("menutableft"))
                    If pdm_menucols = 0 Then
                        pdm_menucols = 1
                    End If
                    If pdm_menucolwidth = 0 Then
                        pdm_menucolwidth = 350
                    End If
                    ' The width is columns times column width, passed through Int; 3 columns of
                    ' 200 give 600, and the defaults give 350.
                    Dim newid2 As String = "https://www.shop.example/pics/" & Int(pdm_menucolwidth * pdm_menucols) & StringTable.GetString(226252) & pdm_menutableft & StringTable.GetString(226273)
                    ' Entries before the last pipe row get an opening fragment numbered by
                    ' thecounter, and the last gets a different, unnumbered one; with pipe rows 0,
                    ' 2 and 5, rows 0 and 2 are numbered 0 and 1.
                    If i < lasttop Then
                        CssBuilder.Append(StringTable.GetString(226282) & thecounter & StringTable.GetString(226335) & thedynmenu & StringTable.GetString(6448) & dscat.Tables(1).Rows(i)("catname") & StringTable.GetString(6453))
                    Else
                        CssBuilder.Append(StringTable.GetString(226418) & thedynmenu & StringTable.GetString(6448) & dscat.Tables(1).Rows(i)("catname") & StringTable.GetString(6453))
                    End If
                    CssBuilder.Append(StringTable.GetString(226562))
                    CssBuilder.Append(StringTable.GetString(226601) & newid2 & StringTable.GetString(22151))
                    CssBuilder.Append(StringTable.GetString(226650) & thedynmenu & StringTable.GetString(6448) & dscat.Tables(1).Rows(i)("catname") & StringTable.GetString(6453))

                    ' Only category links (subdotmarker 5) with a positive id look for children;
                    ' when getpdmenusubs reports that it wrote a list, the placeholder fragment is
                    ' removed before the next step can fill it.
                    If (checkNullN(dscat.Tables(1).Rows(i)("id")) > 0 And checkNullN(dscat.Tables(1).Rows(i)("subdotmarker")) = 5) Then
                        If getpdmenusubs(dscat.Tables(1).Rows(i)("id"), 0) = StringTable.GetString(1408) Then
                            CssBuilder.Replace(StringTable.GetString(226735), "")
                        End If
                    End If

                    ' Replace acts on the whole buffer, so any placeholder still present gets the
                    ' default fragment; doing this before the removal above would fill the
                    ' placeholder even when a submenu exists.
                    CssBuilder.Replace(StringTable.GetString(226735), StringTable.GetString(226758))
                    CssBuilder.Append(StringTable.GetString(226855))
                    CssBuilder.Append(StringTable.GetString(226884))
                    m = m + 1
                    thecounter = thecounter + 1
                End If
            Next i

            ' Closes the menu after the last entry, even when no row had a pipe.
            CssBuilder.Append(StringTable.GetString(226884))
            thedynmenu = CssBuilder.ToString
            CssBuilder.Length = 0

            ' The result is cached only when cacheen is 0; otherwise every call made without the
            ' load-from-cache switch rebuilds the menu.
            If Me.cacheen = 0 Then
                HttpContext.Current.Cache("pdmenugrab") = thedynmenu
            End If
            theoutput = thedynmenu
        End If
        Return theoutput
    End Function

    ''' <summary>
    ''' Appends the child list for category tempid into CssBuilder and returns the string 1408 when
    ''' any table 0 row has tempid as parentcategory; otherwise nothing is appended and "" is
    ''' returned.
    ''' </summary>
    Public Function getpdmenusubs(ByVal tempid, ByVal nodot1) As String
        Dim thesubcatitems As String
        Dim i, j As Integer
        Dim thecounter As Integer = 0
        Dim thehalf As Double = 0
        Dim thesubcatitems2 As Integer = 0
        Dim thedynmenu As String
        j = 1
        thesubcatitems2 = 0
        ' First pass only counts the children of tempid and sets the flag saying a list is needed.
        For i = 0 To dscat.Tables(0).Rows.Count - 1
            If (checkNullN(dscat.Tables(0).Rows(i)("parentcategory")) = tempid) Then
                thesubcatitems = StringTable.GetString(1408)
                thecounter = thecounter + 1
            End If
        Next i
        'divide the count by 2
        thehalf = thecounter / 2
        ' Rounds half the child count up to get the column size: 5 children give 2.5, so 3, and 4
        ' give 2, so the list never spans more than two columns.
        If thehalf > Int(thehalf) Then
            thecounter = Int(thehalf) + 1
        Else
            thecounter = Int(thehalf)
        End If
        If thesubcatitems = StringTable.GetString(1408) Then
            CssBuilder.Append(StringTable.GetString(226901) & j & StringTable.GetString(226948) & pdm_menucolwidth & StringTable.GetString(226981))
            ' Second pass emits the children in table order into the first column, already opened
            ' with j = 1 and the caller's pdm_menucolwidth.
            For i = 0 To dscat.Tables(0).Rows.Count - 1
                If (checkNullN(dscat.Tables(0).Rows(i)("parentcategory")) = tempid) Then
                    If urlrewriteon = "" Then
                        thedynmenu = _baseUrl & StringTable.GetString(70586) & dscat.Tables(0).Rows(i)("id")
                    Else
                        thedynmenu = getcategoryurl(checkNullN(dscat.Tables(0).Rows(i)("id")), checkNull(dscat.Tables(0).Rows(i)(StringTable.GetString(22694))), checkNull(dscat.Tables(0).Rows(i)(StringTable.GetString(107272))))
                    End If
                    thesubcatitems2 = thesubcatitems2 + 1
                    ' Once a column holds thecounter items, a new column opens with j raised and
                    ' the count restarts at 1 for the current item; with 5 children, items 4 and 5
                    ' land in column 2.
                    If thesubcatitems2 > thecounter Then
                        j = j + 1
                        CssBuilder.Append(StringTable.GetString(226992) & j & StringTable.GetString(226948) & pdm_menucolwidth & StringTable.GetString(226981))
                        thesubcatitems2 = 1
                    End If
                    CssBuilder.Append(StringTable.GetString(227051))
                    CssBuilder.Append(StringTable.GetString(227092) & thedynmenu & StringTable.GetString(6448) & dohtmlencode(dscat.Tables(0).Rows(i)(StringTable.GetString(22694))) & StringTable.GetString(227123))
                    ' Each child's own children are handled by getpdmenusubs1 between the child's
                    ' link and its closing fragment, with nodot1 raised by one.
                    getpdmenusubs1(dscat.Tables(0).Rows(i)("id"), nodot1 + 1)
                    CssBuilder.Append(StringTable.GetString(227142))
                End If
            Next i
            CssBuilder.Append(StringTable.GetString(227157))
            ' Returning the flag value tells GetMenuHtml to strip its placeholder for this entry.
            getpdmenusubs = StringTable.GetString(1408)
        Else
            getpdmenusubs = ""
        End If

    End Function
#End Region


End Class
End Namespace
