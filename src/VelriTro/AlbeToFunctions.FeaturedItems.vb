' Builds the HTML for one block of product listings, in one of four families chosen by zcolumn:
' ritem, rcitem, bsitem, or the fallback fi branch. The function picks a template, a config field
' list, a grid size and a query string, then loads the rows into a DataSet. It adds computed
' display columns to that DataSet and fills them for each row: link, image, price text, stock text
' and buttons. Fields that the config list does not name are overwritten, and each row's values
' are substituted into the template inside table-cell markup. It depends on page-level state
' shared across the partial class, such as ord5–ord8, currentpageitemid, the customer price
' settings and the out-of-stock flags.
Imports System
Imports System.Web
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.xml
Imports System.Net.Mail
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

#Region "Featured Categories"
    ''' <summary>
    ''' Each family accepts two keys. The literal key uses the "hp" grid settings. The StringTable
    ''' key uses the "op" settings and rewrites zcolumn to the value at 95781, which is the same
    ''' value the fi branch tests. Returns an empty string whenever the chosen grid has a zero or
    ''' negative dimension.
    ''' </summary>
    Function getfeatureditems(ByVal zcolumn As String) As String
        Dim sSQL, strHTML, productXSLT, configfields, lsqlfilter, origorderfields As String
        Dim linkurl, img, possimage, rtfdesc, onsale, stock, showbuynow As String
        Dim colcount, rowcount, pcount, i, newitemcategory As Integer
        Dim prices, saleprice As Double
        Dim dstemp As DataSet
        Dim dc As DataColumn
        ' The default filter depends on which of three dbtype values matches. An ordN setting in a
        ' branch below replaces it with a prefix plus that setting.
        If MasterFunctions.dbtype = StringTable.GetString(21771) Then
            lsqlfilter = StringTable.GetString(99814)
        ElseIf MasterFunctions.dbtype = StringTable.GetString(21842) Then
            lsqlfilter = StringTable.GetString(99849)
        Else
            lsqlfilter = StringTable.GetString(99882)
        End If

        ' This branch and the rcitem branch need a current page item; without one
        ' (currentpageitemid of 0 or less) nothing is rendered.
        If zcolumn = "ritemocperpage" Or zcolumn = StringTable.GetString(95714) Then
            productXSLT = template_sub4_html
            configfields = riconfig
            If ord6 <> "" Then
                lsqlfilter = StringTable.GetString(99959) & ord6
            End If
            If currentpageitemid > 0 Then
                newitemcategory = currentpageitemid
            Else
                Return ""
            End If
            If zcolumn = "ritemocperpage" Then
                colcount = ritemhp
                rowcount = ritemhpcol
            Else
                zcolumn = StringTable.GetString(95781)
                colcount = ritemop
                rowcount = ritemopcol
            End If
            ' colcount does two jobs: it is the row limit written into the query, and it caps how
            ' many items are rendered. rowcount is the number of items placed in each table row.
            If colcount <= 0 Or rowcount <= 0 Then Return ""
            ' Queries differ by database type: here the limit is appended after the filter, while
            ' the other form places colcount and FirstLimitMax ahead of the item id and filter.
            If MasterFunctions.dbtype = StringTable.GetString(21842) Then
                sSQL = StringTable.GetString(99980) & newitemcategory & lsqlfilter & StringTable.GetString(100830) & colcount
            Else
                sSQL = StringTable.GetString(8825) & colcount & StringTable.GetString(100845) & FirstLimitMax & StringTable.GetString(101623) & newitemcategory & lsqlfilter
            End If
        ElseIf zcolumn = "rcitemocperpage" Or zcolumn = StringTable.GetString(95728) Then
            productXSLT = template_sub4_html
            configfields = rcconfig
            If ord8 <> "" Then
                lsqlfilter = StringTable.GetString(99959) & ord8
            End If
            If currentpageitemid > 0 Then
                newitemcategory = currentpageitemid
            Else
                Return ""
            End If
            If zcolumn = "rcitemocperpage" Then
                colcount = rcitemhp
                rowcount = rcitemhpcol
            Else
                zcolumn = StringTable.GetString(95781)
                colcount = rcitemop
                rowcount = rcitemopcol
            End If
            If colcount <= 0 Or rowcount <= 0 Then Return ""

            ' The current item id is spliced into the query twice.
            If MasterFunctions.dbtype = StringTable.GetString(21771) Then
                sSQL = StringTable.GetString(8825) & colcount & StringTable.GetString(101714) & FirstLimitMax & StringTable.GetString(102878) & newitemcategory & StringTable.GetString(102973) & newitemcategory & StringTable.GetString(103026) & lsqlfilter
            Else
                ' For database types other than the one matched above, a filter of exactly "1=1"
                ' is removed before it is appended.
                If lsqlfilter = "1=1" Then lsqlfilter = ""
                sSQL = StringTable.GetString(8825) & colcount & StringTable.GetString(103823) & FirstLimitMax & StringTable.GetString(102878) & newitemcategory & StringTable.GetString(102973) & newitemcategory & StringTable.GetString(103026) & lsqlfilter
            End If
        ElseIf zcolumn = "bsitemocperpage" Or zcolumn = StringTable.GetString(95742) Then
            productXSLT = template_sub3_html
            configfields = bsconfig
            If ord7 <> "" Then
                lsqlfilter = StringTable.GetString(99959) & ord7
            End If
            If zcolumn = "bsitemocperpage" Then
                colcount = bsitemhp
                rowcount = bsitemhpcol
            Else
                zcolumn = StringTable.GetString(95781)
                colcount = bsitemop
                rowcount = bsitemopcol
            End If
            If colcount <= 0 Or rowcount <= 0 Then Return ""
            ' Here a "1=1" filter is swapped for another table value instead of being removed.
            ' origorderfields wraps FirstLimitMax for the ordering part of the query.
            If lsqlfilter = "1=1" Then lsqlfilter = StringTable.GetString(104993)
            origorderfields = StringTable.GetString(105038) & FirstLimitMax & StringTable.GetString(105071)
            sSQL = StringTable.GetString(8825) & colcount & StringTable.GetString(105158) & origorderfields & lsqlfilter
        Else
            ' The fallback branch needs no current item. It selects the op or hp grid by comparing
            ' zcolumn with the value at 95781.
            productXSLT = template_sub3_html
            configfields = ficonfig
            If zcolumn = StringTable.GetString(95781) Then
                colcount = fitemop
                rowcount = fitemopcol
            Else
                colcount = fitemhp
                rowcount = fitemhpcol
            End If
            If ord5 <> "" Then
                lsqlfilter = StringTable.GetString(99959) & ord5
            End If
            If colcount <= 0 Or rowcount <= 0 Then Return ""
            If MasterFunctions.dbtype = StringTable.GetString(21842) Then
                sSQL = StringTable.GetString(105798) & lsqlfilter & StringTable.GetString(100830) & colcount
            Else
                sSQL = StringTable.GetString(106414) & colcount & StringTable.GetString(106437) & FirstLimitMax & StringTable.GetString(106989) & lsqlfilter
            End If
        End If
        ' The results land in a table named "prodcat", but every later access goes through
        ' Tables(0).
        dstemp = New DataSet
        FillDataSet(dstemp, sSQL, "prodcat")

        ' Nine computed columns are added, all strings except the one whose type name is read from
        ' the table at 107226. The loop below fills them for each row.
        dc = New DataColumn(StringTable.GetString(107077), Type.GetType("System.String"))
        dstemp.Tables(0).Columns.Add(dc)
        dc = New DataColumn(StringTable.GetString(107096), Type.GetType("System.String"))
        dstemp.Tables(0).Columns.Add(dc)
        dc = New DataColumn(StringTable.GetString(107115), Type.GetType("System.String"))
        dstemp.Tables(0).Columns.Add(dc)
        dc = New DataColumn(StringTable.GetString(107136), Type.GetType("System.String"))
        dstemp.Tables(0).Columns.Add(dc)
        dc = New DataColumn(StringTable.GetString(107157), Type.GetType("System.String"))
        dstemp.Tables(0).Columns.Add(dc)
        dc = New DataColumn("proddesc", Type.GetType("System.String"))
        dstemp.Tables(0).Columns.Add(dc)
        dc = New DataColumn(StringTable.GetString(107207), Type.GetType(StringTable.GetString(107226)))
        dstemp.Tables(0).Columns.Add(dc)
        dc = New DataColumn("overallprodlink", Type.GetType("System.String"))
        dstemp.Tables(0).Columns.Add(dc)
        dc = New DataColumn(StringTable.GetString(107253), Type.GetType("System.String"))
        dstemp.Tables(0).Columns.Add(dc)

        ' Only the first colcount rows are rendered. For example, 12 returned rows with colcount 8
        ' render 8 items.
        pcount = dstemp.Tables(0).Rows.Count
        If pcount > colcount Then pcount = colcount

        Dim nrowcount, npages, tablepercent As Integer
        nrowcount = pcount
        ' The earlier checks already guarantee rowcount is positive, so this guard only protects
        ' the division below.
        If rowcount < 1 Then rowcount = 1
        npages = CInt(nrowcount / rowcount)
        If npages > Int(npages) Then
            npages = Int(npages) + 1
        Else
            npages = Int(npages)
        End If
        ' tablepercent is each cell's width share, truncated. For example, rowcount 3 gives
        ' Int(33.33) = 33.
        tablepercent = CInt(Int(100 / rowcount))
        Dim progcol As Integer = 0
        strHTML = ""
        Dim strHTMLcounter As String
        For i = 0 To (pcount - 1)
            ' The item URL is built from the id, ftitem and a third column, and it is reused for
            ' the title link, the image link and the view button.
            linkurl = getitemurl(checkNullN(dstemp.Tables(0).Rows(i)("id")), checkNull(dstemp.Tables(0).Rows(i)("ftitem")), checkNull(dstemp.Tables(0).Rows(i)(StringTable.GetString(107272))))
            dstemp.Tables(0).Rows(i)("overallprodlink") = "<a href=""" & linkurl & """>" & dohtmlencode(dstemp.Tables(0).Rows(i)("ftitem")) & "</a>"
            possimage = checkNull(dstemp.Tables(0).Rows(i)("possimage"))
            ' In demo mode every row shows the image from getdemoimage instead of its own.
            If getWebConfigSetting("isdemo") = "true" Then
                possimage = getdemoimage()
            End If
            If InStr(LCase(possimage), "http://") <> 0 Or InStr(LCase(possimage), "https://") <> 0 Then
                img = possimage
            Else
                img = pdimagesurl & possimage
            End If
            ' An empty image name produces fallback markup built around pdimgurl instead of a
            ' linked image.
            If possimage <> "" Then
                dstemp.Tables(0).Rows(i)(StringTable.GetString(107253)) = "<a href=""" & linkurl & """><img src=""" & img & StringTable.GetString(86136) & dohtmlencode(dstemp.Tables(0).Rows(i)("ftitem")) & StringTable.GetString(107298) & feaimgwidth & StringTable.GetString(20465) & feaimgheight & StringTable.GetString(107347)
            Else
                dstemp.Tables(0).Rows(i)(StringTable.GetString(107253)) = StringTable.GetString(107362) & pdimgurl & StringTable.GetString(107405)
            End If

            'Set Price variables
            rtfdesc = checkNull(dstemp.Tables(0).Rows(i)("custom4"))
            ' Rows flagged true in custom4 read their sale flag, sale price and price from
            ' level-specific columns when custpricelevel is B or C. All other rows read the
            ' default columns.
            If rtfdesc = "true" And custpricelevel = "B" Then
                onsale = checkNull(dstemp.Tables(0).Rows(i)(StringTable.GetString(107465)))
                saleprice = checkNullN(dstemp.Tables(0).Rows(i)(StringTable.GetString(107480)))
                prices = checkNullN(dstemp.Tables(0).Rows(i)(StringTable.GetString(107501)))
            ElseIf rtfdesc = "true" And custpricelevel = "C" Then
                onsale = checkNull(dstemp.Tables(0).Rows(i)(StringTable.GetString(107514)))
                saleprice = checkNullN(dstemp.Tables(0).Rows(i)(StringTable.GetString(107529)))
                prices = checkNullN(dstemp.Tables(0).Rows(i)(StringTable.GetString(107550)))
            Else
                onsale = checkNull(dstemp.Tables(0).Rows(i)(StringTable.GetString(31321)))
                saleprice = checkNullN(dstemp.Tables(0).Rows(i)(StringTable.GetString(31302)))
                prices = checkNullN(dstemp.Tables(0).Rows(i)(StringTable.GetString(31276)))
            End If

            ' custpricedisc is a percentage taken off both prices, with the discount rounded to
            ' cents. For example, 20.00 at 15 becomes 20.00 - 3.00 = 17.00.
            If custpricedisc > 0 Then
                prices = prices - Math.Round((prices * (custpricedisc * 0.01)), 2)
                saleprice = saleprice - Math.Round((saleprice * (custpricedisc * 0.01)), 2)
            End If
            ' When the sale flag matches the value at 491, both the regular price and the sale
            ' price are shown; otherwise only the regular price is shown.
            If onsale = StringTable.GetString(491) Then
                dstemp.Tables(0).Rows(i)(StringTable.GetString(107077)) = StringTable.GetString(107563) & showcurr(CStr(prices)) & StringTable.GetString(107580) & showcurr(CStr(saleprice))
            Else
                dstemp.Tables(0).Rows(i)(StringTable.GetString(107077)) = showcurr(CStr(prices))
            End If

            ' These encodes run after the link and image alt text were built from the raw ftitem,
            ' each of which encoded it separately. That keeps the title from being encoded twice
            ' in that markup.
            dstemp.Tables(0).Rows(i)(StringTable.GetString(31168)) = dohtmlencode(dstemp.Tables(0).Rows(i)(StringTable.GetString(31168)))
            dstemp.Tables(0).Rows(i)("ftitem") = dohtmlencode(dstemp.Tables(0).Rows(i)("ftitem"))
            dstemp.Tables(0).Rows(i)(StringTable.GetString(29781)) = dohtmlencode(dstemp.Tables(0).Rows(i)(StringTable.GetString(29781)))

            ' Add-to-cart starts enabled. Only the stock check below can switch it to the value at
            ' 2096.
            showbuynow = StringTable.GetString(491)

            ' Stock is considered only when showoos or stopoos is on and the row is not marked
            ' ocignoreqty. A null prodstock skips the stock logic entirely.
            If (showoos = "true" Or stopoos = "true") And checkNull(dstemp.Tables(0).Rows(i)("ocignoreqty")) <> "true" Then
                If Not IsDBNull(dstemp.Tables(0).Rows(i)("prodstock")) Then
                    ' Stock at or below oosthresh counts as out of stock. showoos replaces
                    ' proddesc with the out-of-stock text, and stopoos suppresses the add-to-cart
                    ' button.
                    If dstemp.Tables(0).Rows(i)("prodstock") <= oosthresh Then
                        If (showoos = "true") Then
                            dstemp.Tables(0).Rows(i)("proddesc") = geterrtext("L_OUTOFSTOCK")
                        End If
                        If (stopoos = "true") Then showbuynow = StringTable.GetString(2096)
                    Else
                        If showoos = "true" Then
                            Dim oostemp As String = ""
                            stock = oostemp & geterrtext("L_INSTOCK")
                            ' Every occurrence of the placeholder in the in-stock text becomes the
                            ' stock count. For example, 5 units yields the text with 5 in each
                            ' placeholder's place.
                            stock = Replace(stock, StringTable.GetString(63464), CStr(checkNullN(dstemp.Tables(0).Rows(i)("prodstock"))), 1, -1)
                            dstemp.Tables(0).Rows(i)("proddesc") = stock
                        End If
                    End If
                End If
            End If
            'add to cart link column
            If showbuynow = StringTable.GetString(491) Then
                ' The button calls the client-side addtocart with the row id and one more column.
                ' When add-to-cart is suppressed, this column is left unset.
                dstemp.Tables(0).Rows(i)(StringTable.GetString(107096)) = getButton("L_ADDTOCART1", "", "addtocart('" & dstemp.Tables(0).Rows(i)("id") & "','" & dstemp.Tables(0).Rows(i)(StringTable.GetString(31341)) & "')", "")
            End If
            dstemp.Tables(0).Rows(i)(StringTable.GetString(107115)) = getButton("L_VIEWITEM", "", linkurl, "")

            ' An ocunsilabled row loses its price and add-to-cart even when the config list allows
            ' them.
            If checkNull(dstemp.Tables(0).Rows(i)("ocunsilabled")) = "true" Then
                dstemp.Tables(0).Rows(i)(StringTable.GetString(107077)) = ""
                dstemp.Tables(0).Rows(i)(StringTable.GetString(107096)) = ""
            End If

            ' Each field whose token is absent from configfields is overwritten with the value at
            ' 51344. InStr is a substring test, so a token counts as present if it appears inside
            ' another token.
            If InStr(configfields, StringTable.GetString(78906)) = 0 Then
                dstemp.Tables(0).Rows(i)(StringTable.GetString(107253)) = StringTable.GetString(51344)
            End If
            If InStr(configfields, StringTable.GetString(107750)) = 0 Then
                dstemp.Tables(0).Rows(i)(StringTable.GetString(29781)) = StringTable.GetString(51344)
            End If
            If InStr(configfields, StringTable.GetString(107755)) = 0 Then
                dstemp.Tables(0).Rows(i)(StringTable.GetString(107096)) = StringTable.GetString(51344)
            End If
            If InStr(configfields, StringTable.GetString(107760)) = 0 Then
                dstemp.Tables(0).Rows(i)(StringTable.GetString(107115)) = StringTable.GetString(51344)
            End If
            If InStr(configfields, StringTable.GetString(107765)) = 0 Then
                dstemp.Tables(0).Rows(i)(StringTable.GetString(31168)) = StringTable.GetString(51344)
            End If
            If InStr(configfields, StringTable.GetString(107770)) = 0 Then
                dstemp.Tables(0).Rows(i)(StringTable.GetString(107077)) = StringTable.GetString(51344)
            End If
            If InStr(configfields, StringTable.GetString(107775)) = 0 Then
                dstemp.Tables(0).Rows(i)("proddesc") = StringTable.GetString(51344)
            End If
            If InStr(configfields, StringTable.GetString(107780)) = 0 Then
                dstemp.Tables(0).Rows(i)("overallprodlink") = StringTable.GetString(51344)
            End If

            ' progcol counts the items placed in the current table row.
            progcol += 1

            ' A single-column grid uses different cell-opening markup; both variants carry the
            ' tablepercent width.
            If rowcount = 1 Then
                strHTML += StringTable.GetString(107785) & tablepercent & StringTable.GetString(107858)
            Else
                strHTML += StringTable.GetString(107867) & tablepercent & StringTable.GetString(107858)
            End If
            ' A fresh copy of the template is filled for each item. Appending "" makes each
            ' substituted field a string.
            strHTMLcounter = productXSLT
            strHTMLcounter = Replace(strHTMLcounter, StringTable.GetString(107966), dstemp.Tables(0).Rows(i)("overallprodlink") & "")
            strHTMLcounter = Replace(strHTMLcounter, StringTable.GetString(107991), dstemp.Tables(0).Rows(i)(StringTable.GetString(29781)) & "")
            strHTMLcounter = Replace(strHTMLcounter, StringTable.GetString(90263), dstemp.Tables(0).Rows(i)(StringTable.GetString(107253)) & "")
            strHTMLcounter = Replace(strHTMLcounter, StringTable.GetString(108018), dstemp.Tables(0).Rows(i)(StringTable.GetString(31168)) & "")
            strHTMLcounter = Replace(strHTMLcounter, StringTable.GetString(108039), dstemp.Tables(0).Rows(i)(StringTable.GetString(107077)) & "")
            strHTMLcounter = Replace(strHTMLcounter, StringTable.GetString(108058), dstemp.Tables(0).Rows(i)("proddesc") & "")
            strHTMLcounter = Replace(strHTMLcounter, StringTable.GetString(108091), dstemp.Tables(0).Rows(i)(StringTable.GetString(107115)) & "")
            strHTMLcounter = Replace(strHTMLcounter, StringTable.GetString(108132), dstemp.Tables(0).Rows(i)(StringTable.GetString(107096)) & "")
            strHTML += strHTMLcounter
            strHTML += StringTable.GetString(108171)

            'reset counter if needed
            If progcol = rowcount Then
                progcol = 0
                strHTML += StringTable.GetString(108186)
            End If
        Next

        ' When the query returns no rows, the loop never runs and an empty string is returned.
        dstemp.Dispose()
        Return strHTML
    End Function
#End Region

End Class
End Namespace
