' Builds the HTML for one option category of an item and adds the prices of the chosen options to
' a running subtotal. It may first load a stored set of chosen options and quantities into a
' DataSet. It then streams the category's option rows through a data reader that OpenDataReader
' opens and CloseData ends. For each row it hides out-of-stock options, works out the price and
' display text, decides whether the option is selected, and appends markup in one of five layouts
' chosen by opttype. Along the way it uses class-level state: it appends client-side validation
' script to verifyoptjavahtml, adds to pdoptsubtotal, and reads custpricelevel, custpricedisc,
' stopoos and oosthresh. Option Strict Off lets the late-bound CallByName call and the implicit
' string-to-number conversions below compile.
Option Strict Off

Imports System.Web.UI
Imports System.Web
Imports App.Resources

Namespace VelriTro

    Partial Public Class AlbeToFunctions
        Inherits System.Web.UI.Page

        ''' <summary>
        ''' Returns the markup string. optcatid goes through checksqlN into the reader query,
        ''' opttype (0 to 4) picks the layout, optisreq = 1 adds category-level validation, and
        ''' catcount is appended to field names so several categories can share a page.
        ''' </summary>
        Function getitemoptions(ByVal optcatid As String, _
                  ByVal opttype As Integer, _
                  ByVal optisreq As Integer, _
                  ByVal catcount As Integer) As String
            Dim displayas, checkstockaction As String
            Dim reci As Integer
            Dim checkoptionstock, checkoptionid As String
            Dim relationqty As Double
            Dim lastindex As Integer
            Dim arr As Array
            Dim calcprice, itemqty, childthreshold As Double
            Dim ds As New DataSet
            Dim itemoptionpricelevel, itemoptionid As String
            Dim qty As Double
            Dim pdoptionid, incvat As Integer
            Dim sactualtxt As String
            Dim itempriceexclpreqty As Double
            Dim itemdisplaytext As String
            Dim custprice, totaloptionprice, optqty, itempriceinclpreqty As Double
            Dim optandq, oosaction, optinfo As String
            Dim cratio As Double
            Dim num As Integer
            Dim optionselected, optstocktxt As String
            Dim usepricefield, totalitempriceincl As Double
            Dim checkedattr As String
            Dim optionhtml As String = ""
            checkoptionstock = ""
            Dim onsale As Double
            Dim oldoptionval As String
            Dim optionqtyentered As String = ""
            Dim crperv, maxqty, optinforeq, itempricedisc As Double
            Dim i, rowindex As Integer
            Dim optioninfotext As String
            ' Only selected options add to this total, and it is added to pdoptsubtotal once,
            ' after the loop.
            totaloptionprice = 0
            ' The stored-selection DataSet is loaded only when this request value passes checkInt;
            ' otherwise checkoptionstock stays empty and the dataset override inside the loop is
            ' skipped.
            checkoptionid = getrequest(StringTable.GetString(140927))

            If checkInt(checkoptionid) = True Then
                ' The three branches differ in where checkstockaction comes from (a request value,
                ' a cookie, or a request value) and in the query prefix. checkstockaction goes
                ' through FormatSqlText, while checkoptionid is appended after the checkInt test.
                If getrequest(StringTable.GetString(140948)) = StringTable.GetString(140959) Then
                    checkstockaction = getrequest(StringTable.GetString(108890))
                    optandq = StringTable.GetString(147040) & FormatSqlText(checkstockaction) & _
                                    StringTable.GetString(111603) & checkoptionid
                ElseIf getrequest(StringTable.GetString(140948)) = StringTable.GetString(141093) Then
                    checkstockaction = getcookie(StringTable.GetString(9839))
                    optandq = StringTable.GetString(147040) & FormatSqlText(checkstockaction) & _
                                    StringTable.GetString(111603) & checkoptionid
                Else
                    checkstockaction = getrequest(StringTable.GetString(108890))
                    optandq = StringTable.GetString(112741) & FormatSqlText(checkstockaction) & _
                                    StringTable.GetString(111603) & checkoptionid
                End If
                ' This flag makes the loop take selection and quantities from ds instead of from
                ' the request or the row defaults.
                checkoptionstock = StringTable.GetString(1408)

                Call FillDataSet(ds, optandq, StringTable.GetString(147121))
                ' num stays 0 when no dataset was loaded, and the row scan is guarded by
                ' checkoptionstock anyway.
                num = ds.Tables(0).Rows.Count
            End If

            ' Layout 0 opens a wrapper element before the rows, named with catcount, and closes it
            ' after the loop.
            If opttype = 0 Then
                optionhtml = optionhtml & StringTable.GetString(147144) & catcount & StringTable.GetString(147223) & _
                         catcount & StringTable.GetString(6448)
            End If


            ' Required categories add script: layout 0 gets one fragment, while layouts 1 and 2
            ' share another. Layouts 3 and 4 get no category-level check here, although layout 3
            ' adds per-option script inside the loop.
            If optisreq = 1 Then

                If opttype = 0 Then
                    optionhtml = optionhtml & StringTable.GetString(147252)
                    verifyoptjavahtml = verifyoptjavahtml & StringTable.GetString(147323) & catcount & StringTable.GetString(147386)

                End If

                If opttype = 1 Then
                    verifyoptjavahtml = verifyoptjavahtml & StringTable.GetString(147433) & catcount & StringTable.GetString(147386)

                End If
                If opttype = 2 Then

                    verifyoptjavahtml = verifyoptjavahtml & StringTable.GetString(147433) & catcount & StringTable.GetString(147386)
                End If

            End If

            reci = 1

            ' The query text includes optcatid after checksqlN, and rows are consumed by ReadData
            ' and ReadDataN2 until the loop ends.
            OpenDataReader(StringTable.GetString(147492) & checksqlN(optcatid) & StringTable.GetString(137882))

            ' The loop condition reads a property of ReadDataItem through late-bound CallByName,
            ' which needs Option Strict Off.
            Do While CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)
                itemoptionid = ReadData(StringTable.GetString(149074))
                optinfo = ""
                ' The same column later becomes incvat. When it is zero, stock and the
                ' out-of-stock action come from the row; otherwise stock comes from another column
                ' and the action from stopoos.
                If ReadDataN2(StringTable.GetString(149093)) = 0 Then
                    onsale = ReadDataN2(StringTable.GetString(149112))
                    oosaction = ReadData(StringTable.GetString(149135))
                Else
                    onsale = ReadDataN2(StringTable.GetString(149146))
                    oosaction = stopoos
                End If
                ' When the action equals the fixed value and stock is at or below oosthresh,
                ' itemoptionid is overwritten with a fixed value, which then decides the next test
                ' for this row. For example, with stock 0 and oosthresh 0 the overwrite happens.
                If oosaction = StringTable.GetString(486) And onsale <= oosthresh Then
                    itemoptionid = StringTable.GetString(2096)
                End If
                ' Only rows that pass this test are priced and rendered; the rest add nothing to
                ' the output or the total.
                If itemoptionid = StringTable.GetString(491) Or itemoptionid = "" Then
                    incvat = CInt(ReadDataN2(StringTable.GetString(149093)))
                    itemqty = ReadDataN2(StringTable.GetString(111182))
                    childthreshold = ReadDataN2(StringTable.GetString(111142))
                    calcprice = ReadDataN2(StringTable.GetString(31341))
                    qty = ReadDataN2(StringTable.GetString(111163))
                    usepricefield = ReadDataN2(StringTable.GetString(31520))
                    itempricedisc = ReadDataN2(StringTable.GetString(31539))
                    sactualtxt = ReadData(StringTable.GetString(85433))
                    displayas = ReadData(StringTable.GetString(107446))
                    ' The price columns are chosen by the display flag together with the
                    ' customer's price level. Two levels read level-specific columns, and anything
                    ' else falls back to the default columns.
                    If displayas = StringTable.GetString(486) And custpricelevel = StringTable.GetString(29362) Then
                        itemoptionpricelevel = ReadData(StringTable.GetString(107465))
                        itempriceexclpreqty = ReadDataN2(StringTable.GetString(107501))
                        itempriceinclpreqty = ReadDataN2(StringTable.GetString(107480))
                    ElseIf displayas = StringTable.GetString(486) And custpricelevel = StringTable.GetString(29365) Then
                        itemoptionpricelevel = ReadData(StringTable.GetString(107514))
                        itempriceexclpreqty = ReadDataN2(StringTable.GetString(107550))
                        itempriceinclpreqty = ReadDataN2(StringTable.GetString(107529))
                    Else
                        itemoptionpricelevel = ReadData(StringTable.GetString(31321))
                        itempriceexclpreqty = ReadDataN2(StringTable.GetString(111182))
                        itempriceinclpreqty = ReadDataN2(StringTable.GetString(111207))
                    End If
                    'adjust for customer sitewide discount
                    If custpricedisc > 0 Then
                        itempriceexclpreqty = itempriceexclpreqty - (Math.Round(itempriceexclpreqty * (custpricedisc * 0.01), 2))
                        itempriceinclpreqty = itempriceinclpreqty - (Math.Round(itempriceinclpreqty * (custpricedisc * 0.01), 2))

                    End If
                    ' When the level matches, the inclusive price is copied into
                    ' itempriceexclpreqty, so everything later that reads that variable uses the
                    ' inclusive price.
                    If itemoptionpricelevel = StringTable.GetString(491) Then
                        itempriceexclpreqty = itempriceinclpreqty
                    Else
                        itempriceexclpreqty = itempriceexclpreqty
                    End If
                    custprice = ReadDataN2(StringTable.GetString(111232))
                    cratio = ReadDataN2(StringTable.GetString(111249))
                    itemdisplaytext = ReadData(StringTable.GetString(111268))
                    pdoptionid = CInt(ReadDataN2(StringTable.GetString(108856)))
                    relationqty = ReadDataN2(StringTable.GetString(149163))
                    maxqty = ReadDataN2(StringTable.GetString(111306))
                    optinforeq = ReadDataN2(StringTable.GetString(111283))
                    ' Both branches set optqty to qty. They differ only in the text: when incvat
                    ' is 0 the display text is copied into optstocktxt, otherwise the display text
                    ' is replaced by sactualtxt.
                    If incvat = 0 Then
                        optqty = qty
                        optstocktxt = itemdisplaytext
                    Else
                        optqty = qty
                        itemdisplaytext = sactualtxt
                    End If

                    ' usepricefield sets both the price text and the unit price. With 1 the unit
                    ' price is custprice. With 2 it is custprice − 2·custprice, the negative, so 5
                    ' becomes −5 and selecting the option lowers the subtotal. With 3 there is no
                    ' price text and the unit price is 0. Any other value gives price × optqty,
                    ' and the text is added only when that product is nonzero; for example, 2.50 ×
                    ' 4 shows 10.00.
                    If usepricefield = 1 Then
                        itemdisplaytext = itemdisplaytext & StringTable.GetString(24382) & getsystext(StringTable.GetString(149184)) & _
                                    StringTable.GetString(20465) & showcurr(custprice * optqty) & StringTable.GetString(24408)
                        totalitempriceincl = custprice
                    ElseIf usepricefield = 2 Then
                        itemdisplaytext = itemdisplaytext & StringTable.GetString(24382) & getsystext(StringTable.GetString(149197)) & _
                                    StringTable.GetString(20465) & showcurr(custprice * optqty) & StringTable.GetString(24408)
                        totalitempriceincl = custprice - (custprice + custprice)
                    ElseIf usepricefield = 3 Then
                        itemdisplaytext = itemdisplaytext
                        totalitempriceincl = 0
                    Else
                        crperv = itempriceexclpreqty * optqty
                        If crperv = 0 Then
                            itemdisplaytext = itemdisplaytext

                        Else
                            itemdisplaytext = itemdisplaytext & StringTable.GetString(24382) & getsystext(StringTable.GetString(149184)) & _
                                    StringTable.GetString(20465) & showcurr(crperv) & StringTable.GetString(24408)

                        End If
                        totalitempriceincl = itempriceexclpreqty

                    End If
                    ' The earlier value is read from a field named with catcount. When the request
                    ' flag matches and the value contains the separator, one substring is
                    ' stripped, the value is split, and each part is compared through Int with
                    ' this option's id, so several options can be selected; parts 12 and 15 select
                    ' options 12 and 15. InStr returns a position, and under Option Strict Off any
                    ' nonzero position counts as true.
                    oldoptionval = getrequest(StringTable.GetString(109364) & catcount)
                    If getrequest(StringTable.GetString(25268)) = StringTable.GetString(149210) And InStr(oldoptionval, StringTable.GetString(24834)) Then
                        oldoptionval = Replace(oldoptionval, StringTable.GetString(20465), "")
                        arr = Split(oldoptionval, StringTable.GetString(24834))
                        lastindex = UBound(arr)
                        optionselected = ""
                        For i = 0 To lastindex
                            If Int(arr(i)) = pdoptionid Then
                                optionselected = StringTable.GetString(53136)
                            End If
                        Next
                    ElseIf getrequest(StringTable.GetString(25268)) = StringTable.GetString(149210) And IsNumeric(oldoptionval) Then
                        optionselected = ""
                        If IsNumeric(oldoptionval) Then
                            If Int(oldoptionval) = pdoptionid Then
                                optionselected = StringTable.GetString(53136)
                            End If
                        End If

                    ElseIf ReadDataN2(StringTable.GetString(31560)) = 1 Then
                        optionselected = StringTable.GetString(53136)
                    Else
                        optionselected = ""
                    End If
                    ' Layouts 3 and 4 read the entered text or amount from a request field named
                    ' with pdoptionid.
                    If opttype = 3 Or opttype = 4 Then
                        optionqtyentered = getrequest(StringTable.GetString(109744) & pdoptionid)
                    End If

                    ' A loaded dataset overrides everything above: the selection and the entered
                    ' value are cleared, then set again from rows whose option id matches,
                    ' skipping null ids. When several rows match, the last one wins.
                    If checkoptionstock = StringTable.GetString(1408) Then
                        optionselected = ""
                        optionqtyentered = ""
                        For rowindex = 0 To num - 1
                            If Not IsDBNull(ds.Tables(0).Rows(rowindex).Item(StringTable.GetString(108856))) Then
                                If Int(ds.Tables(0).Rows(rowindex).Item(StringTable.GetString(108856))) = pdoptionid Then
                                    optionselected = StringTable.GetString(53136)
                                    optionqtyentered = ds.Tables(0).Rows(rowindex).Item(StringTable.GetString(108820))
                                End If
                            End If
                        Next
                    End If
                    ' For a selected layout 4 option, the entered value itself becomes the unit
                    ' price through implicit conversion; "12.5" gives 12.5. A non-numeric entry
                    ' produces a message and a unit price of 0.
                    If opttype = 4 And optionselected = StringTable.GetString(53136) Then
                        If Not IsNumeric(optionqtyentered) Then
                            optinfo = itemdisplaytext & StringTable.GetString(149223)
                            totalitempriceincl = 0
                        Else
                            totalitempriceincl = optionqtyentered
                        End If
                    End If

                    ' Length checks run only when this request flag matches. Text shorter than
                    ' optinforeq, or empty, gets the minimum message, and text longer than maxqty
                    ' gets the maximum message, which overwrites the first because it runs later.
                    ' With a minimum of 3 and a maximum of 10, "ab" fails the minimum and 12
                    ' characters fail the maximum. When the inner condition fails, optinfo is
                    ' cleared, which also drops a layout 4 message.
                    If getrequest(StringTable.GetString(149270)) = StringTable.GetString(149281) Then
                        optioninfotext = optionqtyentered
                        If opttype = StringTable.GetString(25529) And optinforeq > 0 And optionselected = StringTable.GetString(53136) Then
                            If Len(optioninfotext) < optinforeq Or IsDBNull(optioninfotext) Or optioninfotext = "" Then
                                optinfo = optinforeq & StringTable.GetString(149284)
                            End If
                            If Len(optioninfotext) > maxqty Then
                                optinfo = maxqty & StringTable.GetString(149347)
                            End If
                        Else
                            optinfo = ""
                        End If

                    End If

                    ' opttype holds one value, so only one of the following layout blocks runs per
                    ' row. Layout 0 writes one entry inside the wrapper, with the selection marker
                    ' placed after the id.
                    If opttype = 0 Then
                        optionhtml = optionhtml & StringTable.GetString(149400) & pdoptionid & optionselected & _
                                            StringTable.GetString(22151) & itemdisplaytext & StringTable.GetString(60876)
                    End If
                    ' Layouts 1 and 2 differ only in the opening fragment; the checked attribute
                    ' mirrors optionselected.
                    If opttype = 1 Then
                        If optionselected = StringTable.GetString(53136) Then
                            checkedattr = StringTable.GetString(149429)
                        Else
                            checkedattr = ""
                        End If
                        optionhtml = optionhtml & StringTable.GetString(16666)
                        optionhtml = optionhtml & StringTable.GetString(149446) & pdoptionid & StringTable.GetString(147223) & _
                                        catcount & StringTable.GetString(24837) & checkedattr & StringTable.GetString(22151)

                        optionhtml = optionhtml & "&nbsp;" & itemdisplaytext & "</td><td>"
                        optionhtml = optionhtml & StringTable.GetString(5944)
                    End If

                    If opttype = 2 Then
                        If optionselected = StringTable.GetString(53136) Then
                            checkedattr = StringTable.GetString(149429)
                        Else
                            checkedattr = ""
                        End If
                        optionhtml = optionhtml & StringTable.GetString(16666)
                        optionhtml = optionhtml & StringTable.GetString(149553) & pdoptionid & StringTable.GetString(147223) & _
                                        catcount & StringTable.GetString(24837) & checkedattr & StringTable.GetString(22151)

                        optionhtml = optionhtml & "&nbsp;" & itemdisplaytext & "</td><td>"
                        optionhtml = optionhtml & StringTable.GetString(5944)

                    End If
                    If opttype = 3 Then
                        If optionselected = StringTable.GetString(53136) Then
                            checkedattr = StringTable.GetString(149429)
                        Else
                            checkedattr = ""
                        End If
                        optionhtml = optionhtml & StringTable.GetString(16666)
                        ' When relationqty is 1, the fragment carries no checked attribute, so the
                        ' selection state is not written into that control.
                        If relationqty = 1 Then
                            optionhtml = optionhtml & StringTable.GetString(149660) & pdoptionid & StringTable.GetString(147223) & _
                                        catcount & StringTable.GetString(96873) & pdoptionid & StringTable.GetString(6448)

                        Else
                            optionhtml = optionhtml & StringTable.GetString(149727) & pdoptionid & StringTable.GetString(147223) & _
                                        catcount & StringTable.GetString(96873) & pdoptionid & StringTable.GetString(24837) & _
                                        checkedattr & StringTable.GetString(22151)

                        End If


                        optionhtml = optionhtml & "" & itemdisplaytext & StringTable.GetString(99472) & optinfo & StringTable.GetString(8810)
                        optionhtml = optionhtml & StringTable.GetString(149844) & pdoptionid & StringTable.GetString(149955) & _
                                        geterrtext(StringTable.GetString(149972)) & StringTable.GetString(8810)
                        ' The replacements scan the whole accumulated markup, so any placeholder
                        ' still present anywhere in it, including the category header, takes this
                        ' row's optinforeq and maxqty.
                        optionhtml = Replace(optionhtml, StringTable.GetString(149983), optinforeq)
                        optionhtml = Replace(optionhtml, StringTable.GetString(149998), maxqty)

                        ' Per-option validation script with the option id and the minimum and
                        ' maximum lengths is added whether or not optisreq is 1.
                        verifyoptjavahtml = verifyoptjavahtml & StringTable.GetString(150013) & pdoptionid & StringTable.GetString(150066) & _
                                        pdoptionid & StringTable.GetString(150099) & pdoptionid & StringTable.GetString(24335) & _
                                        optinforeq & StringTable.GetString(24330) & maxqty & StringTable.GetString(150124)

                        optionhtml = optionhtml & StringTable.GetString(5944)
                        optionhtml = optionhtml & StringTable.GetString(16666)

                        ' The entered text passes through FixHtmlForm before it is embedded as a
                        ' field value.
                        optionqtyentered = FixHtmlForm(optionqtyentered)
                        ' maxqty picks the input fragment: 50 or less (zero and negatives
                        ' included) uses the one with maxqty embedded, 51 to 150 the second, and
                        ' above 150 the third. For example, 40, 100 and 200 pick the three
                        ' fragments in order.
                        If maxqty <= 50 Then
                            optionhtml = optionhtml & StringTable.GetString(150169) & maxqty & StringTable.GetString(150262) & _
                                        optionqtyentered & StringTable.GetString(150279) & pdoptionid & StringTable.GetString(150310) & _
                                        pdoptionid & StringTable.GetString(6448)

                        ElseIf maxqty > 50 And maxqty <= 150 Then
                            optionhtml = optionhtml & StringTable.GetString(150345) & pdoptionid & StringTable.GetString(150310) & _
                                        pdoptionid & StringTable.GetString(150452) & optionqtyentered & StringTable.GetString(150501)
                        ElseIf maxqty > 150 Then

                            optionhtml = optionhtml & StringTable.GetString(150524) & pdoptionid & StringTable.GetString(150310) & _
                                        pdoptionid & StringTable.GetString(150452) & optionqtyentered & StringTable.GetString(150501)
                        End If

                        optionhtml = optionhtml & StringTable.GetString(5944)

                    End If
                    If opttype = 4 Then
                        If optionselected = StringTable.GetString(53136) Then
                            checkedattr = StringTable.GetString(149429)
                        Else
                            checkedattr = ""
                        End If
                        optionhtml = optionhtml & StringTable.GetString(16666)
                        If relationqty = 1 Then
                            optionhtml = optionhtml & StringTable.GetString(150631) & catcount & StringTable.GetString(96873) & _
                                        pdoptionid & StringTable.GetString(6448)
                        Else
                            optionhtml = optionhtml & StringTable.GetString(150698) & catcount & StringTable.GetString(96873) & _
                                        pdoptionid & StringTable.GetString(24837) & checkedattr & StringTable.GetString(22151)
                        End If


                        optionhtml = optionhtml & "" & itemdisplaytext & StringTable.GetString(99472) & optinfo & StringTable.GetString(8810)

                        optionhtml = optionhtml & StringTable.GetString(5944)
                        optionhtml = optionhtml & StringTable.GetString(16666)

                        optionqtyentered = FixHtmlForm(optionqtyentered)
                        ' An empty amount is shown as showNumC(0) so the field never renders
                        ' blank.
                        If optionqtyentered = "" Then
                            optionqtyentered = showNumC(0)
                        End If

                        optionhtml = optionhtml & StringTable.GetString(150815) & optionqtyentered & StringTable.GetString(150310) & _
                                        pdoptionid & StringTable.GetString(6448)

                        optionhtml = optionhtml & StringTable.GetString(5944)

                    End If
                    reci = reci + 1

                    ' Only selected options add unit price × optqty: a unit price of 2.50 with
                    ' optqty 4 adds 10.00, and usepricefield 2 with custprice 5 and optqty 1 adds
                    ' −5.
                    If optionselected = StringTable.GetString(53136) Then
                        totaloptionprice = totaloptionprice + (totalitempriceincl * optqty)
                    End If

                End If

            Loop   'end of item loop
            ' This ends the reader that OpenDataReader opened before the loop. Layout 0 then
            ' closes its wrapper.
            CloseData()
            If opttype = 0 Then
                optionhtml = optionhtml & StringTable.GetString(61019)

            End If
            ' pdoptsubtotal is never reset here, so successive calls for different categories add
            ' up.
            pdoptsubtotal = pdoptsubtotal + totaloptionprice
            ' Returns the markup by assigning to the function name.
            getitemoptions = optionhtml
        End Function
    End Class
End Namespace
