Imports System.Web
Imports System.Web.Security
Imports System.Web.UI

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    ' OrderVariables
    Public Function getOrderVariables(ByVal scustomerid As String, ByVal zorderid As String, ByVal zcartid As String) As Boolean
        Dim ipos As Integer, texits As Boolean

        texits = True
        If IsNumeric(zorderid) Then
            If IsNumeric(scustomerid) And IsNumeric(zorderid) Then
                OpenDataReader("select * from Orders where orderid = " & zorderid & " and customerid = " & scustomerid)
            ElseIf IsNumeric(zcartid) Then
                OpenDataReader("select * from Orders where orderid = " & zorderid & " and cartid = '" & zcartid & "'")
            ElseIf IsNumeric(zorderid) Then
                OpenDataReader("select * from Orders where orderid = " & zorderid)
            End If
            If ReadDataItem.Read Then
                If demomode = "YES" And adminlevel > -1 Then
                    sBillName = "Angela Demouser"
                    sBillCompany = "DemoCompany"
                    sBillcity = "Washington"
                    sBillstate = "DC"
                    sBillstreet1 = "14th and G"
                    sBillstreet2 = ""
                    sBillcountry = "USA"
                    sBillZip = "20009"
                    sBillEmail = "demo.buyer@shop.example"
                    sBillPhone = "555-010-0100"
                    sShipName = "Angela Demouser"
                    sShipCompany = "DemoCompany"
                    sShipcity = "Washington"
                    sShipstate = "DC"
                    sShipstreet1 = "14th and G"
                    sShipstreet2 = ""
                    sShipcountry = "USA"
                    sShipzip = "20009"
                    sNotes = ""
                    sNotes2 = ""
                    sNotes3 = "Credit card authorization"
                    sNotes4 = "line 2"
                    sNotes5 = "line 3"
                    sCcnoc = "Angela Demouser"
                    sCccode = "123"
                    sCcardno = "5555555555554444"
                    sCcardnohide = hideccno(sCcardno)
                    sCccodehide = hideccno(sCccode)
                Else
                    sBillName = ReadData("BillName")
                    sBillCompany = ReadData("BillCompany")
                    sBillcity = ReadData("Billcity")
                    sBillstate = ReadData("Billstate")
                    sBillstreet1 = ReadData("Billstreet1")
                    sBillstreet2 = ReadData("Billstreet2")
                    sBillcountry = ReadData("Billcountry")
                    sBillZip = ReadData("BillZip")
                    sBillPhone = ReadData("BillPhone")
                    sBillEmail = ReadData("BillEmail")
                    sShipName = ReadData("ShipName")
                    sShipCompany = ReadData("ShipCompany")
                    sShipcity = ReadData("Shipcity")
                    sShipstate = ReadData("Shipstate")
                    sShipstreet1 = ReadData("Shipstreet1")
                    sShipstreet2 = ReadData("Shipstreet2")
                    sShipcountry = ReadData("Shipcountry")
                    sShipzip = ReadData("Shipzip")
                    sNotes = ReadData("Notes")
                    sNotes2 = ReadData("Notes2")
                    sNotes3 = ReadData("Notes3")
                    sNotes4 = ReadData("Notes4")
                    sNotes5 = ReadData("Notes5")
                    sCcnoc = ReadData("Ccno")
                    sCccode = ReadData("Cccode")
                    sCcardno = ReadDataX("Ccardno")
                    sCcardnohide = hideccno(ReadDataX("Ccardno"))
                    sCccodehide = hideccno(ReadData("Cccode"))
                End If

                dSalestax = ReadDataN2("Salestax")
                dSalestaxamt = ReadDataN2("Salestaxamt")
                iShipresdel = ReadDataN2("Shipresdel")
                dDiscamt = ReadDataN2("Disc_applied")
                dDiscpct = ReadDataN2("Disc_pct")
                sCarriername = ReadData("Carriername")
                dCarrierrate = ReadDataN2("Carrierrate")
                sRatemethod = ReadData("Ratemethod")
                sTaxship = ReadData("Taxship")
                dGiftamt = ReadDataN2("Giftamt")

                sGiftcode = ReadData("Giftcode")
                sDisccode = ReadData("Disccode")
                iOrderid = ReadDataN2("Orderid")
                iOrderno = ReadDataN2("Orderno")
                iCustomerid = ReadDataN2("Customerid")

                sCartid = ReadData("Cartid")
                sCcapproval = ReadData("CcApproval")
                sCctrxid = ReadData("Cctrxid")
                sCctype = ReadData("Cctype")
                sExpmonth = ReadData("Expmonth")
                sExpyear = ReadData("Expyear")

                sIpaddr = ReadData("Ipaddr")
                sStatus = ReadData("Status")
                sTracking = ReadData("Tracking")
                If ReadData("orderdate") & "" <> "" Then
                    Dim zorderdate As Date
                    zorderdate = ReadData("orderdate")
                    sOrderdate = zorderdate.ToShortDateString
                End If
                If ReadData("ordertime") & "" <> "" Then
                    Dim zordertime As Date
                    zordertime = ReadData("ordertime")
                    sOrdertime = zordertime.ToShortTimeString
                End If
                ipos = InStr(sBillName, " ")
                If ipos > 0 Then
                    sBillFirstname = Left(sBillName, ipos - 1)
                    sBillLastname = Replace(sBillName, sBillFirstname & " ", "")
                Else
                    sBillLastname = sBillName
                End If
                ipos = InStr(sShipName, " ")
                If ipos > 0 Then
                    sShipFirstname = Left(sShipName, ipos - 1)
                    sShipLastname = Replace(sShipName, sShipFirstname & " ", "")
                Else
                    sShipLastname = sShipName
                End If

                texits = True
            Else
                texits = False
            End If
            CloseData()
            ' if no orderdata, try to get billto info from customer profile
            If iCustomerid > 0 And sBillName = "" And sBillPhone = "" And sBillEmail = "" Then
                OpenDataReader("Select Info, companyinfo, BillEmail, BillPhone, billstreet1, billstreet2, billcity, billstate, billzip, billCountry from Customers where customerid = " & iCustomerid)
                If ReadDataItem.Read Then
                    sBillName = ReadData("Info")
                    sBillCompany = ReadData("companyinfo")
                    sBillcity = ReadData("Billcity")
                    sBillstate = ReadData("Billstate")
                    sBillstreet1 = ReadData("Billstreet1")
                    sBillstreet2 = ReadData("Billstreet2")
                    sBillcountry = ReadData("Billcountry")
                    sBillZip = ReadData("BillZip")
                    sBillPhone = ReadData("BillPhone")
                    sBillEmail = ReadData("BillEmail")
                    ipos = InStr(sBillName, " ")
                    If ipos > 0 Then
                        sBillFirstname = Left(sBillName, ipos - 1)
                        sBillLastname = Replace(sBillName, sBillFirstname & " ", "")
                    Else
                        sBillLastname = sBillName
                    End If
                End If
                CloseData()
            End If
            OpenDataReader("select countries.countrycode from Countries where info = '" & FormatSqlText(sBillcountry) & "'")
            If ReadDataItem.Read Then
                sCountrycode = ReadData("countrycode")
            End If
            CloseData()
        End If
        If IsNumeric(zorderid) Then
            Dim qexists As Boolean
            qexists = getordertotals("Orders", scustomerid, zorderid, zcartid)
        End If
        If checkNull(zcartid) <> "" Then
            Dim qexists As Boolean
            qexists = getordertotals("C", scustomerid, zorderid, zcartid)
        End If
        getOrderVariables = texits
    End Function

    Public Function GetCountryCode(ByVal strin As String) As String
        OpenDataReader("select countries.countrycode from Countries where info = '" & FormatSqlText(strin) & "'")
        If ReadDataItem.Read Then
            GetCountryCode = ReadData("countrycode")
        Else
            GetCountryCode = ""
        End If
        CloseData()
    End Function
    Public Function GetCountryName(ByVal strin As String) As String
        OpenDataReader("select countries.Info from Countries where countrycode = '" & FormatSqlText(strin) & "'")
        If ReadDataItem.Read Then
            GetCountryName = ReadData("Info")
        Else
            GetCountryName = ""
        End If
        CloseData()
    End Function

End Class
End Namespace
