' One short test for each shop and admin job, on the real classes prepared as a page prepares them (no HttpContext).
' A reader given SQL with no connection stops at its hidden error text and keeps the SQL in rscom;
' a fill with no connection fails in the adapter, so only the routine's frames show how far it got.
' The cart, checkout addresses, card rules, database set-up, settings, orders and re-encryption also have tests in the
' join test files.
Public Class JobTests
    Private Shared Function Page() As VelriTro.AlbeToFunctions
        Dim a As New VelriTro.AlbeToFunctions()
        a.MasterFunctions = New WELMENIX.PDMasterFunctions()
        a.MasterFunctions.dbstringtype = "ODBC"
        a.MasterFunctions.dbtype = "mysql"
        Return a
    End Function

    ' The stack of the adapter's failure when a routine hands its SQL to an ODBC fill.
    Private Shared Function FillStack(ByVal work As Action) As String
        Return Assert.ThrowsAny(Of InvalidOperationException)(work).StackTrace
    End Function

    <Fact>
    Public Sub CategoryItemAndCustomUrlsFollowTheRewriteSetting()
        Dim a = Page()
        Assert.Equal("/category.aspx?iCat=3", a.getcategoryurl(3, "Hats", "hats"))
        a.urlrewriteon = "Y"
        Assert.Equal("/category/hats/", a.getcategoryurl(3, "Hats", "hats"))
        Assert.Equal("/item/cap/", a.getitemurl(4, "Cap", "cap"))
        Assert.Equal("/custom.aspx?iId=5", a.getcustomurl(5, "About", ""))
        Assert.Equal("my-page", a.checkmetaurl("-My%20Page-"))
        Assert.Null(a.formerror)
        a.checkmetaurl("my.page")
        Assert.Equal("<li>No spaces or special characters other than '-' are allowed in the file name.</li>", a.formerror)
    End Sub

    <Fact>
    Public Sub CategoryListAndSortBoxReachTheirHiddenTexts()
        Dim a = Page()
        Assert.Null(a.bindcategoryitemssimple("x"))
        Assert.Equal(129338, TestWeb.HiddenStop(Sub() a.bindcategoryitemssimple("4")))
        Assert.Equal(25205, TestWeb.HiddenStop(Sub() a.getSortbyHtml()))
        a.thisismobilepage = 1
        Assert.Equal("", a.getSortbyHtml())
    End Sub

    <Fact>
    Public Sub QuantityPriceTiersAreReadForTheItem()
        Dim a = Page()
        Assert.Equal(21382, TestWeb.HiddenStop(Sub() a.getitemprice("7", 2, 10, 9, "0")))
        Assert.Equal("select * from PDQTYDISCOUNT where itemid=7 order by quantity", a.rscom.CommandText)
    End Sub

    <Fact>
    Public Sub BestSellerCountReachesTheDataLayer()
        Dim a = Page()
        Dim stack = FillStack(Sub() a.dobestsellers("2024-01-01", "2024-02-01", "_AnySts_", 0))
        Assert.Contains("AlbeToFunctions.FillDataSet2_ODBC", stack)
        Assert.Contains("AlbeToFunctions.dobestsellers", stack)
        Assert.Equal(21771, TestWeb.HiddenStop(Sub() a.getfeatureditems("ritemocperpage")))
        ' On the site's database (test.sh starts it), in temporary tables of this connection: each product gets the
        ' quantities of its order lines.
        Dim config As New System.Xml.XmlDocument()
        config.Load(IO.Path.Combine(AppContext.BaseDirectory, "../../../../web/web.config"))
        a.MasterFunctions.dbstring = config.SelectSingleNode("//add[@key='dbstring']/@value").Value
        a.MasterFunctions.opendb_ODBC()
        For Each statement In {"create temporary table pdgeneral (pdid int, numsold decimal(9,2), orderdate date)",
                         "create temporary table orders (orderid int, processdate date, orderstatus varchar(9))",
                         "create temporary table pdorders (orderid int, pdprodid int, pdprice decimal(9,2), pdorder int)",
                         "insert into pdgeneral values (1, 0, '2024-01-05')", "insert into orders values (10, '2024-01-10', 'x')",
                         "insert into pdorders values (10, 1, 9.5, 3), (10, 1, 9.5, 2)"}
            a.sqlexecute(statement)
        Next
        Assert.Equal(1, a.dobestsellers("2024-01-01", "2024-02-01", "_AnySts_", 0))
        Assert.Equal(5D, CDec(New System.Data.Odbc.OdbcCommand("select numsold from pdgeneral", a.MasterFunctions.dbconn).ExecuteScalar()))
        a.MasterFunctions.dbconn.Close()
    End Sub

    <Fact>
    Public Sub QuickSearchSelectsOnlyFieldNames()
        Dim a = Page()
        Assert.Equal("name,price", a.getSelectSql(a.getSearchSelectArr("name<>price")))
        Assert.Null(a.formerror)
        a.getSearchSelectArr("name<>drop table")
        Assert.Equal("Invalid fields were passed to the function:bindquicksearch", a.formerror)
    End Sub

    <Fact>
    Public Sub WishlistPurchaseReadsTheWishlistRows()
        Dim a = Page()
        Assert.Equal(21382, TestWeb.HiddenStop(Sub() a.buywishlistitem("5", "6")))
        Assert.Equal("SELECT * FROM cart WHERE cartCompleted=0 AND cartOrdernum='wishlist6' AND cartOrderDate='6'", a.rscom.CommandText)
    End Sub

    <Fact>
    Public Sub SignInReadsTheCustomerAndShortOrderKeysFail()
        Dim a = Page()
        Assert.Equal(21382, TestWeb.HiddenStop(Sub() a.signUserIn("12", "")))
        Assert.Equal("select * from customers where customerid=12", a.rscom.CommandText)
        Assert.Equal("no", a.isOrderKeyValid("7", "short"))
    End Sub

    <Fact>
    Public Sub OrderLinkReadsTheOrderForItsKey()
        Dim a = Page()
        Assert.Equal(21382, TestWeb.HiddenStop(Sub() a.getorderlink("7")))
        Assert.Equal("SELECT customerid,orderDate From orders where orderid=7", a.rscom.CommandText)
    End Sub

    <Fact>
    Public Sub CarrierRateAddsHandlingAndKeepsTheMinimum()
        Dim a = Page()
        a.xmlservice.Add("GND")
        a.xmlcharge.Add(5.0)
        Assert.Equal(6.0, a.getshippingrate(10, 2, 1, 3, "", 0, 1, "UPS", "gnd"))
        Assert.Equal(10.0, a.getshippingrate(10, 2, 1, 3, "", 10, 1, "UPS", "gnd"))
        Assert.Equal(-9.0, a.getshippingrate(10, 2, 1, 3, "", 0, 1, "UPS", "air"))
    End Sub

    <Fact>
    Public Sub TaxCloudLookupIsOffOrStopsAtTheLicenceGate()
        Dim a = Page()
        Assert.Equal(0.0, a.dotaxcloudlookup(5))
        a.tcen = 1
        Assert.Equal(7285, TestWeb.HiddenStop(Sub() a.dotaxcloudlookup(5)))
    End Sub

    <Fact>
    Public Sub OrderNotesAndGiftCertificatesReadTheOrder()
        Dim a = Page()
        Assert.Equal("", a.getordernotes("5", "6"))
        a.notes3en = 1
        Assert.Equal(21382, TestWeb.HiddenStop(Sub() a.getordernotes("5", "6")))
        Assert.Equal("select notes3 from orders where orderid = 6", a.rscom.CommandText)
        Assert.Equal(21382, TestWeb.HiddenStop(Sub() a.updategcstatus("6")))
        Assert.Equal("select cartid from orders where orderid = 6", a.rscom.CommandText)
    End Sub

    <Fact>
    Public Sub CardNumberIsMaskedAndTheGatewayIsGated()
        Dim a = Page()
        Assert.Equal("4111111111111111", a.hideccno("4111111111111111"))
        a.hidecc = 1
        Assert.Equal("***********1111", a.hideccno("4111111111111111"))
        Assert.Equal("xmArFAfwF0g", a.hideccno("12/25"))
        Assert.Equal(158919, TestWeb.HiddenStop(Sub() a.Authorizenet()))
    End Sub

    <Fact>
    Public Sub PlacingTheOrderReadsItsCounterAndLines()
        Dim a = Page()
        Assert.Equal(21382, TestWeb.HiddenStop(Sub() a.getorderno()))
        Assert.Equal("select ordercounter from addresses", a.rscom.CommandText)
        Assert.Equal(21382, TestWeb.HiddenStop(Sub() a.updateinventory("7")))
        Assert.Equal("select ZProductid,ZType,ZInventory,ZQty,Zcode,Zorderid from OrderDetail where ZOrderid = 7", a.rscom.CommandText)
    End Sub

    <Fact>
    Public Sub AffiliateEventsAreLoggedOnlyWhenOn()
        Dim a = Page()
        a.LogAffilEvent(4, "9", "note")
        Assert.Null(a.pdeventdata)
        a.affileventlog = "Y"
        a.LogAffilEvent(4, "9", "note")
        Assert.Equal(String.Join(Chr(31), "3", "4", "0", "9", "note"), a.pdeventdata)
    End Sub

    <Fact>
    Public Sub VersionNameAndGatedAnalytics()
        Dim a = Page()
        a.pdvername = "Shop "
        Assert.Equal("Shop " & a.getversion(), a.getversionname())
        Assert.Matches("^Shop \d+\.\d{3}$", a.getversionname())
        Assert.Equal(7285, TestWeb.HiddenStop(Sub() a.getgoogleanalyticshtml()))
    End Sub

    <Fact>
    Public Sub PageDatabaseSetupRefusesInDemoAndPassesTheMastersRefusalBack()
        Dim a = Page()
        a.MasterFunctions.demomode = "YES"
        Assert.Equal("", a.testdb())
        Assert.Equal("You cannot save changes while in demo mode", a.formerror)
        a.demomode = "YES"
        a.dbformat()
        Assert.Equal("This operation cannot be performed in demo mode", a.formerror)
    End Sub

    <Fact>
    Public Sub CategoryTreeIsReadUpwardsAndDemoCopiesNothing()
        Dim a = Page()
        Assert.Equal(21382, TestWeb.HiddenStop(Sub() a.getsinglecategorytreeastext("4")))
        Assert.Equal("SELECT sCatname, nParentcatid FROM Categories WHERE nCatid = 4", a.rscom.CommandText)
        a.demomode = "YES"
        Assert.Equal(8, a.makecopyofitem("8"))
    End Sub

    <Fact>
    Public Sub AdminSearchTakesOnlyPlainFieldNames()
        Dim a = Page()
        Assert.True(a.isdbfieldname("price"))
        Assert.False(a.isdbfieldname("fromdate"))
        Assert.False(a.isdbfieldname("a b"))
        Assert.False(a.isdbfieldname("averyveryverylongname"))
    End Sub

    <Fact>
    Public Sub OrdersReportTakesValidDatesToTheDataLayer()
        Dim a = Page()
        Dim stack = FillStack(Sub() a.bindordersreport("2024-01-01", "2024-02-01", "All"))
        Assert.Contains("AlbeToFunctions.FillDataSet_ODBC", stack)
        Assert.Contains("AlbeToFunctions.bindordersreport", stack)
        Assert.Equal(209990, TestWeb.HiddenStop(Sub() a.bindordersreport("2024-13-45", "2024-02-01", "All")))
    End Sub

    <Fact>
    Public Sub ExportAndFileRoutinesStopAtTheirLicenceGate()
        Dim a = Page()
        Assert.Equal(158919, TestWeb.HiddenStop(Sub() a.adminexport()))
        Assert.Equal(116350, TestWeb.HiddenStop(Sub() a.startDownload("a", "b")))
        Assert.Equal(116350, TestWeb.HiddenStop(Sub() a.adminDeleteFile("a", "b")))
    End Sub

    <Fact>
    Public Sub ActivationRefusesAnEmptyOrShortLogin()
        Dim a = Page()
        Assert.Equal(43956, TestWeb.HiddenStop(Sub() a.activatepdshop("", "p")))
        Assert.Equal(44001, TestWeb.HiddenStop(Sub() a.activatepdshop("abc", "p")))
    End Sub

    <Fact>
    Public Sub DataFileGoesToAPhysicalPathWithItsSequenceAtTheStar()
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "log:" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Try
            Page().WriteDataToFile("export*.csv", dir & "/", "a,b")
            Dim files = IO.Directory.GetFiles(dir)
            Assert.Single(files)
            Assert.Matches("^export\d+\.csv$", IO.Path.GetFileName(files(0)))
            Assert.Equal("a,b" & Environment.NewLine, IO.File.ReadAllText(files(0)))
        Finally
            IO.Directory.Delete(dir, True)
        End Try
    End Sub
End Class
