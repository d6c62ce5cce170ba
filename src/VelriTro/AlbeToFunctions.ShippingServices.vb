Imports System.Xml
Imports System.Web.HttpUtility
Imports System.IO
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Security.Cryptography
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    Function getshippingservices(ByVal strin As String) As DataView
        Dim objColumn As DataColumn
        Dim NewRow As DataRow
        Dim ds As DataSet
        Dim dv As DataView
        Dim fsinterfull As Double
        Dim fsinfull As Double
        Dim fsnofullshipping As Double
        Dim fyesfullshipping As Double
        Dim fsinterfallback As Double
        Dim fsinfallback As Double
        Dim fsnofallback As String
        Dim fyesfallback As String
        Dim setuptext1 As String
        Dim setuptext2 As String
        Dim setuptext3 As String
        Dim setuptext4 As String
        Dim setuptext5 As String
        Dim setuptext6 As String
        Dim setuptext7 As String
        Dim setuptext8 As String
        Dim setuptext9 As String
        Dim setuptext10 As String
        Dim setuptext11 As String
        Dim setuptext12 As String
        Dim setuptext13 As String
        Dim setuptext14 As String
        Dim setuptext15 As String
        Dim setuptext16 As String
        Dim setuptext17 As String
        Dim setuptext18 As String
        Dim setuptext19 As String
        Dim setuptext20 As String
        Dim setupnum1 As Double
        Dim setupnum2 As Double
        Dim setupnum3 As Double
        Dim setupnum4 As Double
        Dim setupnum5 As Double
        Dim setupnum6 As Double
        Dim setupnum7 As Double
        Dim setupsub1 As Double
        Dim setupsub2 As Double
        Dim systemtext1 As String
        Dim systemtext2 As String
        Dim systemtext3 As String
        Dim SingleNode As XmlNode
        Dim xmlboxesinfo As XmlNodeList
        Dim xmlboxwh As XmlNode
        Dim xmlboxcontentitem As XmlNode
        Dim xmlvscboolitem As XmlNode
        Dim boxitemname As String
        Dim itemcode As String
        Dim itemvalue As String
        Dim strservicename As String
        Dim contenttype As String
        Dim scvalue As Double
        Dim dimweightvalue As Double
        Dim strSql As String
        Dim dRowCount As Integer
        Dim strItemincost As String
        Dim tempservicerate As Double
        Dim failaction As Integer
        Dim stringservicename As String
        Dim shipservice As String
        Dim defaultprice As Double
        Dim servicetoken As Double
        Dim ordertoken As String = ""
        Dim i2 As Integer
        Dim j As Integer
        Dim i7 As Integer
        Dim i8 As Integer
        Dim i As Integer
        Dim tc As Integer

        If strin = "1" Then
            getOrderVariables("", getcookie("AlbeToSessionID"), getcookie(StringTable.GetString(108890)))
        ElseIf getWebConfigSetting("shippingmethod") = StringTable.GetString(486) Then
            strin = "noshipcost"
            formerror = StringTable.GetString(155620)
        End If

        OpenSetupDataReader("setupxml", "setupget")

        fsinterfull = ReadDataN2(StringTable.GetString(45821))
        setuptext1 = ReadData(StringTable.GetString(155721))
        setuptext2 = ReadData(StringTable.GetString(155742))
        setuptext3 = ReadData(StringTable.GetString(155771))
        fsinfull = ReadDataN2(StringTable.GetString(155794))
        setuptext4 = ReadData(StringTable.GetString(155807))
        setuptext5 = ReadData(StringTable.GetString(155826))
        setuptext6 = ReadData(StringTable.GetString(155843))
        setuptext7 = ReadData(StringTable.GetString(155866))
        setuptext8 = ReadData(StringTable.GetString(155889))
        setuptext9 = ReadData(StringTable.GetString(155912))
        setuptext10 = ReadData(StringTable.GetString(155939))
        setupnum1 = ReadDataN2(StringTable.GetString(155962))
        fsinfallback = ReadDataN2(StringTable.GetString(155979))
        fsinterfallback = ReadDataN2(StringTable.GetString(155994))
        setupnum2 = ReadDataN2(StringTable.GetString(156015))
        If setupnum2 = 1 Then
            setupsub1 = dOrdersub
        End If
        setuptext11 = ReadData(StringTable.GetString(156034))
        setupnum3 = ReadDataN2(StringTable.GetString(156057))
        fsnofullshipping = ReadDataN2(StringTable.GetString(156078))
        fsnofallback = ReadDataN2(StringTable.GetString(156093))
        fyesfullshipping = ReadDataN2(StringTable.GetString(156118))
        setuptext12 = ReadData(StringTable.GetString(156133))
        fyesfallback = ReadDataN2(StringTable.GetString(156158))
        setuptext13 = ReadData(StringTable.GetString(156183))
        setuptext14 = ReadData(StringTable.GetString(156216))
        setuptext15 = ReadData(StringTable.GetString(156243))
        setupnum4 = ReadDataN2(StringTable.GetString(156272))
        If setupnum4 = 1 Then
            setupsub2 = dOrdersub
        End If
        setuptext16 = ReadData(StringTable.GetString(156295))
        setuptext17 = ReadData(StringTable.GetString(156314))
        setuptext18 = ReadData(StringTable.GetString(156333))
        setuptext19 = ReadData(StringTable.GetString(156356))
        setupnum5 = ReadDataN2(StringTable.GetString(156375))
        setupnum6 = ReadDataN2(StringTable.GetString(156388))
        setupnum7 = ReadDataN2(StringTable.GetString(156401))
        setuptext20 = ReadData(StringTable.GetString(156414))
        CloseData()

        If getWebConfigSetting("shippingmethod") = StringTable.GetString(486) Then
            fsinterfull = 0
            fsinfull = 0
            fsnofullshipping = 0
            fyesfullshipping = 0
        End If

        OpenSetupDataReader(StringTable.GetString(21905), StringTable.GetString(32455))
        systemtext1 = ReadData(StringTable.GetString(32203))
        systemtext2 = ReadData(StringTable.GetString(32235))
        systemtext3 = ReadData(StringTable.GetString(32220))
        CloseData()
        OpenDataReader("SELECT * FROM tbwebcountries WHERE countryname=" & FormatSqlText(sShipcountry) & StringTable.GetString(24349))

        If CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
            strSql = StringTable.GetString(156599) & FormatSqlText(sShipcountry) & StringTable.GetString(156899)
        Else
            strSql = StringTable.GetString(156932)
        End If
        CloseData()

        ds = New DataSet
        FillDataSet(ds, strSql, "shippinglist")
        objColumn = New DataColumn(StringTable.GetString(107096), System.Type.GetType("System.String"))
        ds.Tables(0).Columns.Add(objColumn)
        objColumn = New DataColumn(StringTable.GetString(157283), System.Type.GetType("System.String"))
        ds.Tables(0).Columns.Add(objColumn)
        objColumn = New DataColumn("showedprice", System.Type.GetType("System.String"))
        ds.Tables(0).Columns.Add(objColumn)
        objColumn = New DataColumn(StringTable.GetString(157321), System.Type.GetType("System.String"))
        ds.Tables(0).Columns.Add(objColumn)
        objColumn = New DataColumn(StringTable.GetString(157336), System.Type.GetType("System.String"))
        ds.Tables(0).Columns.Add(objColumn)
        dRowCount = ds.Tables(0).Rows.Count
        strItemincost = ""

        i2 = 0
        j = 0
        i8 = 0
        i7 = 0

        If strin = "noshipcost" Or strin = "1" Then

            OpenSetupDataReader("setupxml", "setupget")
            For Each SingleNode In setupxmlNodes
                Try
                    strItemincost = "<setupget>" & SingleNode.SelectSingleNode("data").InnerXml & "</setupget>"
                Catch
                End Try
            Next
            CloseData()


            Dim StringReader As New XmlDocument
            Dim XmlString = strItemincost
            StringReader.LoadXml(XmlString)
            xmlboxesinfo = StringReader.DocumentElement.ChildNodes
            For Each xmlboxwh In xmlboxesinfo
                For Each xmlboxcontentitem In xmlboxwh.ChildNodes
                    boxitemname = xmlboxcontentitem.Name & ""
                    strservicename = ""
                    contenttype = ""
                    scvalue = 0
                    dimweightvalue = 0


                    For Each xmlvscboolitem In xmlboxcontentitem.ChildNodes
                        itemcode = xmlvscboolitem.Name & ""
                        itemvalue = xmlvscboolitem.InnerText & ""
                        If itemcode = "servicename" Then
                            strservicename = itemvalue
                        End If
                        If itemcode = "contenttype" Then
                            contenttype = itemvalue
                        End If
                        If itemcode = "scbool" And IsNumeric(itemvalue) Then
                            scvalue = itemvalue
                        End If
                        If itemcode = StringTable.GetString(157406) And IsNumeric(itemvalue) Then
                            dimweightvalue = itemvalue
                        End If
                    Next
                    If contenttype <> "" Then
                        strservicename = contenttype
                    End If
                    dRowCount = dRowCount + 1
                    NewRow = ds.Tables(0).NewRow()
                    NewRow(StringTable.GetString(8928)) = dRowCount
                    NewRow("servicename") = strservicename
                    NewRow(StringTable.GetString(29227)) = UCase(xmlboxwh.Name & "")
                    NewRow(StringTable.GetString(30228)) = scvalue
                    NewRow(StringTable.GetString(157406)) = dimweightvalue
                    NewRow(StringTable.GetString(157336)) = UCase(boxitemname)
                    NewRow(StringTable.GetString(30198)) = 6
                    ds.Tables(0).Rows.Add(NewRow)
                Next
            Next

            dRowCount = ds.Tables(0).Rows.Count
            For i = 0 To dRowCount - 1
                If checkNull(ds.Tables(0).Rows(i)(StringTable.GetString(29227))) = "IP" Then i2 = 1
                If checkNull(ds.Tables(0).Rows(i)(StringTable.GetString(29227))) = StringTable.GetString(157430) Then j = 1
                If checkNull(ds.Tables(0).Rows(i)(StringTable.GetString(29227))) = StringTable.GetString(157439) Then i8 = 1
                If checkNull(ds.Tables(0).Rows(i)(StringTable.GetString(29227))) = StringTable.GetString(157450) Then i7 = 1
            Next

            If fsinterfull = 1 And i2 = 1 Then
                FetchShippingRates()
            Else
                fsinterfallback = 3
            End If

            If fsinfull = 1 And j = 1 Then
                Try
                    FetchShippingRates3()
                Catch ex As Exception
                End Try
            Else
                fsinfallback = 3
            End If
            If fsnofullshipping = 1 And i7 = 1 Then
                RequestFedExRates()
            Else
                fsnofallback = 3
            End If
            If fyesfullshipping = 1 And i8 = 1 Then
                FetchShippingRates2()
            Else
                fyesfallback = 3
            End If
        Else
            If strin = "IP" And fsinterfull = 1 Then
                FetchShippingRates()
            ElseIf strin = "IP" Then
                upserror = StringTable.GetString(157461)
            End If
            If strin = StringTable.GetString(157430) And fsinfull = 1 Then
                Try
                    FetchShippingRates3()
                Catch ex As Exception
                    formerror = StringTable.GetString(157528) & ex.Message & StringTable.GetString(24408)
                End Try
            ElseIf strin = StringTable.GetString(157430) Then
                uspserror = StringTable.GetString(157615)
            End If
            If strin = StringTable.GetString(157450) And fsnofullshipping = 1 Then
                RequestFedExRates()
            ElseIf strin = StringTable.GetString(157450) Then
                fedexerror = StringTable.GetString(157658)
            End If
            If strin = StringTable.GetString(157439) And fyesfullshipping = 1 Then
                FetchShippingRates2()
            ElseIf strin = StringTable.GetString(157439) Then
                intererror = StringTable.GetString(157695)
            End If
        End If

        shipservice = ""
        defaultprice = 0.00
        servicetoken = 3

        If strin = "1" Or strin = "noshipcost" Then


            ordertoken = getcookie("AlbeToSessionID")
            If getrequest("pptoken") = "" Then
                pptoken = getrequest("token")
                If pptoken = "" Then
                    pptoken = getcookie("token")
                End If
            Else
                pptoken = getrequest("pptoken")
            End If


            failaction = 0
            If (pptoken <> "" Or IsNumeric(ordertoken)) And strin = "1" Then
                If IsNumeric(ordertoken) Then
                    OpenDataReader("SELECT * FROM tbwebcustomerorder WHERE customerpaymentcardnumber=" & ordertoken)
                    If CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
                        shipservice = ReadData("sso")
                        defaultprice = ReadDataN2("shipweight")
                        servicetoken = ReadDataN2(StringTable.GetString(30198))
                    End If
                    CloseData()
                Else
                    OpenDataReader("SELECT * FROM tbwebcustomerorder WHERE customerpaymentcardexpirydate=" & FormatSqlText(pptoken) & StringTable.GetString(24349))
                    If CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
                        ordertoken = ReadData(StringTable.GetString(8928))
                        shipservice = ReadData("sso")
                        defaultprice = ReadDataN2("shipweight")
                        servicetoken = ReadDataN2(StringTable.GetString(30198))
                    End If
                    CloseData()
                End If
            End If


            For i = 0 To dRowCount - 1

                tempservicerate = getshippingrate(dOrdersub, dOrderweight, iItemcount, ds.Tables(0).Rows(i)(StringTable.GetString(8928)), ds.Tables(0).Rows(i)(StringTable.GetString(30198)), checkNullN(ds.Tables(0).Rows(i)(StringTable.GetString(30228))), checkNullN(ds.Tables(0).Rows(i)(StringTable.GetString(157406))), ds.Tables(0).Rows(i)(StringTable.GetString(29227)) & "", ds.Tables(0).Rows(i)(StringTable.GetString(157336)) & "")



                If tempservicerate = -9 Then

                    If checkNull(ds.Tables(0).Rows(i)(StringTable.GetString(29227))) = "IP" Then
                        failaction = CInt(fsinterfallback)
                    End If
                    If checkNull(ds.Tables(0).Rows(i)(StringTable.GetString(29227))) = StringTable.GetString(157430) Then
                        failaction = CInt(fsinfallback)
                    End If
                    If checkNull(ds.Tables(0).Rows(i)(StringTable.GetString(29227))) = StringTable.GetString(157439) Then
                        failaction = CInt(fyesfallback)
                    End If
                    If checkNull(ds.Tables(0).Rows(i)(StringTable.GetString(29227))) = StringTable.GetString(157450) Then
                        failaction = CInt(fsnofallback)
                    End If

                    If failaction = 1 Then
                        tempservicerate = checkNullN(ds.Tables(0).Rows(i)(StringTable.GetString(157406)))

                        If tempservicerate < checkNullN(ds.Tables(0).Rows(i)(StringTable.GetString(30228))) Then
                            tempservicerate = checkNullN(ds.Tables(0).Rows(i)(StringTable.GetString(30228)))
                        End If

                        ds.Tables(0).Rows(i)("showedprice") = showcurr(tempservicerate)
                        ds.Tables(0).Rows(i)(StringTable.GetString(30219)) = tempservicerate


                    End If
                    If failaction = 2 Then
                        ds.Tables(0).Rows(i)("showedprice") = getsystext("oosmessage")
                        ds.Tables(0).Rows(i)(StringTable.GetString(30219)) = 0
                    End If
                    If failaction = 3 Then
                        tempservicerate = -999
                    End If
                ElseIf tempservicerate = -8 Then
                    tempservicerate = -999
                ElseIf tempservicerate = 0 Then

                    If checkNull(ds.Tables(0).Rows(i)("nonavailable")) = StringTable.GetString(486) Then

                        ds.Tables(0).Rows(i)("showedprice") = ds.Tables(0).Rows(i)(StringTable.GetString(158075))
                        ds.Tables(0).Rows(i)(StringTable.GetString(30219)) = tempservicerate

                    Else
                        ds.Tables(0).Rows(i)("showedprice") = showcurr(tempservicerate)
                        ds.Tables(0).Rows(i)(StringTable.GetString(30219)) = tempservicerate


                        If checkNull(ds.Tables(0).Rows(i)(StringTable.GetString(30198))) = 3 Then


                            ds.Tables(0).Rows(i)("showedprice") = getsystext("oosmessage")


                        End If


                    End If
                Else

                    ds.Tables(0).Rows(i)("showedprice") = showcurr(tempservicerate)
                    ds.Tables(0).Rows(i)(StringTable.GetString(30219)) = tempservicerate

                    If checkNull(ds.Tables(0).Rows(i)(StringTable.GetString(29227))) = "IP" Then
                        ds.Tables(0).Rows(i)(StringTable.GetString(30198)) = 6
                    End If
                    If checkNull(ds.Tables(0).Rows(i)(StringTable.GetString(29227))) = StringTable.GetString(157430) Then
                        ds.Tables(0).Rows(i)(StringTable.GetString(30198)) = 6
                    End If
                    If checkNull(ds.Tables(0).Rows(i)(StringTable.GetString(29227))) = StringTable.GetString(157439) Then
                        ds.Tables(0).Rows(i)(StringTable.GetString(30198)) = 6
                    End If
                    If checkNull(ds.Tables(0).Rows(i)(StringTable.GetString(29227))) = StringTable.GetString(157450) Then
                        ds.Tables(0).Rows(i)(StringTable.GetString(30198)) = 6
                    End If
                End If

                If checkNull(ds.Tables(0).Rows(i)("servicedefaultcurrencysymbol")) = StringTable.GetString(486) Then
                    ds.Tables(0).Rows(i)("showedprice") = StringTable.GetString(158094) & ds.Tables(0).Rows(i)("showedprice")
                End If
                If tempservicerate = -999 Then
                    ds.Tables(0).Rows(i)(StringTable.GetString(30219)) = -999
                    ds.Tables(0).Rows(i)("showedprice") = StringTable.GetString(158099)
                End If

            Next

        Else

            If strin = "IP" Then
                For i = 0 To dRowCount - 1
                    ds.Tables(0).Rows(i)(StringTable.GetString(30219)) = -999
                Next
                For tc = 0 To xmlcharge.Count - 1
                    stringservicename = getservicenamefromcode(xmlservice(tc)) & ""
                    NewRow = ds.Tables(0).NewRow()
                    NewRow("servicename") = stringservicename
                    NewRow(StringTable.GetString(8928)) = 0
                    NewRow("showedprice") = showcurr(xmlcharge(tc))
                    ds.Tables(0).Rows.Add(NewRow)
                Next

            End If

            If strin = StringTable.GetString(157450) Then

                For i = 0 To dRowCount - 1
                    ds.Tables(0).Rows(i)(StringTable.GetString(30219)) = -999
                Next

                For tc = 0 To xmlcharge.Count - 1

                    stringservicename = ""
                    If xmlcharge(tc) > 0 Then


                        NewRow = ds.Tables(0).NewRow()
                        NewRow("servicename") = xmlservicename(tc)
                        NewRow(StringTable.GetString(8928)) = 0
                        NewRow("showedprice") = showcurr(xmlcharge(tc))
                        ds.Tables(0).Rows.Add(NewRow)
                    End If
                Next

            End If
            If strin = StringTable.GetString(157439) Then

                For i = 0 To dRowCount - 1
                    ds.Tables(0).Rows(i)(StringTable.GetString(30219)) = -999
                Next

                For tc = 0 To xmlcharge.Count - 1
                    stringservicename = ""
                    NewRow = ds.Tables(0).NewRow()
                    NewRow("servicename") = xmlservicename(tc)
                    NewRow(StringTable.GetString(8928)) = 0
                    NewRow("showedprice") = showcurr(xmlcharge(tc))
                    ds.Tables(0).Rows.Add(NewRow)
                Next

            End If

            If strin = StringTable.GetString(157430) Then

                For i = 0 To dRowCount - 1
                    ds.Tables(0).Rows(i)(StringTable.GetString(30219)) = -999
                Next

                For tc = 0 To xmlcharge.Count - 1
                    stringservicename = ""
                    NewRow = ds.Tables(0).NewRow()
                    NewRow("servicename") = xmlservicename(tc)
                    NewRow(StringTable.GetString(8928)) = 0
                    NewRow("showedprice") = showcurr(xmlcharge(tc))
                    ds.Tables(0).Rows.Add(NewRow)
                Next

            End If


        End If

        dRowCount = ds.Tables(0).Rows.Count

        For i = ds.Tables(0).Rows.Count - 1 To 0 Step -1
            If checkNullN(ds.Tables(0).Rows(i)(StringTable.GetString(30219))) = -999 Then
                ds.Tables(0).Rows(i).Delete()
            End If
        Next


        ds.Tables(0).AcceptChanges()

        dRowCount = ds.Tables(0).Rows.Count
        For i = 0 To dRowCount - 1
            If strin = "1" Then
                If shipservice = "" Then
                    If i = 0 Then
                        ds.Tables(0).Rows(i)(StringTable.GetString(157321)) = StringTable.GetString(157321)
                    End If
                    shipservice = checkNull(ds.Tables(0).Rows(i)("servicename"))
                    defaultprice = checkNullN(ds.Tables(0).Rows(i)(StringTable.GetString(30219)))
                    servicetoken = checkNullN(ds.Tables(0).Rows(i)(StringTable.GetString(30198)))
                Else

                    If checkNull(ds.Tables(0).Rows(i)("servicename")) = shipservice And checkNullN(ds.Tables(0).Rows(i)(StringTable.GetString(30219))) = defaultprice Then
                        ds.Tables(0).Rows(i)(StringTable.GetString(157321)) = StringTable.GetString(157321)
                    End If
                End If
            End If
            ds.Tables(0).Rows(i)(StringTable.GetString(8928)) = i + 1
        Next

        If pptoken <> "" And IsNumeric(ordertoken) Then
            OpenDataWriter("tbwebcustomerorder where ordernumber=" & ordertoken)
            AddData("sso", shipservice, StringTable.GetString(24288))
            AddData("shipweight", defaultprice, StringTable.GetString(2182))
            AddData(StringTable.GetString(30198), servicetoken, StringTable.GetString(2182))
            SaveData()
        End If


        dv = New DataView(ds.Tables("shippinglist"))

        getshippingservices = dv

    End Function

End Class
End Namespace
