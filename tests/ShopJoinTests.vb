' Plain joins of the shop jobs, called in-process on the real classes.
Public Class ShopJoinTests
    ' The data layer set to ODBC without a connection: a reader stops at its hidden error text,
    ' and the SQL it was given stays in rscom.
    Private Function Odbc() As VelriTro.AlbeToFunctions
        Dim a As New VelriTro.AlbeToFunctions()
        a.MasterFunctions = New WELMENIX.PDMasterFunctions()
        a.MasterFunctions.dbstringtype = "ODBC"
        Return a
    End Function

    <Fact>
    Public Sub CartTotalsAndStockCheckReadTheCartAndBothQuantities()
        Dim a = Odbc()
        TestWeb.HiddenStop(Sub() a.getOrderVariables("", "", "5"))
        Assert.Equal("select * from PDTCART where CARTID=5 order by PRODUCTSORT asc", a.rscom.CommandText)
        a.stopoos = "Y"
        TestWeb.HiddenStop(Sub() a.checkinventory("5"))
        Assert.StartsWith("select p.PRODUCTID, p.PRODNAME, c.QUANTITY as CARTQTY, p.QUANTITY, p.DISABLE from PDTCART", a.rscom.CommandText)
    End Sub

    <Fact>
    Public Sub CustomNumberFormatsForceTheShopCulture()
        Dim a As New VelriTro.AlbeToFunctions()
        Dim before = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
            a.SkipNumberFormat = "1"
            a.setPDshopculture()
            Assert.Equal("en-GB", Threading.Thread.CurrentThread.CurrentCulture.Name)
            a.numsep1 = "." : a.numdec1 = "," : a.numdec2 = "."
            a.cursep1 = "." : a.curdec1 = "," : a.curdec2 = "."
            Assert.Equal("1234.56", a.SaveNum("1.234,56"))
            Assert.Equal("1234.56", a.savecurr("1.234,56"))
            a.currrate = 1
            Assert.Equal("-12,50", a.showcurr("-12.5"))
            Assert.Equal("-0,50", a.showcurr("-0.5"))
            Assert.Equal("-1.234,50", a.showNumC("-1234.5"))
            Assert.Equal("-0,5", a.shownum("-0.5"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = before
        End Try
    End Sub

    <Fact>
    Public Sub ExpiryMonthsAreTwoDigitNumbers()
        Dim months = New VelriTro.AlbeToFunctions().getmonths()
        Assert.Equal(12, months.Count)
        Assert.Equal("01", months(0))
        Assert.Equal("12", months(11))
    End Sub
End Class
