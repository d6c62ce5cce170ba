Imports System.Web
Imports System.Configuration.ConfigurationManager
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.OleDb
Imports App.Resources


Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    Public Function binditemdetail() As DataView
        Dim groupprice, itemurl, optionsfound, modalgallery, itemimagesql, widthheight, cdnurl, feaimgsize, s, pricestring As String
        Dim popupasp, popuptag, fullimage, imagefile, thumbfile, galimageurl, galthumburl, imgpath As String
        Dim datacol As DataColumn
        Dim itemdetailds As DataSet
        Dim itemimageds As DataSet
        Dim itemdetailrelation As DataRelation
        Dim itemtotal, stocklevel, itemprice, itemprice2, itemqty, discpercent, discamount As Double
        Dim irc, optcount, optidx, imagecount, imgidx As Integer
        Dim newrow As DataRow
        Dim itemsql As String = getrequest(StringTable.GetString(9286))
        If (itemsql = "" Or Not checkInt(itemsql)) And shoprewriteSql = "" Then
            formerror = StringTable.GetString(137366)
            Return Nothing
        Else
            If itemsql = StringTable.GetString(9299) Then
                HttpContext.Current.Response.Write(StringTable.GetString(137395) & storename & StringTable.GetString(137452))
                HttpContext.Current.Response.Write(StringTable.GetString(137493))
                HttpContext.Current.Response.End()
            End If
            If shoprewriteSql <> "" Then
                OpenDataReader(StringTable.GetString(137620) & shoprewriteSql)
                If CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)) Then
                    itemsql = ReadData(StringTable.GetString(8928))
                    CloseData()
                Else
                    CloseData()
                    formerror = StringTable.GetString(137675)
                    Return Nothing
                End If
            End If

            currentpageitemid = CInt(itemsql)
            If CInt(itemsql) > FirstLimitMax Then
                formerror = StringTable.GetString(137722)
                Return Nothing
            Else
                Dim itemdetailsql As String = StringTable.GetString(137789) & itemsql
                Dim attributesql As String = StringTable.GetString(109243) & itemsql & StringTable.GetString(137882)
                itemdetailds = New DataSet
                FillDataSet2(itemdetailds, itemdetailsql, StringTable.GetString(119048), attributesql, StringTable.GetString(137925))
                If itemdetailds.Tables(0).Rows.Count = 0 Then
                    pdRedirect(_baseUrl & StringTable.GetString(65868))
                    Return Nothing
                End If
                datacol = New DataColumn(StringTable.GetString(137946), System.Type.GetType(StringTable.GetString(119087)))
                datacol.Expression = StringTable.GetString(8928)
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(107096), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(119131), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(137953), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(137974), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(137997), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(138018), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(138043), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(138076), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(138105), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(138138), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(108903), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(119227), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(138165), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(99794), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(138184), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(138207), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(128212), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(128241), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(128264), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(128293), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(128316), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(128345), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(138234), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(138253), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(138276), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(138301), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(138330), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(119300), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(138363), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(138388), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(138415), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(138442), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(138477), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(107182), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(138498), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(138523), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(138546), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(138563), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(138578), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(138597), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(138618), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(0).Columns.Add(datacol)

                If getWebConfigSetting(StringTable.GetString(469)) = StringTable.GetString(486) Then
                    cdnurl = StringTable.GetString(138641)
                    cdnurl &= StringTable.GetString(139291)
                    cdnurl &= StringTable.GetString(139585)
                    cdnurl &= StringTable.GetString(140039)
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(29867)) = cdnurl
                End If

                datacol = New DataColumn(StringTable.GetString(140717), System.Type.GetType(StringTable.GetString(119087)))
                datacol.Expression = StringTable.GetString(9286)
                itemdetailds.Tables(1).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(137946), System.Type.GetType(StringTable.GetString(119087)))
                datacol.Expression = StringTable.GetString(8928)
                itemdetailds.Tables(1).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(140732), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(1).Columns.Add(datacol)
                datacol = New DataColumn(StringTable.GetString(140751), System.Type.GetType(StringTable.GetString(21615)))
                itemdetailds.Tables(1).Columns.Add(datacol)

                pdoptsubtotal = 0
                groupprice = checkNull(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(107446)))
                If groupprice = StringTable.GetString(486) And custpricelevel = StringTable.GetString(29362) Then
                    pricestring = checkNull(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(107465)))
                    itemprice2 = checkNullN(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(107480)))
                    itemprice = checkNullN(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(107501)))
                ElseIf groupprice = StringTable.GetString(486) And custpricelevel = StringTable.GetString(29365) Then
                    pricestring = checkNull(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(107514)))
                    itemprice2 = checkNullN(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(107529)))
                    itemprice = checkNullN(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(107550)))
                Else
                    pricestring = checkNull(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(31321)))
                    itemprice2 = checkNullN(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(31302)))
                    itemprice = checkNullN(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(31276)))
                End If
                If reviewen = StringTable.GetString(29420) Then
                    itemreviewen = checkNull(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(140776)))
                ElseIf reviewen = StringTable.GetString(26062) Then
                    itemreviewen = StringTable.GetString(486)
                Else
                    itemreviewen = ""
                End If
                If custpricedisc > 0 Then
                    itemprice -= Math.Round(itemprice * (custpricedisc * 0.01), 2)
                    itemprice2 -= Math.Round(itemprice2 * (custpricedisc * 0.01), 2)
                End If

                optcount = itemdetailds.Tables(1).Rows.Count
                optionsfound = ""
                For optidx = 0 To optcount - 1
                    itemdetailds.Tables(1).Rows(optidx).Item(StringTable.GetString(140732)) = StringTable.GetString(140791) & (optidx + 1) & StringTable.GetString(140900) & itemdetailds.Tables(1).Rows(optidx).Item(StringTable.GetString(31433))
                    itemdetailds.Tables(1).Rows(optidx).Item(StringTable.GetString(140751)) = getitemoptions(CStr(checkNullN(itemdetailds.Tables(1).Rows(optidx).Item(StringTable.GetString(137946)))), CInt(checkNullN(itemdetailds.Tables(1).Rows(optidx).Item(StringTable.GetString(111481)))), CInt(checkNullN(itemdetailds.Tables(1).Rows(optidx).Item(StringTable.GetString(109353)))), optidx + 1)
                    optionsfound = StringTable.GetString(491)
                Next

                If checkInt(getrequest(StringTable.GetString(140927))) Then
                    If checkInt(getrequest(StringTable.GetString(31334))) Then
                        itemqty = Int(getrequest(StringTable.GetString(31334)))
                    Else
                        itemqty = 1
                    End If
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(31341)) = itemqty
                    If getrequest(StringTable.GetString(140948)) = StringTable.GetString(140959) Then
                        If optionsfound = StringTable.GetString(491) Then
                            itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(107096)) = getButton(StringTable.GetString(128802), "", StringTable.GetString(140968), "")
                        Else
                            itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(107096)) = getButton(StringTable.GetString(128802), "", "", StringTable.GetString(141023))
                        End If
                        itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(119131)) = getButton(StringTable.GetString(119782), "", StringTable.GetString(141044), "")
                    ElseIf getrequest(StringTable.GetString(140948)) = StringTable.GetString(141093) Then
                        If optionsfound = StringTable.GetString(491) Then
                            itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(137953)) = getButton(StringTable.GetString(141102), "", StringTable.GetString(140968), "")
                        Else
                            itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(137953)) = getButton(StringTable.GetString(141102), "", "", StringTable.GetString(141023))
                        End If
                    ElseIf optionsfound = StringTable.GetString(491) Then
                        itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(137953)) = getButton(StringTable.GetString(141102), "", StringTable.GetString(140968), "")
                    Else
                        itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(137953)) = getButton(StringTable.GetString(141102), "", "", StringTable.GetString(141023))
                    End If
                Else
                    If checkInt(getrequest(StringTable.GetString(31334))) Then
                        itemqty = Int(getrequest(StringTable.GetString(31334)))
                        itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(31341)) = itemqty
                        If optionsfound = StringTable.GetString(491) Then
                            itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(107096)) = getButton(StringTable.GetString(128802), "", StringTable.GetString(140968), "")
                        Else
                            itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(107096)) = getButton(StringTable.GetString(128802), "", "", StringTable.GetString(141023))
                        End If
                        itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(119131)) = getButton(StringTable.GetString(119782), "", StringTable.GetString(141044), "")
                    Else
                        itemqty = checkNullN(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(31341)))
                        If optionsfound = StringTable.GetString(491) Then
                            itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(107096)) = getButton(StringTable.GetString(128802), "", StringTable.GetString(140968), "")
                        Else
                            itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(107096)) = getButton(StringTable.GetString(128802), "", "", StringTable.GetString(141023))
                        End If
                        itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(119131)) = getButton(StringTable.GetString(119782), "", StringTable.GetString(141044), "")
                        If email5en = StringTable.GetString(486) Then
                            itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(137974)) = getButton(StringTable.GetString(141117), "", _baseUrl & StringTable.GetString(141132) & itemsql, "")
                        End If
                        If wishen = 1 Then
                            itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(137997)) = getButton(StringTable.GetString(141183), "", StringTable.GetString(141198), "")
                        End If
                        If itemreviewen = StringTable.GetString(486) Then
                            itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138018)) = getButton(StringTable.GetString(91229), "", _baseUrl & StringTable.GetString(91244) & itemsql, "")
                        End If
                        If itemreviewen = StringTable.GetString(486) Then
                            itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138043)) = getButton(StringTable.GetString(91295), "", _baseUrl & StringTable.GetString(91310) & itemsql, "")
                        End If
                        If itemreviewen = StringTable.GetString(486) Then
                            itemurl = getitemurl(CInt(checkNullN(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(8928)))), checkNull(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(22694))), checkNull(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(107272))))
                            itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138076)) = getButton(StringTable.GetString(141251), "", itemurl, "")
                        End If
                    End If
                End If
                If itemreviewen = StringTable.GetString(486) Then
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138105)) = getsystext(StringTable.GetString(141266))
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138138)) = getAvgRatingIcon(itemsql)
                End If
                If pricestring = StringTable.GetString(491) Then
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138165)) = StringTable.GetString(107563) & showcurr(CStr(itemprice)) & StringTable.GetString(107580) & showcurr(CStr(itemprice2))
                Else
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138165)) = showcurr(CStr(itemprice))
                End If
                If disc2en = 1 Then
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138498)) = getitemprice(CStr(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(8928))), CInt(itemqty), itemprice, itemprice2, pricestring)
                    If IsNumeric(itemqty) Then
                        OpenDataReader(StringTable.GetString(141279) & checkNullN(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(8928))) & StringTable.GetString(141356) & itemqty & StringTable.GetString(141385) & itemqty)
                        If CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)) Then
                            If CDbl(ReadDataN(StringTable.GetString(30361))) = 0 Then
                                If pricestring = StringTable.GetString(491) Then
                                    itemprice2 = ReadDataN2(StringTable.GetString(31302))
                                Else
                                    itemprice = ReadDataN2(StringTable.GetString(31276))
                                End If
                            Else
                                discpercent = ReadDataN2(StringTable.GetString(114195))
                                discamount = itemprice * (discpercent * 0.01)
                                itemprice = Math.Round(itemprice - discamount, 2)
                                discamount = itemprice2 * (discpercent * 0.01)
                                itemprice2 = Math.Round(itemprice2 - discamount, 2)
                            End If
                        End If
                        CloseData()
                    End If
                End If
                If pricestring = StringTable.GetString(491) Then
                    itemtotal = itemqty * (itemprice2 + pdoptsubtotal)
                Else
                    itemtotal = itemqty * (itemprice + pdoptsubtotal)
                End If
                itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(99794)) = StringTable.GetString(141410)
                itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138184)) = getsystext(StringTable.GetString(62054))
                itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138207)) = getsystext(StringTable.GetString(62000))
                If InStr(cfconfig, StringTable.GetString(26062)) > 0 And itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(128915)) & "" <> "" Then
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(128212)) = getsystext(StringTable.GetString(62180)) & StringTable.GetString(20878)
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(128241)) = dohtmlencode(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(128915))) & StringTable.GetString(20878)
                Else
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(128241)) = ""
                End If
                If InStr(cfconfig, StringTable.GetString(29373)) > 0 And itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(128930)) & "" <> "" Then
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(128264)) = getsystext(StringTable.GetString(62242)) & StringTable.GetString(20878)
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(128293)) = dohtmlencode(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(128930))) & StringTable.GetString(20878)
                Else
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(128293)) = ""
                End If
                If InStr(cfconfig, StringTable.GetString(21642)) > 0 And itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(128945)) & "" <> "" Then
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(128316)) = getsystext(StringTable.GetString(62304)) & StringTable.GetString(20878)
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(128345)) = dohtmlencode(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(128945))) & StringTable.GetString(20878)
                Else
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(128345)) = ""
                End If
                If facelikeon = StringTable.GetString(486) Then
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138546)) = StringTable.GetString(141421) & getitemurl(CInt(checkNullN(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(8928)))), checkNull(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(22694))), checkNull(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(107272)))) & StringTable.GetString(141599)
                Else
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138546)) = StringTable.GetString(51344)
                End If
                If twitshareon = StringTable.GetString(486) Then
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138563)) = StringTable.GetString(141684)
                Else
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138563)) = StringTable.GetString(51344)
                End If
                If pinterestpinon = StringTable.GetString(486) Then
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138578)) = StringTable.GetString(142042) & dourlencode(getitemurl(CInt(checkNullN(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(8928)))), checkNull(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(22694))), checkNull(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(107272))))) & StringTable.GetString(142186) & dourlencode(pdurl & pdimagesfolder & checkNull(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(31255)))) & StringTable.GetString(142201) & dourlencode(checkNull(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(22694)))) & StringTable.GetString(142228)
                Else
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138578)) = StringTable.GetString(51344)
                End If
                If googlepluson = StringTable.GetString(486) Then
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138597)) = StringTable.GetString(63317) & getitemurl(CInt(checkNullN(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(8928)))), checkNull(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(22694))), checkNull(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(107272)))) & StringTable.GetString(63422)
                Else
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138597)) = StringTable.GetString(51344)
                End If

                imagefile = checkNull(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(31255)))
                If getWebConfigSetting(StringTable.GetString(469)) = StringTable.GetString(486) Then
                    imagefile = StringTable.GetString(142430)
                End If
                popupasp = ""
                If InStr(LCase(imagefile), StringTable.GetString(107287)) <> 0 Then
                    If popuptype = StringTable.GetString(29420) Then
                        popuptag = StringTable.GetString(134191) & _baseUrl & StringTable.GetString(142451) & imagefile & StringTable.GetString(24335) & imgwinw & StringTable.GetString(24834) & imgwinh & StringTable.GetString(137217)
                    Else
                        popuptag = StringTable.GetString(134349) & _baseUrl & StringTable.GetString(142451) & imagefile & StringTable.GetString(24335) & imgwinw & StringTable.GetString(24834) & imgwinh & StringTable.GetString(137351)
                    End If
                    popupasp = ""
                    fullimage = imagefile
                Else
                    If popuptype = StringTable.GetString(29420) Then
                        popuptag = StringTable.GetString(134191) & _baseUrl & StringTable.GetString(142451) & imagefile & StringTable.GetString(24335) & imgwinw & StringTable.GetString(24834) & imgwinh & StringTable.GetString(137217)
                    Else
                        popuptag = StringTable.GetString(134349) & _baseUrl & StringTable.GetString(142451) & imagefile & StringTable.GetString(24335) & imgwinw & StringTable.GetString(24834) & imgwinh & StringTable.GetString(137351)
                    End If
                    popupasp = ""
                    fullimage = pdimagesurl & imagefile
                    If galleryon = StringTable.GetString(486) Then
                        popupasp = StringTable.GetString(142498)
                        popuptag = pdimagesurl & imagefile
                        fullimage = pdimagesurl & imagefile
                    End If
                End If

                If imagefile <> "" Then
                    If itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(31354)) & "" = StringTable.GetString(486) Then
                        widthheight = ""
                        If iimgw > 0 Then
                            widthheight = StringTable.GetString(66785) & iimgw & StringTable.GetString(132292)
                        End If
                        If iimgh > 0 Then
                            widthheight = widthheight & StringTable.GetString(66802) & iimgh & StringTable.GetString(132292)
                        End If
                    Else
                        widthheight = ""
                    End If
                    If itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(142599)) & "" = StringTable.GetString(6124) Then
                        itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138234)) = ""
                        itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138253)) = StringTable.GetString(63479) & popuptag & StringTable.GetString(132292) & popupasp & StringTable.GetString(142614) & fullimage & StringTable.GetString(24837) & widthheight & StringTable.GetString(132677) & dohtmlencode(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(22694))) & StringTable.GetString(96699)
                    Else
                        itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138234)) = StringTable.GetString(63479) & popuptag & StringTable.GetString(132292) & popupasp & StringTable.GetString(142614) & fullimage & StringTable.GetString(24837) & widthheight & StringTable.GetString(142679) & dohtmlencode(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(22694))) & StringTable.GetString(96699)
                        itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138253)) = ""
                    End If
                End If

                thumbfile = checkNull(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(31207)))
                If getWebConfigSetting(StringTable.GetString(469)) = StringTable.GetString(486) Then
                    thumbfile = StringTable.GetString(142430)
                End If
                If popuptype = StringTable.GetString(29420) Then
                    popuptag = StringTable.GetString(134191) & _baseUrl & StringTable.GetString(142451) & thumbfile & StringTable.GetString(24335) & imgwinw & StringTable.GetString(24834) & imgwinh & StringTable.GetString(137217)
                Else
                    popuptag = StringTable.GetString(134349) & _baseUrl & StringTable.GetString(142451) & thumbfile & StringTable.GetString(24335) & imgwinw & StringTable.GetString(24834) & imgwinh & StringTable.GetString(137217)
                End If
                If InStr(LCase(thumbfile), StringTable.GetString(107287)) <> 0 Then
                    fullimage = thumbfile
                Else
                    fullimage = pdimagesurl & thumbfile
                End If
                If thumbfile <> "" Then
                    widthheight = cimgwidth & StringTable.GetString(20465) & cimgheight
                    If itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(142599)) & "" = StringTable.GetString(6124) Then
                        itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138301)) = ""
                        itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138330)) = StringTable.GetString(90282) & fullimage & StringTable.GetString(24837) & widthheight & StringTable.GetString(132677) & dohtmlencode(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(22694))) & StringTable.GetString(6448)
                    Else
                        itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138301)) = StringTable.GetString(90282) & fullimage & StringTable.GetString(24837) & widthheight & StringTable.GetString(142679) & dohtmlencode(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(22694))) & StringTable.GetString(6448)
                        itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138330)) = ""
                    End If

                    feaimgsize = feaimgwidth & StringTable.GetString(20465) & feaimgheight
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138618)) = StringTable.GetString(90282) & fullimage & StringTable.GetString(24837) & feaimgsize & StringTable.GetString(132677) & dohtmlencode(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(22694))) & StringTable.GetString(6448)
                End If

                If galleryon = StringTable.GetString(486) Then
                    itemimagesql = StringTable.GetString(142764) & itemsql & StringTable.GetString(137882)
                    itemimageds = New DataSet
                    FillDataSet(itemimageds, itemimagesql, StringTable.GetString(142841))

                    imagecount = itemimageds.Tables(0).Rows.Count
                    If getWebConfigSetting(StringTable.GetString(469)) = StringTable.GetString(486) Then
                        imagecount = imagecount + 1
                        newrow = itemimageds.Tables(0).NewRow()
                        newrow(StringTable.GetString(8928)) = 0
                        newrow(StringTable.GetString(22694)) = StringTable.GetString(141410)
                        newrow(StringTable.GetString(9286)) = 0
                        newrow(StringTable.GetString(31207)) = StringTable.GetString(142854)
                        newrow(StringTable.GetString(31255)) = StringTable.GetString(142854)
                        itemimageds.Tables(0).Rows.Add(newrow)

                        imagecount = imagecount + 1
                        newrow = itemimageds.Tables(0).NewRow()
                        newrow(StringTable.GetString(8928)) = 0
                        newrow(StringTable.GetString(22694)) = StringTable.GetString(141410)
                        newrow(StringTable.GetString(9286)) = 0
                        newrow(StringTable.GetString(31207)) = StringTable.GetString(142875)
                        newrow(StringTable.GetString(31255)) = StringTable.GetString(142875)
                        itemimageds.Tables(0).Rows.Add(newrow)

                        imagecount = imagecount + 1
                        newrow = itemimageds.Tables(0).NewRow()
                        newrow(StringTable.GetString(8928)) = 0
                        newrow(StringTable.GetString(22694)) = StringTable.GetString(141410)
                        newrow(StringTable.GetString(9286)) = 0
                        newrow(StringTable.GetString(31207)) = StringTable.GetString(142896)
                        newrow(StringTable.GetString(31255)) = StringTable.GetString(142896)
                        itemimageds.Tables(0).Rows.Add(newrow)
                    End If

                    widthheight = galimgwidth & galimgheight
                    modalgallery = ""
                    If imagecount > 0 Or imagefile <> "" Then
                        modalgallery = StringTable.GetString(142917) & getsystext(StringTable.GetString(142970)) & StringTable.GetString(5944)
                    End If
                    modalgallery &= StringTable.GetString(142983)
                    If imagefile <> "" Then
                        modalgallery = modalgallery & StringTable.GetString(143046) & If(InStr(LCase(imagefile), StringTable.GetString(107287)) <> 0, imagefile, pdimagesurl & imagefile) & StringTable.GetString(143101) & fullimage & StringTable.GetString(24837) & widthheight & StringTable.GetString(143228) & dohtmlencode(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(22694))) & StringTable.GetString(96699)
                    End If
                    For imgidx = 0 To imagecount - 1
                        imgpath = CStr(itemimageds.Tables(0).Rows(imgidx).Item(StringTable.GetString(31207)))
                        If InStr(LCase(imgpath), StringTable.GetString(107287)) <> 0 Then
                            galthumburl = imgpath
                        Else
                            galthumburl = pdimagesurl & imgpath
                        End If
                        imgpath = CStr(itemimageds.Tables(0).Rows(imgidx).Item(StringTable.GetString(31255)))
                        If InStr(LCase(imgpath), StringTable.GetString(107287)) <> 0 Then
                            galimageurl = imgpath
                        Else
                            galimageurl = pdimagesurl & imgpath
                        End If
                        modalgallery = modalgallery & StringTable.GetString(143046) & galimageurl & StringTable.GetString(143101) & galthumburl & StringTable.GetString(24837) & widthheight & StringTable.GetString(143228) & dohtmlencode(itemimageds.Tables(0).Rows(imgidx).Item(StringTable.GetString(22694))) & StringTable.GetString(96699)
                    Next
                    modalgallery &= StringTable.GetString(5944)
                Else
                    modalgallery = ""
                End If
                itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138276)) = modalgallery

                If optcount > 0 Then
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(119300)) = startSection(StringTable.GetString(143243))
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138363)) = endSection()
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138388)) = startSection(StringTable.GetString(143256))
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138415)) = endSection()
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138442)) = getsystext(StringTable.GetString(143269))
                    itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138477)) = showcurr(CStr(itemtotal))
                End If
                itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(108903)) = optcount

                inventoryerror = StringTable.GetString(2096)
                If (stopoos = StringTable.GetString(486) Or showoos = StringTable.GetString(486)) And checkNull(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(107613))) <> StringTable.GetString(486) Then
                    If checkNullN(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(31334))) = 0 Then
                        stocklevel = 0
                    Else
                        stocklevel = checkNullN(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(31334)))
                    End If
                    If stocklevel <= oosthresh Then
                        If stopoos = StringTable.GetString(486) Then
                            inventoryerror = StringTable.GetString(491)
                        End If
                        If showoos = StringTable.GetString(486) Then
                            itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(107182)) = geterrtext(StringTable.GetString(143280))
                        End If
                    Else
                        If showoos = StringTable.GetString(486) Then
                            s = "" & geterrtext(StringTable.GetString(107639))
                            s = Replace(s, StringTable.GetString(63464), CStr(checkNullN(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(31334)))))
                            itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(107182)) = s
                        End If
                    End If
                End If
                hideitemheading = checkNull(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(143291)))
                hideitemprice = checkNull(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(107731)))
                If checkNullN(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(143308))) = 1 Then
                    irc = CInt(checkNullN(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(143329))) + 1)
                    sqlexecute(StringTable.GetString(143346) & irc & StringTable.GetString(21678) & itemsql)
                End If
                If checkNull(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(29781))) <> "" Then sitedesc = HttpContext.Current.Server.HtmlEncode(checkNull(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(29781))))

                pagetitle = dohtmlencode(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(22694)))
                keywords = itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(31168)) & StringTable.GetString(24330) & Replace(HttpContext.Current.Server.HtmlEncode(checkNull(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(22694)))), StringTable.GetString(20465), StringTable.GetString(24330)) & StringTable.GetString(24330) & keywords
                If Right(keywords, 2) = StringTable.GetString(24330) Then keywords = Left(keywords, Len(keywords) - 2)
                itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(29867)) = makeurlsrelative(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(29867)) & "")
                itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(22694)) = dohtmlencode(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(22694)))
                itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(31168)) = dohtmlencode(itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(31168)))
                Dim sb As New StringBuilder
                sb.Append(StringTable.GetString(143399) & dohtmlencode(getrequest(StringTable.GetString(66969))) & StringTable.GetString(6448))
                sb.Append(StringTable.GetString(81331) & dohtmlencode(getcookie(StringTable.GetString(25277))) & StringTable.GetString(6448))
                sb.Append(StringTable.GetString(143482) & optcount & StringTable.GetString(6448))
                sb.Append(StringTable.GetString(143571) & itemsql & StringTable.GetString(6448))
                sb.Append(StringTable.GetString(143656) & dohtmlencode(getrequest(StringTable.GetString(140927))) & StringTable.GetString(6448))
                sb.Append(StringTable.GetString(143749))
                sb.Append(StringTable.GetString(143846) & dohtmlencode(getrequest(StringTable.GetString(140948))) & StringTable.GetString(6448))
                sb.Append(StringTable.GetString(143929) & shopsslurl & StringTable.GetString(6448))
                If optionsfound = StringTable.GetString(491) Then
                    sb.Append(StringTable.GetString(66193))
                    sb.Append(StringTable.GetString(144020))
                    sb.Append(StringTable.GetString(144642))
                    sb.Append(StringTable.GetString(145388))
                    sb.Append(StringTable.GetString(145828))
                    sb.Append(StringTable.GetString(146778) & verifyoptjavahtml & StringTable.GetString(146859) & geterrtext(StringTable.GetString(146908)) & StringTable.GetString(146919))
                    sb.Append(StringTable.GetString(66747))
                End If
                itemdetailds.Tables(0).Rows(0).Item(StringTable.GetString(138523)) = sb.ToString
                sb.Length = 0
                itemdetailrelation = New DataRelation(StringTable.GetString(137925), itemdetailds.Tables(StringTable.GetString(119048)).Columns(StringTable.GetString(137946)), itemdetailds.Tables(StringTable.GetString(137925)).Columns(StringTable.GetString(140717)), False)
                itemdetailds.Relations.Add(itemdetailrelation)
                itemdetailds.Relations(0).Nested = True
                Dim itemdv As DataView = New DataView(itemdetailds.Tables(StringTable.GetString(119048)))
                Return itemdv
            End If
        End If
    End Function

End Class
End Namespace
