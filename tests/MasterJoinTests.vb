' Joins between the plain parts of the master class and the pages, on the real classes.
Public Class MasterJoinTests
    Private ReadOnly master As New WELMENIX.PDMasterFunctions()

    <Fact>
    Public Sub ColumnTypesMapAlikeForEveryProvider()
        master.dbstringtype = "SQLSERVER"
        Assert.Equal("varchar(250)", master.getColumnType("name", "adVarWChar"))
        Assert.Equal("smalldatetime", master.getColumnType("made", "adDate"))
        master.dbstringtype = "OLEDB"
        Assert.Equal("currency", master.getColumnType("price", "adCurrency"))
        Assert.Equal("smalldatetime", master.getColumnType("made", "DBTYPE_DATE"))
        master.dbtype = "msaccess"
        Assert.Equal("int", master.getColumnType("qty", "adInteger"))
        Assert.Equal("smalldatetime", master.getColumnType("made", "DBTYPE_DBTIMESTAMP"))
    End Sub

    <Fact>
    Public Sub SetupWritersUseTheMerchantsRootTheReadersOpen()
        Dim doc As New System.Xml.XmlDocument()
        doc.LoadXml("<Merchants><Shop><Tax>1</Tax></Shop></Merchants>")
        master.OpenSetupDataWriter("PDsetupdata", "Shop")
        Assert.Equal(1, doc.SelectNodes(master.Adddatanode).Count)
        master.OpenSetupDataWriter("PDsetupdata", "")
        Assert.Equal(1, doc.SelectNodes(master.Adddatanode).Count)
        master.OpenXmlDataWriter("pditem", "xmldata", "Shop", 1)
        Assert.Equal(1, doc.SelectNodes(master.Adddatanode).Count)
    End Sub

    <Fact>
    Public Sub PasswordFieldIsHashedWithItsSalt()
        master.passtype = "up"
        master.AddData_Encrypt("password", "secret")
        Assert.Equal(master.sha256hash(master.password_saltvalue, "secret"), master.password_hashvalue)
        Dim albe As New VelriTro.AlbeToFunctions()
        albe.MasterFunctions = master
        albe.OpenDataWriter("adminusers")
        albe.AddData("password", "secret", "x")
        Assert.Equal("password_salt", albe.AddDatafields(1))
        Assert.Equal("x", albe.AddDatatypes(1))
        Assert.Equal(master.sha256hash(albe.AddDatavalues(1), "secret"), albe.AddDatavalues(0))
    End Sub

    <Fact>
    Public Sub RecryptKeyIsUsedWhileTheFlagIsOn()
        master.tempcryptpass = "newkey"
        master.usetempcryptpass = "yes"
        Assert.NotEqual("abc", master.pdcrypt("abc"))
        Assert.Equal("abc", master.pdcrypt(master.pdcrypt("abc")))
        Assert.Equal("Zoë 4111", master.DecryptTripleDES(master.EncryptTripleDES("Zoë 4111")))
    End Sub

    <Fact>
    Public Sub RecryptStartPassesTheDemoRefusalBack()
        Dim albe As New VelriTro.AlbeToFunctions()
        albe.MasterFunctions = master
        albe.pdrecrypttool = "Y"
        master.demomode = "YES"
        albe.dorecryptstart("newkey")
        Assert.Equal("ERROR_noprivileges", albe.formerror)
    End Sub

    <Fact>
    Public Sub DemoValueSetAtStartBlocksWrites()
        master.demomode = "YES"
        master.SaveData()
        Assert.Equal("Sorry, no changes can be saved while in demo mode.", master.formerror)
        master.dbtransform()
        Assert.Equal("Database updates disabled in demo mode", master.formerror)
        master.formerror = ""
        master.importcountries()
        master.importstates("0")
        Assert.Equal("This feature is disabled in demo mode.This function is unavailable in Demo mode.", master.formerror)
        Dim albe As New VelriTro.AlbeToFunctions()
        albe.demomode = "YES"
        albe.OpenDataWriter("orders")
        Assert.Equal("This function is disabled in demo mode.", albe.formerror)
    End Sub

    <Fact>
    Public Sub ResponseFilterWritesOnlyTheGivenBytes()
        Dim sink As New System.IO.MemoryStream()
        Dim filter As New WELMENIX.PDResponseFilter(sink, "[c]", "[h]")
        Dim buffer() As Byte = System.Text.Encoding.UTF8.GetBytes("xxxx<head>yyyy")
        filter.Write(buffer, 4, 6)
        Assert.Equal("[h]<head>", System.Text.Encoding.UTF8.GetString(sink.ToArray()))
    End Sub

    <Fact>
    Public Sub WholeAndNegativeAmountsAreGrouped()
        master.skipnumfmt = "false"
        master.cursep1 = ","
        master.curdec1 = "."
        Assert.Equal("1,234,567.00", master.showNumC("1234567"))
        Assert.Equal("-1,234.50", master.showNumC("-1234.5"))
    End Sub

    <Fact>
    Public Sub ImagesFolderDefaultHasOneTrailingSlash()
        Dim albe As New VelriTro.AlbeToFunctions()
        albe.getConfigSettings()
        Assert.Equal("/shopimages/", albe.pdimagesfolder)
    End Sub

    <Fact>
    Public Sub EveryDataBranchAnswersToOneDbstringtypeSpelling()
        Dim albe As New VelriTro.AlbeToFunctions()
        albe.MasterFunctions = master
        master.dbstringtype = "SQLSERVER"
        Assert.ThrowsAny(Of InvalidOperationException)(Sub() master.getDBschema("select 1"))
        Assert.ThrowsAny(Of InvalidOperationException)(Sub() albe.bindthissql("select 1"))
        Assert.ThrowsAny(Of InvalidOperationException)(Sub() albe.FillDataSet(New System.Data.DataSet(), "select 1", "t"))
        master.dbstringtype = "ODBC"
        albe.OpenDataWriter("orders")
        albe.AddData("qty", 1, "n")
        Assert.Contains("SaveData_ODBC", Record.Exception(Sub() albe.SaveData()).StackTrace)
    End Sub

    <Fact>
    Public Sub DefaultXmlAddsOnlyMissingNodes()
        master.dbDoc1 = New System.Xml.XmlDocument()
        master.dbDoc1.LoadXml("<directories><a>1</a></directories>")
        master.dbDoc2 = New System.Xml.XmlDocument()
        master.dbDoc2.LoadXml("<directories><a>2</a><b>3</b></directories>")
        master.dbxmlCompare()
        Assert.Equal("<directories><a>1</a><b>3</b></directories>", master.dbDoc1.OuterXml)
    End Sub
End Class
