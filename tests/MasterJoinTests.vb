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
End Class
