' Builds HTML fragments for a storefront page: a quantity-discount price table for an item, the
' categories the current item belongs to, the top-level category list with nested subcategories,
' and a linked rating image rounded to the nearest half. Each method queries the database through
' shared helpers, either with a forward data reader that it closes with CloseData or with a filled
' DataSet. It then walks the rows and concatenates markup, often by substituting placeholders in
' shared template strings. getitemprice also sets the shared field pdqtydiscountprice, so callers
' read that field only after calling it. gettoplevelcats can serve from and store into the
' application cache under the key pdcatcache.
Imports System.Math
Imports System.Web

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Appends one price-and-heading fragment per PDQTYDISCOUNT row, taken in quantity order.
    ''' Separately, it remembers the price of the row whose quantity range contains xqty. Val turns
    ''' a non-numeric xitemid into 0 before it goes into the SQL.
    ''' </summary>
    Public Function getitemprice(ByVal xitemid As String, ByVal xqty As Integer, ByVal xprice As Double, ByVal xsaleprice As Double, ByVal xonsale As String) As String

        OpenDataReader("select * from PDQTYDISCOUNT where itemid=" & Val(xitemid) & " order by quantity")
        Dim rettext As String
        rettext = ""
        Dim discountprice As Double = 0
        Dim discountapplied As String = ""

        While ReadDataItem.Read()
            Dim thisquantity As Integer
            thisquantity = ReadDataN2("catid")
            Dim thisprice As Double
            ' Type 0 takes the fixed PRICE or SALEPRICE column from the row, and xonsale selects
            ' which one. Any other type takes a percentage off the price passed in, and that price
            ' is also chosen by xonsale.
            If ReadDataN2("discounttype") = 0 Then
                If xonsale = "0" Then
                    thisprice = ReadDataN2("PRICE")
                Else
                    thisprice = ReadDataN2("SALEPRICE")
                End If
            Else
                Dim price As Double
                If xonsale <> "0" Then
                    price = xsaleprice
                Else
                    price = xprice
                End If
                Dim discountpercentage As Double
                Dim actualdiscount As Double
                discountpercentage = ReadDataN2("discountamount")
                ' Example: price 20 with discountamount 15 gives actualdiscount 3, so thisprice is
                ' 17.00 after rounding to two places.
                actualdiscount = price * (discountpercentage * 0.01)
                thisprice = Round(price - actualdiscount, 2)
            End If
            Dim thisheading As String
            thisheading = ReadData("discountheading")
            ' With no custom heading, the text is built from the row's two quantity bounds.
            If thisheading = "" Then
                thisheading = ReadDataN2("QUANTITY") & " or more for" & ReadDataN2("QUANTITY2")
            End If
            rettext = rettext & showcurr(thisprice) & "</td><td class=""pdquantitydiscountheading"">" & thisheading & "</td></tr></table>"
            ' Both bounds are inclusive. Each match overwrites the earlier one, so when ranges
            ' overlap, the last matching row in quantity order wins.
            If xqty >= ReadDataN2("QUANTITY") And xqty <= ReadDataN2("QUANTITY2") Then
                discountprice = thisprice
                discountapplied = "1"
            End If
        End While
        CloseData()
        ' With no matching row, the stored price falls back to xprice, even when the item is on
        ' sale.
        If discountapplied = "1" Then
            pdqtydiscountprice = discountprice
        Else
            pdqtydiscountprice = xprice
        End If
        getitemprice = rettext
    End Function

    ''' <summary>
    ''' Returns an empty string unless currentpageitemid is positive. Otherwise it renders
    ''' template_sub5_html once for each category joined to the item through PDITEMCAT, then wraps
    ''' the result in a heading.
    ''' </summary>
    Public Function getcurrentcat() As String


        If currentpageitemid > 0 Then
        Else
            Return ""
        End If

        Dim rettext As String

        Dim sql As String
        sql = "select * from PDCATEGORIES where catid in (select categoryid from PDITEMCAT where itemid=" & currentpageitemid & ") order by " & SortOrder

        Dim pddataset As DataSet
        Dim ii As Integer
        Dim j As Integer
        pddataset = New DataSet()
        FillDataSet(pddataset, sql, "tbl")
        ii = pddataset.Tables(0).Rows.Count
        rettext = ""
        For j = 0 To ii - 1
            Dim thiscat As String
            Dim thiscatparent As Integer
            ' Despite its name, this variable holds the category's own catid, which getcategoryurl
            ' uses to build the link.
            thiscatparent = checkNullN(pddataset.Tables(0).Rows(j).Item("catid"))
            Dim caturl As String
            caturl = getcategoryurl(thiscatparent, checkNull(pddataset.Tables(0).Rows(j).Item("name")), checkNull(pddataset.Tables(0).Rows(j).Item("catviewcatbit1")))
            Dim catlink As String
            catlink = "<a class=""pdcatsub"" href=""" & caturl & """>" & dohtmlencode(pddataset.Tables(0).Rows(j).Item("name")) & "</a>"
            thiscat = template_sub5_html
            thiscat = Replace(thiscat, "{$albeto:categoryurl}", catlink)
            thiscat = Replace(thiscat, "{$albeto:categoryname}", dohtmlencode(pddataset.Tables(0).Rows(j).Item("name")) & "")
            rettext = rettext & thiscat
        Next j
        rettext = getpdHeading("Current Category", "", rettext, 2)
        getcurrentcat = rettext
    End Function

    ''' <summary>
    ''' Returns the category list under CategoryId, with each category's subcategories filled into
    ''' template_sub1_html, and wraps the whole list in a heading.
    ''' </summary>
    Public Function gettoplevelcats() As String
        Dim rettext As String
        rettext = ""
        ' Caching is tried only when pdloadfromcache is "1". A missing or empty cache entry falls
        ' through to a full rebuild from the database.
        If pdloadfromcache = "1" Then
            rettext = checkNull(HttpContext.Current.Cache("pdcatcache"))
            If rettext = "" Then
            Else
                Return rettext
            End If
        End If
        Dim sql As String
        sql = "select * from PDCATEGORIES where catparent=" & CategoryId & " order by " & SortOrder
        Dim sql2 As String
        sql2 = "select * from PDSUBCATEGORIES where catparent1=" & CategoryId & " order by " & SortOrder
        Dim pddataset As DataSet
        Dim ii As Integer, kk As Integer
        Dim j As Integer, k As Integer

        pddataset = New DataSet()
        ' Table 0 holds the categories under CategoryId. Table 1 holds the subcategories whose
        ' catparent1 is that same CategoryId.
        FillDataSet2(pddataset, sql, "tbl", sql2, "tbl2")
        ' These expression columns copy catid and catnumber as Int32 values, so the match below
        ' compares integers rather than whatever types the source columns have.
        Dim dc1 As New DataColumn("catidpk", Type.GetType("System.Int32"))
        dc1.Expression = "catid"
        pddataset.Tables(0).Columns.Add(dc1)

        Dim dc2 As New DataColumn("catparent1pk", Type.GetType("System.Int32"))
        dc2.Expression = "catnumber"
        pddataset.Tables(1).Columns.Add(dc2)

        ii = pddataset.Tables(0).Rows.Count
        kk = pddataset.Tables(1).Rows.Count
        For j = 0 To ii - 1
            Dim thiscat As String
            Dim catparent As Integer
            catparent = checkNullN(pddataset.Tables(0).Rows(j).Item("catid"))
            Dim caturl As String
            caturl = getcategoryurl(catparent, checkNull(pddataset.Tables(0).Rows(j).Item("name")), checkNull(pddataset.Tables(0).Rows(j).Item("catviewcatbit1")))
            Dim catname As String
            catname = dohtmlencode(pddataset.Tables(0).Rows(j).Item("name"))
            Dim catlink As String
            catlink = "<a class=""pdcatsub"" href=""" & caturl & """>" & dohtmlencode(pddataset.Tables(0).Rows(j).Item("name")) & "</a>"

            Dim subcatshtml As String
            subcatshtml = ""
            ' A subcategory is attached to a category when its catnumber equals the category's
            ' catid. This scans every subcategory for every category.
            If tlshowsub = 1 Or IsDBNull(tlshowsub) Then
                For k = 0 To kk - 1
                    If pddataset.Tables(1).Rows(k).Item("catparent1pk") = pddataset.Tables(0).Rows(j).Item("catidpk") Then
                        Dim catparent1 As Integer
                        catparent1 = checkNullN(pddataset.Tables(1).Rows(k).Item("catid"))
                        Dim caturl1 As String
                        caturl1 = getcategoryurl(catparent1, checkNull(pddataset.Tables(1).Rows(k).Item("name")), checkNull(pddataset.Tables(1).Rows(k).Item("catviewcatbit1")))
                        subcatshtml = subcatshtml & "<a class=""pdcatsub"" href=""" & caturl1 & """>" & dohtmlencode(pddataset.Tables(1).Rows(k).Item("name")) & "</a></li>"
                    End If
                Next
            End If
            thiscat = template_sub1_html
            thiscat = Replace(thiscat, "{$albeto:categoryurl}", catlink)
            thiscat = Replace(thiscat, "{$albeto:categoryname}", catname)
            rettext = rettext & Replace(thiscat, "{$albeto:subcategories}", subcatshtml)
        Next j

        rettext = getpdHeading("Categories", "", rettext, 2)
        ' The cache is written only when cacheen is 0. The stored text already includes the
        ' heading, which is why a cache hit returns it unchanged.
        If cacheen = 0 Then
            HttpContext.Current.Cache("pdcatcache") = rettext
        End If

        gettoplevelcats = rettext
    End Function

    Public Function getAvgRatingIcon(ByVal fitemid As String) As String
        Dim avgrating As Double
        ' A non-numeric id returns 0, which the String return type turns into "0".
        If Not IsNumeric(fitemid) Then
            getAvgRatingIcon = 0
            Exit Function
        End If
        If getWebConfigSetting("databasetype") = "SQLExpress" Then
            ' When reviewapp is "1", every review is averaged. Otherwise only approved reviews
            ' count.
            If reviewapp = "1" Then
                OpenDataReader("SELECT AVG(REVIEWRATING) as average from PDREVIEWS WHERE ITEMID=" & FormatSqlText(fitemid))
            Else
                OpenDataReader("SELECT AVG(REVIEWRATING) as average from PDREVIEWS WHERE ISAPPROVED=1 AND ITEMID=" & FormatSqlText(fitemid))
            End If
        Else
            If reviewapp = "1" Then
                OpenDataReader("SELECT AVG(REVIEWRATING) as average from PDREVIEWS WHERE ITEMID=" & FormatSqlText(fitemid))
            Else
                OpenDataReader("SELECT AVG(REVIEWRATING) as average from PDREVIEWS WHERE ISAPPROVED=1 AND ITEMID=" & FormatSqlText(fitemid))
            End If
        End If
        If ReadDataItem.Read() Then
            avgrating = ReadDataN("average")
        Else
            avgrating = 0
        End If
        CloseData()
        ' These checks snap the average to the nearest half step, and exact .25 and .75 boundaries
        ' go to the half. Examples: 3.3 becomes 3.5, 3.2 becomes 3, and 0.1 becomes 0. The checks
        ' run in sequence, but each later band starts above the value set by the one before it, so
        ' a rounded value is never moved twice.
        If avgrating > 0 And avgrating < 0.25 Then
            avgrating = 0
        End If
        If avgrating >= 0.25 And avgrating <= 0.75 Then
            avgrating = 0.5
        End If
        If avgrating > 0.75 And avgrating < 1.25 Then
            avgrating = 1
        End If
        If avgrating >= 1.25 And avgrating <= 1.75 Then
            avgrating = 1.5
        End If
        If avgrating > 1.75 And avgrating < 2.25 Then
            avgrating = 2
        End If
        If avgrating >= 2.25 And avgrating <= 2.75 Then
            avgrating = 2.5
        End If
        If avgrating > 2.75 And avgrating < 3.25 Then
            avgrating = 3
        End If
        If avgrating >= 3.25 And avgrating <= 3.75 Then
            avgrating = 3.5
        End If
        If avgrating > 3.75 And avgrating < 4.25 Then
            avgrating = 4
        End If
        If avgrating >= 4.25 And avgrating <= 4.75 Then
            avgrating = 4.5
        End If
        If avgrating > 4.75 Then
            avgrating = 5
        End If
        ' The image path is pdimgurl followed by the rounded number, for example 3.5. The link is
        ' _baseUrl followed by the item id.
        getAvgRatingIcon = "<a class=""pdcatsub"" href=""" & _baseUrl & "" & fitemid & """><img alt=""Rating"" src=""" & pdimgurl & "" & avgrating & """></a>"
    End Function


End Class
End Namespace
