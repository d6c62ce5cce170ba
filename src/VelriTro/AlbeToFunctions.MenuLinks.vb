' Builds three HTML fragments for the site menus (a tab bar, a custom menu and a grouped link
' list) and stores them in menutabs_html, custommenu_html and menulinks_html. It either reads them
' back from the ASP.NET application cache or rebuilds them from the database. When rebuilding, one
' reader pass turns each row into a URL chosen by its link-type code, appends to the custom menu
' and link list as it goes, and saves per-row values in parallel arrays. A second pass over those
' arrays renders the tab markup, styled by mmtabalign and mmstyle. Rebuilt fragments are cached
' under the same keys when cacheen is 0.
Imports System.Data.SqlClient
Imports System.Math
Imports System.Web
Imports System.Web.UI
Imports System.Web.Mail
Imports System.Text
Imports System.Web.HttpUtility
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page
    Public Sub getmenulinks()
        ' The cache is read only when pdloadfromcache matches the configured value and
        ' pdsecurepage is not 1. Cache.Item returns Nothing for a missing or evicted key, so each
        ' value goes through checkNull.
        If (pdloadfromcache = StringTable.GetString(1408) And pdsecurepage <> 1) Then
            menutabs_html = checkNull(HttpContext.Current.Cache.Item(StringTable.GetString(82003)))
            custommenu_html = checkNull(HttpContext.Current.Cache.Item(StringTable.GetString(82030)))
            menulinks_html = checkNull(HttpContext.Current.Cache.Item(StringTable.GetString(82061)))
        Else
            ' These must start empty because the loop below appends to custommenu_html and
            ' menulinks_html.
            menutabs_html = ""
            custommenu_html = ""
            menulinks_html = ""
            Dim lastdivid As String = ""
            Dim mysqlt As String
            Dim loopLinks As Integer
            ' All three query forms splice FirstLimitMax, CategoryId and IntSlotSix into the same
            ' positions. With URL rewriting on, the form also depends on MasterFunctions.dbtype.
            If urlrewriteon <> "" Then
                If MasterFunctions.dbtype = StringTable.GetString(21771) Then
                    mysqlt = StringTable.GetString(82090) & FirstLimitMax & StringTable.GetString(83364) & CategoryId & StringTable.GetString(83463) & IntSlotSix & StringTable.GetString(83574)
                Else
                    mysqlt = StringTable.GetString(83657) & FirstLimitMax & StringTable.GetString(83364) & CategoryId & StringTable.GetString(83463) & IntSlotSix & StringTable.GetString(83574)
                End If
            Else
                mysqlt = StringTable.GetString(84943) & FirstLimitMax & StringTable.GetString(83364) & CategoryId & StringTable.GetString(83463) & IntSlotSix & StringTable.GetString(83574)
            End If
            ' VB array bounds are upper indexes, so each array below has resultCount + 1 slots
            ' (0..resultCount). The arrays grow if the reader returns more rows than that.
            Dim resultCount As Long = getScalar(StringTable.GetString(85309))
            Dim linkType(resultCount) As Integer
            Dim linkURL(resultCount), linkTitle(resultCount), menuid, dividname, categoryname, imagename, SQLString(resultCount), productid, mlinkType(resultCount), mlinkURL(resultCount), mlinkTitle(resultCount), mmenuid, mdividname, mimagename(resultCount), mSQLString(resultCount), custommenu_str, strLink As String
            loopLinks = 0
            OpenDataReader(mysqlt)
            ' CallByName invokes the reader's advance member late-bound on ReadDataItem. Each
            ' iteration consumes one row until it returns False.
            Do While CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)
                ' Codes 1 to 11 each map to a URL, and any other code falls back to the base URL.
                ' Codes 3 and 10 use _secureBaseUrl. Codes 5, 6 and 7 build an ID query-string URL
                ' when urlrewriteon is empty, and otherwise delegate to getcategoryurl, getitemurl
                ' or getcustomurl with two extra columns. Code 9 takes the URL verbatim from a row
                ' column.
                Dim linkTypeCode As String = ReadDataN(StringTable.GetString(30584))
                If linkTypeCode = "1" Then 'home
                    strLink = _baseUrl & ""
                ElseIf linkTypeCode = "2" Then
                    strLink = _baseUrl & StringTable.GetString(60278)
                ElseIf linkTypeCode = "3" Then
                    strLink = _secureBaseUrl & StringTable.GetString(85368)
                ElseIf linkTypeCode = "4" Then
                    strLink = _baseUrl & StringTable.GetString(66919)
                ElseIf linkTypeCode = "5" Then 'category
                    If urlrewriteon = "" Then
                        strLink = _baseUrl & StringTable.GetString(70586) & ReadDataN(StringTable.GetString(26608))
                    Else
                        strLink = getcategoryurl(ReadDataN(StringTable.GetString(26608)), ReadData(StringTable.GetString(85397)), ReadData(StringTable.GetString(85412)))
                    End If
                ElseIf linkTypeCode = "6" Then 'product
                    If urlrewriteon = "" Then
                        strLink = _baseUrl & StringTable.GetString(70648) & ReadDataN(StringTable.GetString(9286))
                    Else
                        strLink = getitemurl(ReadDataN(StringTable.GetString(9286)), ReadData(StringTable.GetString(85433)), ReadData(StringTable.GetString(85450)))
                    End If
                ElseIf linkTypeCode = "7" Then 'custom page
                    If urlrewriteon = "" Then
                        strLink = _baseUrl & StringTable.GetString(70708) & ReadDataN(StringTable.GetString(30716))
                    Else
                        strLink = getcustomurl(ReadDataN(StringTable.GetString(30716)), ReadData(StringTable.GetString(85473)), ReadData(StringTable.GetString(85498)))
                    End If
                ElseIf linkTypeCode = "8" Then
                    strLink = _baseUrl & StringTable.GetString(85521)
                ElseIf linkTypeCode = "9" Then
                    strLink = ReadData(StringTable.GetString(85552))
                ElseIf linkTypeCode = "10" Then
                    strLink = _secureBaseUrl & StringTable.GetString(85569)
                ElseIf linkTypeCode = "11" Then
                    strLink = _baseUrl & StringTable.GetString(85596)
                Else
                    strLink = _baseUrl & ""
                End If
                ' Appending "" forces each column value into a String before the emptiness checks
                ' below.
                menuid = ReadData(StringTable.GetString(30524)) & ""
                mmenuid = ReadData(StringTable.GetString(30524)) & ""
                dividname = ReadData(StringTable.GetString(85629)) & ""
                categoryname = ReadData(StringTable.GetString(30599)) & ""
                imagename = ReadData(StringTable.GetString(85646)) & ""
                productid = ReadData(StringTable.GetString(85659)) & ""
                mdividname = ReadData(StringTable.GetString(30625)) & ""
                ' Fallbacks keep the row usable. An empty mdividname gets a fixed default, and
                ' empty mmenuid and dividname both fall back to menuid, so titles are blank only
                ' when menuid is blank too.
                If IsDBNull(mdividname) Or mdividname = "" Then
                    mdividname = StringTable.GetString(85670)
                End If
                If IsDBNull(mmenuid) Or mmenuid = "" Then
                    mmenuid = menuid
                End If
                If IsDBNull(dividname) Or dividname = "" Then
                    dividname = menuid
                End If
                ' For example, a count of 4 gives slots 0..4. A sixth row (loopLinks 5) raises
                ' resultCount to 5 and extends the seven arrays listed by one slot, keeping
                ' earlier values.
                If loopLinks > resultCount Then
                    resultCount = loopLinks
                    ReDim Preserve linkURL(resultCount), linkTitle(resultCount), mlinkURL(resultCount), mlinkTitle(resultCount), SQLString(resultCount), mSQLString(resultCount), mimagename(resultCount)
                End If
                ' The arrays are parallel by index, and their names differ from their contents.
                ' linkTitle holds the encoded mmenuid, and mlinkURL holds categoryname, used later
                ' as the group key. SQLString holds the image URL, mSQLString holds productid, and
                ' mimagename holds mdividname, whose substrings select where the row appears.
                linkURL(loopLinks) = strLink
                linkTitle(loopLinks) = dohtmlencode(mmenuid)
                mlinkURL(loopLinks) = categoryname
                mlinkTitle(loopLinks) = dohtmlencode(dividname)
                ' An image name containing neither marker substring is treated as relative and
                ' prefixed with pdimagesurl.
                If InStr(imagename, StringTable.GetString(2110)) = 0 And InStr(imagename, StringTable.GetString(2125)) = 0 Then
                    imagename = pdimagesurl & imagename
                End If
                SQLString(loopLinks) = imagename
                mSQLString(loopLinks) = productid
                mimagename(loopLinks) = mdividname
                ' A row flagged in mdividname gets its own copy of template_sub2_html. Both
                ' placeholders are replaced everywhere (start 1, count -1) with the encoded title
                ' and the link.
                If InStr(mdividname, StringTable.GetString(21642)) > 0 Then
                    custommenu_str = Replace(template_sub2_html, StringTable.GetString(85685), dohtmlencode(mmenuid), 1, -1)
                    custommenu_str = Replace(custommenu_str, StringTable.GetString(85710), strLink, 1, -1)
                    custommenu_html = custommenu_html & custommenu_str
                End If
                ' A separator goes between groups when categoryname differs from the previous
                ' row's and some link markup already exists. On the first row lastdivid is empty,
                ' so no separator is added.
                If lastdivid <> categoryname And checkNull(lastdivid) <> "" And menulinks_html <> "" Then
                    menulinks_html = menulinks_html & StringTable.GetString(20878)
                End If
                ' mdividname can carry several markers, so one row may appear in the custom menu,
                ' the link list and the tab bar at once.
                If InStr(mdividname, StringTable.GetString(29373)) > 0 Then
                    menulinks_html = menulinks_html & StringTable.GetString(85733) & strLink & StringTable.GetString(6448) & dohtmlencode(dividname) & StringTable.GetString(85766)
                End If
                lastdivid = categoryname
                loopLinks = loopLinks + 1
            Loop
            CloseData()
            Dim sSQL As New System.Text.StringBuilder
            Dim stabalign, stabstyle As String
            stabalign = ""
            stabstyle = ""
            ' The first alignment value leaves stabalign empty. The two listed mmstyle values then
            ' override both stabstyle and stabalign, embedding the lowercased mmtabalign.
            If mmtabalign = StringTable.GetString(85777) Then
            ElseIf mmtabalign = StringTable.GetString(85790) Then
                stabalign = StringTable.GetString(85799)
            ElseIf mmtabalign = StringTable.GetString(85840) Then
                stabalign = StringTable.GetString(85851)
            End If
            If mmstyle = StringTable.GetString(25529) Then
                stabstyle = StringTable.GetString(85894)
                stabalign = StringTable.GetString(85937) & LCase(mmtabalign) & StringTable.GetString(85978)
            ElseIf mmstyle = StringTable.GetString(25521) Then
                stabstyle = StringTable.GetString(85983)
                stabalign = StringTable.GetString(85937) & LCase(mmtabalign) & StringTable.GetString(85978)
            End If
            ' Opens the first tab container. The same alignment and style are reused whenever a
            ' new group container is opened below.
            sSQL.Append(StringTable.GetString(86028) & stabalign & stabstyle & StringTable.GetString(22151))
            Dim stuffout As String
            ' The loop is inclusive of resultCount and reuses loopLinks and lastdivid from the
            ' first pass. A Nothing slot makes InStr return 0, so it renders nothing.
            For loopLinks = 0 To resultCount
                stuffout = ""
                ' Only rows flagged for tabs render. A row whose productid column equals the given
                ' value gets image markup built from SQLString. Otherwise mmstyle picks the
                ' markup, and an unmatched style leaves stuffout empty.
                If InStr(mimagename(loopLinks), StringTable.GetString(26062)) > 0 Then
                    If mSQLString(loopLinks) = StringTable.GetString(29362) Then
                        If mmstyle = StringTable.GetString(25529) Or mmstyle = StringTable.GetString(25521) Then
                            stuffout = StringTable.GetString(63479) & linkURL(loopLinks) & StringTable.GetString(86089) & SQLString(loopLinks) & StringTable.GetString(86136) & linkTitle(loopLinks) & StringTable.GetString(86151)
                        Else
                            stuffout = StringTable.GetString(86168) & linkURL(loopLinks) & StringTable.GetString(86089) & SQLString(loopLinks) & StringTable.GetString(86136) & linkTitle(loopLinks) & StringTable.GetString(86241)
                        End If
                    ElseIf mmstyle = StringTable.GetString(29365) Then
                        stuffout = StringTable.GetString(86270) & pdimgurl & StringTable.GetString(86508) & linkTitle(loopLinks) & StringTable.GetString(86541) & linkURL(loopLinks) & StringTable.GetString(6448) & linkTitle(loopLinks) & StringTable.GetString(86717) & pdimgurl & StringTable.GetString(86893)
                    ElseIf mmstyle = StringTable.GetString(25437) Then
                        stuffout = StringTable.GetString(87002) & pdimgurl & StringTable.GetString(86508) & linkTitle(loopLinks) & StringTable.GetString(87242) & linkURL(loopLinks) & StringTable.GetString(6448) & linkTitle(loopLinks) & StringTable.GetString(86717) & pdimgurl & StringTable.GetString(86893)
                    ElseIf mmstyle = StringTable.GetString(25529) Or mmstyle = StringTable.GetString(25521) Then
                        stuffout = StringTable.GetString(63479) & linkURL(loopLinks) & StringTable.GetString(6448) & linkTitle(loopLinks) & StringTable.GetString(63308)
                    ElseIf mmstyle = StringTable.GetString(25460) Then
                        stuffout = StringTable.GetString(87002) & pdimgurl & StringTable.GetString(87420) & linkTitle(loopLinks) & StringTable.GetString(87242) & linkURL(loopLinks) & StringTable.GetString(6448) & linkTitle(loopLinks) & StringTable.GetString(86717) & pdimgurl & StringTable.GetString(87457)
                    ElseIf mmstyle = StringTable.GetString(29362) Or mmstyle = "" Then
                        stuffout = StringTable.GetString(86270) & pdimgurl & StringTable.GetString(87420) & linkTitle(loopLinks) & StringTable.GetString(86541) & linkURL(loopLinks) & StringTable.GetString(6448) & linkTitle(loopLinks) & StringTable.GetString(86717) & pdimgurl & StringTable.GetString(87457)
                    ElseIf mmstyle = StringTable.GetString(25409) Then
                        stuffout = StringTable.GetString(87570) & linkURL(loopLinks) & StringTable.GetString(6448) & linkTitle(loopLinks) & StringTable.GetString(6453)
                    End If
                    ' A change of group key after slot 0 closes the current container and opens
                    ' another with the same alignment and style. For keys A, A, B the separator
                    ' precedes slot 2 only.
                    If lastdivid <> mlinkURL(loopLinks) And loopLinks <> 0 Then
                        sSQL.Append(StringTable.GetString(87645))
                        sSQL.Append(StringTable.GetString(87777) & stabalign & stabstyle & StringTable.GetString(22151))
                    End If
                    sSQL.Append(stuffout)
                End If
                ' This is updated for every slot, including unflagged ones, so a skipped row with
                ' a different category still counts as a group change for the next rendered row.
                lastdivid = mlinkURL(loopLinks)
            Next
            sSQL.Append(StringTable.GetString(87786))
            ' The closing markup is appended, then a fixed suffix is concatenated outside the
            ' builder.
            menutabs_html = sSQL.ToString & StringTable.GetString(87926)
            sSQL.Length = 0 ' clear it for next time
            ' The values are stored under the same keys read at the top, so a later call that
            ' takes the cache branch gets exactly these fragments.
            If cacheen = 0 Then
                HttpContext.Current.Cache.Item(StringTable.GetString(82003)) = checkNull(menutabs_html)
                HttpContext.Current.Cache.Item(StringTable.GetString(82030)) = checkNull(custommenu_html)
                HttpContext.Current.Cache.Item(StringTable.GetString(82061)) = checkNull(menulinks_html)
            End If
        End If
    End Sub

End Class
End Namespace
