Imports System.Web
Imports System.Web.UI
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits Page

    ''' <summary>
    ''' Builds one page of product rows for a listing and returns them as a DataView whose added
    ''' columns hold ready-made HTML (links, images, prices, buttons, stock text, custom fields). It
    ''' also writes shared state other code reads: recordcount, pagesortby, paginglinks and
    ''' colwidth1 to colwidth3. It returns Nothing when fcatid is rejected or when an id list lookup
    ''' finds no row. fpagesize is used as a divisor and multiplier below, so zero is not handled.
    ''' </summary>
    Public Function bindcategoryitems(ByVal fcatid As String, ByVal fpagesize As Integer) As DataView
        Dim roworderqs, roworderorig, errtext, btnbuy As String
        Dim pagingstr2, itemlist, discgroups As String
        Dim idlist As String = ""
        Dim imageLink, itemimage, rowstylestr, replstr, itemurl As String
        Dim saleintroS, pricedescS, specprodlist As String
        Dim tmpmyprice, tmpsaleprice, minpriceS As Double
        Dim noItems, i, currpage, startat As Integer

        ' Five string-table values are accepted as they are. Any other fcatid must be numeric,
        ' because the final Else branch of the SQL builder concatenates it straight into the query
        ' text.
        If fcatid = StringTable.GetString(29396) Or fcatid = StringTable.GetString(121255) Or fcatid = StringTable.GetString(78862) Or fcatid = StringTable.GetString(121262) Or fcatid = StringTable.GetString(121265) Then
            'OK
        Else
            If Not (IsNumeric(fcatid)) Then
                bindcategoryitems = Nothing
                Exit Function
            End If
        End If

        ' itembuf is a marker list. Each InStr test at the end of the row loop blanks one display
        ' column whose marker is absent, and the width shifts after the loop use the same markers.
        ' An empty page config falls back to a default list. A non-empty one gets an extra entry
        ' appended when the 121323 marker is missing.
        Dim itembuf As String = currentpgconfig
        If itembuf = "" Then
            itembuf = StringTable.GetString(121270)
        Else
            If InStr(itembuf, StringTable.GetString(121323)) = 0 Then itembuf = itembuf + StringTable.GetString(121328)
        End If

        ' The sort key comes from a cookie and passes through FormatSqlText before use, because
        ' roworderqs is appended to the end of every page query below. pagesortby records the key
        ' as received unless the fallback branch replaces it.
        roworderqs = getcookie(StringTable.GetString(121343))
        roworderqs = FormatSqlText(roworderqs)
        roworderorig = roworderqs
        pagesortby = roworderqs
        If roworderorig = "" Then
            rowstylestr = StringTable.GetString(1408)
        End If
        ' Two known keys are used as they are and three are mapped to other ORDER text. Any other
        ' value, including an empty cookie, falls through to ord2 with one fragment removed, and
        ' pagesortby then reflects that fallback instead of the cookie.
        If roworderqs = StringTable.GetString(22694) Then
            'OK

        ElseIf roworderqs = StringTable.GetString(71009) Then
            roworderqs = StringTable.GetString(121356)
        ElseIf roworderqs = StringTable.GetString(71024) Then
            roworderqs = StringTable.GetString(121375)
        ElseIf roworderqs = StringTable.GetString(31168) Then
            'OK

        ElseIf roworderqs = StringTable.GetString(71043) Then
            roworderqs = StringTable.GetString(121396)
        Else
            roworderqs = Replace(ord2, StringTable.GetString(121421), "")
            pagesortby = roworderqs
        End If

        'Build SQL String
        Dim sqlstr, sqlstr2 As String
        ' Every branch must set both strings: sqlstr is the page query ending in roworderqs, and
        ' sqlstr2 is the matching count query. Both are bounded by FirstLimitMax, so the page
        ' count and the rows fetched come from the same capped set.
        If fcatid = StringTable.GetString(29396) Then
            sqlstr = StringTable.GetString(121434) & FirstLimitMax & StringTable.GetString(122302) & roworderqs
            sqlstr2 = StringTable.GetString(122337) & FirstLimitMax & StringTable.GetString(24408)
        ElseIf fcatid = StringTable.GetString(78862) And adminlevel > 0 Then
            Dim sSearchSql As String = Getsearchsql()
            sqlstr = StringTable.GetString(122521) & searchsql & StringTable.GetString(123275) & FirstLimitMax & StringTable.GetString(122302) & roworderqs
            sqlstr2 = StringTable.GetString(123356) & searchsql & StringTable.GetString(123275) & FirstLimitMax & StringTable.GetString(24408)
        ElseIf fcatid = StringTable.GetString(78862) Then
            Dim sSearchSql As String = Getsearchsql()
            sqlstr = StringTable.GetString(122521) & searchsql & StringTable.GetString(123275) & FirstLimitMax & StringTable.GetString(123425) & roworderqs
            sqlstr2 = StringTable.GetString(123356) & searchsql & StringTable.GetString(123275) & FirstLimitMax & StringTable.GetString(123567)
        ElseIf fcatid = StringTable.GetString(121255) Then
            ' A numeric request value narrows the listing to that value. Anything else falls back
            ' to the same pair of queries used by the config-switched branch near the end of this
            ' If.
            specprodlist = getrequest(StringTable.GetString(9286))
            If IsNumeric(specprodlist) Then
                sqlstr = StringTable.GetString(123676) & specprodlist & StringTable.GetString(123275) & FirstLimitMax & StringTable.GetString(122302) & roworderqs
                sqlstr2 = StringTable.GetString(124450) & specprodlist & StringTable.GetString(123275) & FirstLimitMax & StringTable.GetString(24408)
            Else
                sqlstr = StringTable.GetString(124539) & FirstLimitMax & StringTable.GetString(122302) & roworderqs
                sqlstr2 = StringTable.GetString(125359) & FirstLimitMax & StringTable.GetString(24408)
            End If
        ElseIf fcatid = StringTable.GetString(121262) Then
            ' The cookie value is sanitized, looked up, and turned into idlist by reading one
            ' field of the first row. The Get on ReadDataItem is late-bound through CallByName.
            ' CloseData runs on both paths so the reader is never left open when the method exits
            ' early with Nothing.
            itemlist = getcookie(StringTable.GetString(125495))
            OpenDataReader(StringTable.GetString(125516) & FormatSqlText(itemlist) & StringTable.GetString(24349))
            If CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)) Then
                idlist = ReadData(StringTable.GetString(8928))
            Else
                CloseData()
                bindcategoryitems = Nothing
                Exit Function
            End If
            CloseData()
            sqlstr = StringTable.GetString(125591) & idlist & StringTable.GetString(126653) & FirstLimitMax & StringTable.GetString(122302) & roworderqs
            sqlstr2 = StringTable.GetString(126734) & idlist & StringTable.GetString(126653) & FirstLimitMax & StringTable.GetString(24408)
        ElseIf fcatid = StringTable.GetString(121265) Then
            discgroups = getcookie(StringTable.GetString(9839))
            Dim checkedids As Object = checksqlN(discgroups)
            ' A missing or non-numeric cookie becomes "0", so the lookup always receives a number.
            ' When no row matches, the method returns Nothing just as the previous branch does.
            If Not IsNumeric(discgroups) Then discgroups = "0"
            OpenDataReader(StringTable.GetString(120497) & discgroups)
            If CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)) Then
                idlist = ReadData(StringTable.GetString(8928))
            Else
                CloseData()
                bindcategoryitems = Nothing
                Exit Function
            End If
            CloseData()
            sqlstr = StringTable.GetString(125591) & idlist & StringTable.GetString(126653) & FirstLimitMax & StringTable.GetString(122302) & roworderqs
            sqlstr2 = StringTable.GetString(126734) & idlist & StringTable.GetString(126653) & FirstLimitMax & StringTable.GetString(24408)
        Else
            ' This setting is the same one that makes each row use getdemoimage further down. When
            ' it is on, a category id is ignored and the general listing is queried instead.
            If getWebConfigSetting(StringTable.GetString(469)) = StringTable.GetString(486) Then
                sqlstr = StringTable.GetString(124539) & FirstLimitMax & StringTable.GetString(122302) & roworderqs
                sqlstr2 = StringTable.GetString(125359) & FirstLimitMax & StringTable.GetString(24408)
            Else
                sqlstr = StringTable.GetString(126998) & fcatid & StringTable.GetString(127876) & FirstLimitMax & StringTable.GetString(122302) & roworderqs
                sqlstr2 = StringTable.GetString(127955) & fcatid & StringTable.GetString(127876) & FirstLimitMax & StringTable.GetString(24408)
            End If
        End If

        'Item ID
        Dim itemid As String
        ' The page number arrives as a request value. Non-numeric input, or input containing
        ' either of the two separator strings used in combined item URLs, is replaced with a fixed
        ' string-table value before conversion.
        itemid = getrequest(StringTable.GetString(128149))
        If Not IsNumeric(itemid) Then itemid = StringTable.GetString(29362)
        'Check for special combined url with items belonging to more than 1 group
        If InStr(itemid, StringTable.GetString(9823)) > 0 Or InStr(itemid, StringTable.GetString(24834)) > 0 Then itemid = StringTable.GetString(29362)
        If itemid = "" Then
            currpage = 1
        Else
            ' Values below 1 are clamped, so "0" or "-3" both show page 1. The value has passed
            ' IsNumeric, but a fractional or very large number can still make Convert.ToInt32
            ' round or throw.
            currpage = Convert.ToInt32(itemid)
            If currpage < 1 Then currpage = 1
        End If

        ' recordcount keeps the total from the count query for other code to read. noItems also
        ' feeds the page-count calculation after the columns are added.
        noItems = getScalar(sqlstr2)
        recordcount = noItems
        ' The page query needs an upper row limit of currpage * fpagesize. Depending on dbtype,
        ' that limit is either appended to sqlstr or swapped in for a placeholder inside it. For
        ' page 3 of 20 the limit is 60 rows. FillDataSetPaged then starts at row 40 and takes 20,
        ' i.e. rows 41 to 60.
        If MasterFunctions.dbtype = StringTable.GetString(21842) Then
            sqlstr = sqlstr & StringTable.GetString(100830) & currpage * fpagesize & ""
        Else
            pagingstr2 = StringTable.GetString(8825) & currpage * fpagesize & StringTable.GetString(20465)
            sqlstr = Replace(sqlstr, StringTable.GetString(21650), pagingstr2)
        End If
        Dim ds As New DataSet()
        startat = (currpage - 1) * fpagesize
        FillDataSetPaged(ds, sqlstr, StringTable.GetString(128158), startat, fpagesize)

        '***data grid***
        'Build the view
        Dim myDataColumn As DataColumn
        ' Sixteen display columns are added to the filled table before the loop writes to them,
        ' because assigning to a column that does not exist would throw. All but one share the
        ' same type; the 107207 column gets its own type and is set to 0 on every row.
        myDataColumn = New DataColumn(StringTable.GetString(107077), Type.GetType(StringTable.GetString(21615)))
        ds.Tables(0).Columns.Add(myDataColumn)
        myDataColumn = New DataColumn(StringTable.GetString(107096), Type.GetType(StringTable.GetString(21615)))
        ds.Tables(0).Columns.Add(myDataColumn)
        myDataColumn = New DataColumn(StringTable.GetString(107115), Type.GetType(StringTable.GetString(21615)))
        ds.Tables(0).Columns.Add(myDataColumn)
        myDataColumn = New DataColumn(StringTable.GetString(107136), Type.GetType(StringTable.GetString(21615)))
        ds.Tables(0).Columns.Add(myDataColumn)
        myDataColumn = New DataColumn(StringTable.GetString(107157), Type.GetType(StringTable.GetString(21615)))
        ds.Tables(0).Columns.Add(myDataColumn)
        myDataColumn = New DataColumn(StringTable.GetString(107182), Type.GetType(StringTable.GetString(21615)))
        ds.Tables(0).Columns.Add(myDataColumn)
        myDataColumn = New DataColumn(StringTable.GetString(107207), Type.GetType(StringTable.GetString(107226)))
        ds.Tables(0).Columns.Add(myDataColumn)
        myDataColumn = New DataColumn(StringTable.GetString(85433), Type.GetType(StringTable.GetString(21615)))
        ds.Tables(0).Columns.Add(myDataColumn)
        myDataColumn = New DataColumn(StringTable.GetString(107253), Type.GetType(StringTable.GetString(21615)))
        ds.Tables(0).Columns.Add(myDataColumn)
        myDataColumn = New DataColumn(StringTable.GetString(128185), Type.GetType(StringTable.GetString(21615)))
        ds.Tables(0).Columns.Add(myDataColumn)
        myDataColumn = New DataColumn(StringTable.GetString(128212), Type.GetType(StringTable.GetString(21615)))
        ds.Tables(0).Columns.Add(myDataColumn)
        myDataColumn = New DataColumn(StringTable.GetString(128241), Type.GetType(StringTable.GetString(21615)))
        ds.Tables(0).Columns.Add(myDataColumn)
        myDataColumn = New DataColumn(StringTable.GetString(128264), Type.GetType(StringTable.GetString(21615)))
        ds.Tables(0).Columns.Add(myDataColumn)
        myDataColumn = New DataColumn(StringTable.GetString(128293), Type.GetType(StringTable.GetString(21615)))
        ds.Tables(0).Columns.Add(myDataColumn)
        myDataColumn = New DataColumn(StringTable.GetString(128316), Type.GetType(StringTable.GetString(21615)))
        ds.Tables(0).Columns.Add(myDataColumn)
        myDataColumn = New DataColumn(StringTable.GetString(128345), Type.GetType(StringTable.GetString(21615)))
        ds.Tables(0).Columns.Add(myDataColumn)
        ' minpriceS holds the page count, rounded up. For example, 45 items at 20 per page gives
        ' 2.25, Int gives 2, so the count becomes 3; 40 items gives exactly 2 and is kept. Zero
        ' items gives 0, which later suppresses the pager.
        minpriceS = noItems / fpagesize
        If minpriceS > Int(noItems / fpagesize) Then minpriceS = Int(noItems / fpagesize) + 1
        For i = 0 To ds.Tables(0).Rows.Count - 1
            'put price information in here
            ds.Tables(0).Rows(i)(StringTable.GetString(107207)) = 0
            ' The item URL is built from the row's raw id and name columns. This must happen
            ' before those columns are HTML-encoded in place later in the loop.
            replstr = getitemurl(CInt(checkNullN(ds.Tables(0).Rows(i)(StringTable.GetString(128368)))), checkNull(ds.Tables(0).Rows(i)(StringTable.GetString(22694))), checkNull(ds.Tables(0).Rows(i)(StringTable.GetString(107272))))
            ' The suffix depends on whether replstr already contains the 66880 string. If it does,
            ' a different fragment is appended, so that string is not added twice.
            If InStr(replstr, StringTable.GetString(66880)) > 0 Then
                itemurl = replstr & StringTable.GetString(24843)
            Else
                itemurl = replstr & StringTable.GetString(66880)
            End If
            ' For the two fcatid values tied to idlist, the name link goes through itemurl plus
            ' two row fields and idlist. All other listings link straight to replstr. The name
            ' text is encoded here, separately from the in-place encoding further down.
            If fcatid = StringTable.GetString(121262) Or fcatid = StringTable.GetString(121265) Then
                ds.Tables(0).Rows(i)(StringTable.GetString(85433)) = StringTable.GetString(63479) & itemurl & StringTable.GetString(119693) & ds.Tables(0).Rows(i)(StringTable.GetString(128379)) & StringTable.GetString(109790) & ds.Tables(0).Rows(i)(StringTable.GetString(128394)) & StringTable.GetString(128413) & idlist & """"c & StringTable.GetString(22151) & dohtmlencode(ds.Tables(0).Rows(i)(StringTable.GetString(22694))) & StringTable.GetString(63308)
            Else
                ds.Tables(0).Rows(i)(StringTable.GetString(85433)) = StringTable.GetString(63479) & replstr & StringTable.GetString(6448) & dohtmlencode(ds.Tables(0).Rows(i)(StringTable.GetString(22694))) & StringTable.GetString(63308)
            End If
            ' Demo mode replaces every row's image with getdemoimage. A link whose lowercase form
            ' contains the 107287 string is used as it is; anything else is treated as relative
            ' and prefixed with pdimagesurl.
            imageLink = checkNull(ds.Tables(0).Rows(i)(StringTable.GetString(31207)))
            If getWebConfigSetting(StringTable.GetString(469)) = StringTable.GetString(486) Then
                imageLink = getdemoimage()
            End If
            If InStr(LCase(imageLink), StringTable.GetString(107287)) <> 0 Then
                itemimage = imageLink
            Else
                itemimage = pdimagesurl + imageLink
            End If
            ' The emptiness test uses imageLink, not itemimage, so a blank database value gets the
            ' pdimgurl placeholder even though the prefix was already applied. Both the list image
            ' and the grid image are always set, each with its own width and height settings.
            If imageLink <> "" Then
                If fcatid = StringTable.GetString(121262) Or fcatid = StringTable.GetString(121265) Then
                    ds.Tables(0).Rows(i)(StringTable.GetString(107253)) = StringTable.GetString(63479) & itemurl & StringTable.GetString(119693) & ds.Tables(0).Rows(i)(StringTable.GetString(128379)) & StringTable.GetString(109790) & ds.Tables(0).Rows(i)(StringTable.GetString(128394)) & StringTable.GetString(128413) & idlist & """"c & StringTable.GetString(22151) & StringTable.GetString(128452) & itemimage & StringTable.GetString(128473) & """"c & dohtmlencode(ds.Tables(0).Rows(i)(StringTable.GetString(22694))) & """"c & StringTable.GetString(128486) & listimgwidth & StringTable.GetString(20465) & listimgheight & StringTable.GetString(128525) & StringTable.GetString(63308)
                    ds.Tables(0).Rows(i)(StringTable.GetString(128185)) = StringTable.GetString(63479) & itemurl & StringTable.GetString(119693) & ds.Tables(0).Rows(i)(StringTable.GetString(128379)) & StringTable.GetString(109790) & ds.Tables(0).Rows(i)(StringTable.GetString(128394)) & StringTable.GetString(128413) & idlist & """"c & StringTable.GetString(22151) & StringTable.GetString(128452) & itemimage & StringTable.GetString(128473) & """"c & dohtmlencode(ds.Tables(0).Rows(i)(StringTable.GetString(22694))) & """"c & StringTable.GetString(128486) & gridimgwidth & StringTable.GetString(20465) & gridimgheight & StringTable.GetString(128525) & StringTable.GetString(63308)
                Else
                    ds.Tables(0).Rows(i)(StringTable.GetString(107253)) = StringTable.GetString(63479) & replstr & StringTable.GetString(6704) & itemimage & StringTable.GetString(86136) & dohtmlencode(ds.Tables(0).Rows(i)(StringTable.GetString(22694))) & StringTable.GetString(128530) & listimgwidth & StringTable.GetString(20465) & listimgheight & StringTable.GetString(119549)
                    ds.Tables(0).Rows(i)(StringTable.GetString(128185)) = StringTable.GetString(63479) & replstr & StringTable.GetString(6704) & itemimage & StringTable.GetString(86136) & dohtmlencode(ds.Tables(0).Rows(i)(StringTable.GetString(22694))) & StringTable.GetString(128530) & gridimgwidth & StringTable.GetString(20465) & gridimgheight & StringTable.GetString(119549)
                End If
            Else
                ds.Tables(0).Rows(i)(StringTable.GetString(107253)) = StringTable.GetString(107362) & pdimgurl & StringTable.GetString(128571)
                ds.Tables(0).Rows(i)(StringTable.GetString(128185)) = StringTable.GetString(107362) & pdimgurl & StringTable.GetString(128571)
            End If
            ' Price columns are chosen per row. When the row's flag equals 486 and custpricelevel
            ' matches one of two levels, that level's intro, sale and regular price columns are
            ' read. Otherwise, including when the flag is off, the default three columns are used.
            pricedescS = checkNull(ds.Tables(0).Rows(i)(StringTable.GetString(107446)))
            If pricedescS = StringTable.GetString(486) And custpricelevel = StringTable.GetString(29362) Then
                saleintroS = checkNull(ds.Tables(0).Rows(i)(StringTable.GetString(107465)))
                tmpsaleprice = checkNullN(ds.Tables(0).Rows(i)(StringTable.GetString(107480)))
                tmpmyprice = checkNullN(ds.Tables(0).Rows(i)(StringTable.GetString(107501)))
            ElseIf pricedescS = StringTable.GetString(486) And custpricelevel = StringTable.GetString(29365) Then
                saleintroS = checkNull(ds.Tables(0).Rows(i)(StringTable.GetString(107514)))
                tmpsaleprice = checkNullN(ds.Tables(0).Rows(i)(StringTable.GetString(107529)))
                tmpmyprice = checkNullN(ds.Tables(0).Rows(i)(StringTable.GetString(107550)))
            Else
                saleintroS = checkNull(ds.Tables(0).Rows(i)(StringTable.GetString(31321)))
                tmpsaleprice = checkNullN(ds.Tables(0).Rows(i)(StringTable.GetString(31302)))
                tmpmyprice = checkNullN(ds.Tables(0).Rows(i)(StringTable.GetString(31276)))
            End If

            ' custpricedisc is a percentage, and each price is reduced by the rounded discount
            ' amount. For example, 19.99 at 10 gives a discount of 1.999, which rounds to 2.00,
            ' leaving 17.99. Math.Round here uses the .NET default of rounding halves to even.
            If custpricedisc > 0 Then
                tmpmyprice = tmpmyprice - Math.Round(tmpmyprice * (custpricedisc * 0.01), 2)
                tmpsaleprice = tmpsaleprice - Math.Round(tmpsaleprice * (custpricedisc * 0.01), 2)
            End If

            ' When saleintroS equals 491, the price cell shows both the regular and the discounted
            ' sale price. Otherwise it shows only the regular price.
            If saleintroS = StringTable.GetString(491) Then
                ds.Tables(0).Rows(i)(StringTable.GetString(107077)) = StringTable.GetString(107563) & showcurr(CStr(tmpmyprice)) & StringTable.GetString(107580) & showcurr(CStr(tmpsaleprice))
            Else
                ds.Tables(0).Rows(i)(StringTable.GetString(107077)) = showcurr(CStr(tmpmyprice))
            End If
            ' These three columns are HTML-encoded in place, and only after the URL and link
            ' building above has read them raw. Moving this earlier would put encoded text into
            ' getitemurl and double-encode the name link.
            ds.Tables(0).Rows(i)(StringTable.GetString(31168)) = dohtmlencode(ds.Tables(0).Rows(i)(StringTable.GetString(31168)))
            ds.Tables(0).Rows(i)(StringTable.GetString(22694)) = dohtmlencode(ds.Tables(0).Rows(i)(StringTable.GetString(22694)))
            ds.Tables(0).Rows(i)(StringTable.GetString(29781)) = dohtmlencode(ds.Tables(0).Rows(i)(StringTable.GetString(29781)))

            ' btnbuy starts at the value that allows a buy button. Only the out-of-stock check
            ' below can change it. Stock logic is skipped when neither showoos nor stopoos is on,
            ' when the row's exempt flag equals 486, or when the stock column is DBNull.
            btnbuy = StringTable.GetString(491)
            If (showoos = StringTable.GetString(486) Or stopoos = StringTable.GetString(486)) And checkNull(ds.Tables(0).Rows(i)(StringTable.GetString(107613))) <> StringTable.GetString(486) Then
                If Not IsDBNull(ds.Tables(0).Rows(i)(StringTable.GetString(31334))) Then
                    ' At or below oosthresh, the stock cell gets the out-of-stock message if
                    ' showoos is on, and the buy button is suppressed if stopoos is on. Above the
                    ' threshold, showoos shows a message with the placeholder replaced by the
                    ' count, e.g. stock 7 becomes "7" in the text.
                    If ds.Tables(0).Rows(i)(StringTable.GetString(31334)) <= oosthresh Then
                        If showoos = StringTable.GetString(486) Then
                            ds.Tables(0).Rows(i)(StringTable.GetString(107182)) = geterrtext(StringTable.GetString(107628))
                        End If
                        If stopoos = StringTable.GetString(486) Then
                            btnbuy = StringTable.GetString(2096)
                        End If
                    Else
                        If showoos = StringTable.GetString(486) Then
                            errtext = "" & geterrtext(StringTable.GetString(107639))
                            errtext = Replace(errtext, StringTable.GetString(63464), CStr(checkNullN(ds.Tables(0).Rows(i)(StringTable.GetString(31334)))))
                            ds.Tables(0).Rows(i)(StringTable.GetString(107182)) = errtext
                        End If
                    End If
                End If
            End If
            ' The buy button target depends on the listing: one fcatid value builds a secure-base
            ' URL from two row fields, and every other listing builds it from the item id and
            ' another row column.
            If btnbuy = StringTable.GetString(491) Then
                If fcatid = StringTable.GetString(121262) Then
                    ds.Tables(0).Rows(i)(StringTable.GetString(107096)) = getButton(StringTable.GetString(107650), "", (_secureBaseUrl & StringTable.GetString(128598) & ds.Tables(0).Rows(i)(StringTable.GetString(128394)) & StringTable.GetString(128679) & ds.Tables(0).Rows(i)(StringTable.GetString(128368))), "")
                Else
                    ds.Tables(0).Rows(i)(StringTable.GetString(107096)) = getButton(StringTable.GetString(107650), "", (StringTable.GetString(107663) & ds.Tables(0).Rows(i)(StringTable.GetString(128368)) & StringTable.GetString(107704) & ds.Tables(0).Rows(i)(StringTable.GetString(31341)) & StringTable.GetString(107711)), "")
                End If
            End If

            If fcatid = StringTable.GetString(121262) Then
                ds.Tables(0).Rows(i)(StringTable.GetString(107115)) = getButton(StringTable.GetString(107718), "", (itemurl & StringTable.GetString(119693) & ds.Tables(0).Rows(i)(StringTable.GetString(128379)) & StringTable.GetString(109790) & ds.Tables(0).Rows(i)(StringTable.GetString(128394)) & StringTable.GetString(128413) & idlist), "")
            Else
                ds.Tables(0).Rows(i)(StringTable.GetString(107115)) = getButton(StringTable.GetString(107718), "", replstr, "")
            End If

            ' For this fcatid the general buttons are replaced: two extra buttons are set, the buy
            ' button is rebuilt against _secureBaseUrl (still only when btnbuy allows it), and the
            ' 107115 button is cleared.
            If fcatid = StringTable.GetString(121265) Then
                ds.Tables(0).Rows(i)(StringTable.GetString(107136)) = getButton(StringTable.GetString(119603), "", (itemurl & StringTable.GetString(119693) & ds.Tables(0).Rows(i)(StringTable.GetString(128379)) & StringTable.GetString(109790) & ds.Tables(0).Rows(i)(StringTable.GetString(128394)) & StringTable.GetString(128696) & idlist), "")
                ds.Tables(0).Rows(i)(StringTable.GetString(107157)) = getButton(StringTable.GetString(119702), "", (_baseUrl & StringTable.GetString(128735) & ds.Tables(0).Rows(i)(StringTable.GetString(128394))), "")
                If btnbuy = StringTable.GetString(491) Then
                    ds.Tables(0).Rows(i)(StringTable.GetString(107096)) = getButton(StringTable.GetString(128802), "", (_secureBaseUrl & StringTable.GetString(128817) & ds.Tables(0).Rows(i)(StringTable.GetString(128368)) & StringTable.GetString(128896) & ds.Tables(0).Rows(i)(StringTable.GetString(128394))), "")
                End If
                ds.Tables(0).Rows(i)(StringTable.GetString(107115)) = ""
            End If

            ' Rows whose 107731 flag equals 486 lose both price and buy button. This runs after
            ' every button assignment above, so it also overrides the rebuilt buy button from the
            ' previous block.
            If checkNull(ds.Tables(0).Rows(i)(StringTable.GetString(107731))) = StringTable.GetString(486) Then
                ds.Tables(0).Rows(i)(StringTable.GetString(107077)) = ""
                ds.Tables(0).Rows(i)(StringTable.GetString(107096)) = ""
            End If

            ' Each of the three custom fields shows only when cfconfig contains its marker and the
            ' row value is non-empty. In that case a label from getsystext and the encoded value
            ' are written. Otherwise only the value column is cleared, and the label column keeps
            ' its default.
            If InStr(cfconfig, StringTable.GetString(26062)) > 0 And ds.Tables(0).Rows(i)(StringTable.GetString(128915)) & "" <> "" Then
                ds.Tables(0).Rows(i)(StringTable.GetString(128212)) = StringTable.GetString(20878) & getsystext(StringTable.GetString(62180)) & StringTable.GetString(20465)
                ds.Tables(0).Rows(i)(StringTable.GetString(128241)) = dohtmlencode(ds.Tables(0).Rows(i)(StringTable.GetString(128915)))
            Else
                ds.Tables(0).Rows(i)(StringTable.GetString(128241)) = ""
            End If
            If InStr(cfconfig, StringTable.GetString(29373)) > 0 And ds.Tables(0).Rows(i)(StringTable.GetString(128930)) & "" <> "" Then
                ds.Tables(0).Rows(i)(StringTable.GetString(128264)) = StringTable.GetString(20878) & getsystext(StringTable.GetString(62242)) & StringTable.GetString(20465)
                ds.Tables(0).Rows(i)(StringTable.GetString(128293)) = dohtmlencode(ds.Tables(0).Rows(i)(StringTable.GetString(128930)))
            Else
                ds.Tables(0).Rows(i)(StringTable.GetString(128293)) = ""
            End If
            If InStr(cfconfig, StringTable.GetString(21642)) > 0 And ds.Tables(0).Rows(i)(StringTable.GetString(128945)) & "" <> "" Then
                ds.Tables(0).Rows(i)(StringTable.GetString(128316)) = StringTable.GetString(20878) & getsystext(StringTable.GetString(62304)) & StringTable.GetString(20465)
                ds.Tables(0).Rows(i)(StringTable.GetString(128345)) = dohtmlencode(ds.Tables(0).Rows(i)(StringTable.GetString(128945)))
            Else
                ds.Tables(0).Rows(i)(StringTable.GetString(128345)) = ""
            End If
            ' These marker checks run last in the loop, so a column hidden by itembuf is
            ' overwritten with the same 51344 string regardless of what was built for it above.
            ' The image marker clears both the list image and the grid image.
            If InStr(itembuf, StringTable.GetString(78906)) = 0 Then
                ds.Tables(0).Rows(i)(StringTable.GetString(107253)) = StringTable.GetString(51344)
                ds.Tables(0).Rows(i)(StringTable.GetString(128185)) = StringTable.GetString(51344)
            End If
            If InStr(itembuf, StringTable.GetString(107750)) = 0 Then
                ds.Tables(0).Rows(i)(StringTable.GetString(29781)) = StringTable.GetString(51344)
            End If
            If InStr(itembuf, StringTable.GetString(107755)) = 0 Then
                ds.Tables(0).Rows(i)(StringTable.GetString(107096)) = StringTable.GetString(51344)
            End If
            If InStr(itembuf, StringTable.GetString(107760)) = 0 Then
                ds.Tables(0).Rows(i)(StringTable.GetString(107115)) = StringTable.GetString(51344)
            End If
            If InStr(itembuf, StringTable.GetString(107765)) = 0 Then
                ds.Tables(0).Rows(i)(StringTable.GetString(31168)) = StringTable.GetString(51344)
            End If
            If InStr(itembuf, StringTable.GetString(107770)) = 0 Then
                ds.Tables(0).Rows(i)(StringTable.GetString(107077)) = StringTable.GetString(51344)
            End If
            If InStr(itembuf, StringTable.GetString(107775)) = 0 Then
                ds.Tables(0).Rows(i)(StringTable.GetString(107182)) = StringTable.GetString(51344)
            End If
            If InStr(itembuf, StringTable.GetString(107780)) = 0 Then
                ds.Tables(0).Rows(i)(StringTable.GetString(85433)) = StringTable.GetString(51344)
            End If
        Next i

        'hide the sort by columns if not used...
        If InStr(itembuf, StringTable.GetString(78906)) = 0 Then
            ' When the image or 107765 column is hidden, its width is moved onto colwidth2 so the
            ' total stays the same. For example, colwidth1 = 10 and colwidth2 = 50 become 0 and
            ' 60.
            colwidth2 = colwidth2 + colwidth1
            colwidth1 = 0
        End If
        If InStr(itembuf, StringTable.GetString(107765)) = 0 Then
            colwidth2 = colwidth2 + colwidth3
            colwidth3 = 0
        End If
        ' The view is taken from the table looked up by the name passed to FillDataSetPaged, while
        ' the loop above addressed it as ds.Tables(0).
        Dim myDataview As DataView = ds.Tables(StringTable.GetString(128158)).DefaultView
        Dim pageindex As Integer = 1
        Dim replstraddlinks As String = ""
        Dim replstr1 As String
        Dim replstrtext As String
        Dim replstr2link As String
        Dim go_to As Integer
        Dim firstpage As Integer
        Dim coutn As Integer
        ' Pager HTML is built only when there is more than one page. For zero items or a single
        ' page, paginglinks is set to empty.
        If minpriceS > 1 Then
            'Constructs the Next & Prev Links
            replstr1 = ""
            ' Every link below follows the same pattern. Search listings carry two request values,
            ' URL-encoded. Listings for the two idlist-based fcatid values, and plain categories
            ' without URL rewriting, carry fcatid and the page. The 29396 listing and rewritten
            ' shop URLs carry only the page number.
            If currpage <> 1 Then
                If fcatid = StringTable.GetString(78862) Then
                    replstr2link = StringTable.GetString(128960) & (currpage - 1) & StringTable.GetString(128973) & HttpContext.Current.Server.UrlEncode(getrequest(StringTable.GetString(95128))) & StringTable.GetString(128990) & HttpContext.Current.Server.UrlEncode(getrequest(StringTable.GetString(129007)))
                ElseIf fcatid = StringTable.GetString(121262) Or fcatid = StringTable.GetString(121265) Then
                    replstr2link = StringTable.GetString(129020) & fcatid & StringTable.GetString(129041) & (currpage - 1)
                ElseIf fcatid = StringTable.GetString(29396) Then
                    replstr2link = StringTable.GetString(128960) & (currpage - 1)
                ElseIf urlrewriteon <> "" And shoprewriteSql <> "" Then
                    replstr2link = StringTable.GetString(128960) & (currpage - 1)
                Else
                    replstr2link = StringTable.GetString(129054) & fcatid & StringTable.GetString(129041) & (currpage - 1)
                End If
                replstr1 = getButton(StringTable.GetString(129069), "", replstr2link, "")
            End If
            'Contstructs the Number Links
            go_to = CInt(minpriceS)
            If go_to - currpage > 19 Then go_to = currpage + 19
            firstpage = 1

            For coutn = 1 To go_to
                If coutn = currpage Then
                    replstraddlinks = replstraddlinks & StringTable.GetString(129084) & coutn
                ElseIf fcatid = StringTable.GetString(78862) Then
                    replstraddlinks = replstraddlinks & StringTable.GetString(129097) & coutn & StringTable.GetString(128973) & HttpContext.Current.Server.UrlEncode(getrequest(StringTable.GetString(95128))) & StringTable.GetString(128990) & HttpContext.Current.Server.UrlEncode(getrequest(StringTable.GetString(129007))) & StringTable.GetString(6448) & coutn & StringTable.GetString(63308)
                ElseIf fcatid = StringTable.GetString(121262) Or fcatid = StringTable.GetString(121265) Then
                    replstraddlinks = replstraddlinks & StringTable.GetString(129142) & fcatid & StringTable.GetString(129041) & coutn & StringTable.GetString(6448) & coutn & StringTable.GetString(63308)
                ElseIf fcatid = StringTable.GetString(29396) Then
                    replstraddlinks = replstraddlinks & StringTable.GetString(129097) & coutn & StringTable.GetString(6448) & coutn & StringTable.GetString(63308)
                ElseIf urlrewriteon <> "" And shoprewriteSql <> "" Then
                    replstraddlinks = replstraddlinks & StringTable.GetString(129097) & coutn & StringTable.GetString(6448) & coutn & StringTable.GetString(63308)
                Else
                    replstraddlinks = replstraddlinks & StringTable.GetString(129195) & fcatid & StringTable.GetString(129041) & coutn & StringTable.GetString(6448) & coutn & StringTable.GetString(63308)
                End If
            Next

            'Constructs the right arrow
            replstrtext = ""
            ' The next button appears whenever currpage differs from the page count. On page 3 of
            ' 3 it is left out.
            If currpage <> minpriceS Then
                If fcatid = StringTable.GetString(78862) Then
                    replstr2link = StringTable.GetString(128960) & (currpage + 1) & StringTable.GetString(128973) & HttpContext.Current.Server.UrlEncode(getrequest(StringTable.GetString(95128))) & StringTable.GetString(128990) & HttpContext.Current.Server.UrlEncode(getrequest(StringTable.GetString(129007)))
                ElseIf fcatid = StringTable.GetString(121262) Or fcatid = StringTable.GetString(121265) Then
                    replstr2link = StringTable.GetString(129020) & fcatid & StringTable.GetString(129041) & (currpage + 1)
                ElseIf fcatid = StringTable.GetString(29396) Then
                    replstr2link = StringTable.GetString(128960) & (currpage + 1)
                ElseIf urlrewriteon <> "" And shoprewriteSql <> "" Then
                    replstr2link = StringTable.GetString(128960) & (currpage + 1)
                Else
                    replstr2link = StringTable.GetString(129054) & fcatid & StringTable.GetString(129041) & (currpage + 1)
                End If
                replstrtext = getButton(StringTable.GetString(129242), "", replstr2link, "")
            End If
            ' The final pager is assembled in this order: the previous and next buttons, then a
            ' label from getsystext, then the number links. Either button may be an empty string.
            paginglinks = StringTable.GetString(129257) & replstr1 & replstrtext & StringTable.GetString(129308) & getsystext(StringTable.GetString(129325)) & replstraddlinks & StringTable.GetString(5944)
        Else
            paginglinks = ""
        End If
        Return myDataview
    End Function
End Class
End Namespace
