' The plain joins of the admin jobs, called in-process on the real classes.
Public Class AdminJoinTests

    <Fact>
    Public Sub CurrentMinutesCountDayHourAndMinute()
        Dim albe As New VelriTro.AlbeToFunctions()
        Dim before As DateTime = DateTime.Now
        Dim m As Integer = albe.getCurrentMinutes()
        Dim after As DateTime = DateTime.Now
        Assert.InRange(m, before.DayOfYear * 1440 + before.Hour * 60 + before.Minute, after.DayOfYear * 1440 + after.Hour * 60 + after.Minute)
    End Sub

    <Fact>
    Public Sub SetupXmlSharesTheMastersRootWithTheWriter()
        Dim albe As New VelriTro.AlbeToFunctions()
        albe.setupxmldoc = New System.Xml.XmlDocument()
        albe.setupxmldoc.LoadXml("<Merchants><Core><storename>S</storename></Core><PPC><mode>t</mode></PPC></Merchants>")
        albe.ChangeSetupDataReaderNode("PPC")
        Assert.Equal("t", albe.ReadSetupData("mode"))
        albe.OpenSetupDataWriter("setupxml", "Core")
        Assert.Equal(1, albe.setupxmldoc.SelectNodes(albe.Adddatanode).Count)
    End Sub

    <Fact>
    Public Sub ParameterSaveWritesBracketedFieldsAndPositionalMarks()
        Dim albe As New VelriTro.AlbeToFunctions()
        albe.MasterFunctions = New WELMENIX.PDMasterFunctions()
        albe.OpenDataWriter("items where id=4")
        albe.AddData("name", "a", "text") : albe.AddData("qty", "2", "Num")
        Try : albe.SaveDataParameters() : Catch : End Try
        Assert.Equal("update items set [name] = ?, [qty] = ? where id=4", albe.sql)
        albe.OpenDataWriter("items")
        albe.AddData("name", "a", "text") : albe.AddData("qty", "2", "Num")
        Try : albe.SaveDataParameters() : Catch : End Try
        Assert.Equal("insert into items ([name], [qty]) values (?, ?)", albe.sql)
    End Sub

    <Fact>
    Public Sub AdminOrderLinkIsPlainWhenSecureUrlsAreOff()
        Dim albe As New VelriTro.AlbeToFunctions()
        albe.pdurl = "http://a" : albe.pdsslurl = "https://a" : albe.pdadminfolder = "/admin"
        albe.urlen = "2"
        Assert.Equal("http://a/admin/shoporder.aspx?t=7", albe.getadminorderlink("7"))
        albe.urlen = "YES"
        Assert.Equal("https://a/admin/shoporder.aspx?t=7", albe.getadminorderlink("7"))
    End Sub

    <Fact>
    Public Sub CategoryConflictWalksUpTheParentChainByCategoryId()
        Dim albe As New VelriTro.AlbeToFunctions()
        albe.MasterFunctions = New WELMENIX.PDMasterFunctions()
        Dim t As New System.Data.DataTable()
        t.Columns.Add("cat_id", GetType(Integer)) : t.Columns.Add("name") : t.Columns.Add("parentid", GetType(Integer))
        t.Rows.Add(5, "b", 3) : t.Rows.Add(3, "a", 0)
        albe.ReadDataItem = t.CreateDataReader()
        Assert.NotEqual("", albe.checkforcategoryconflict(3, 5))
        albe.ReadDataItem = t.CreateDataReader()
        Assert.Equal("", albe.checkforcategoryconflict(7, 5))
    End Sub

    <Fact>
    Public Sub AdminPasswordAsSavedIsWhatSignInVerifies()
        Dim master As New WELMENIX.PDMasterFunctions()
        master.passtype = "up"
        Dim albe As New VelriTro.AlbeToFunctions()
        albe.MasterFunctions = master
        albe.OpenDataWriter("adminusers where adminuserid=1")
        albe.AddData("password", "Secret1", "x")
        Dim t As New System.Data.DataTable()
        For Each f In albe.AddDatafields : t.Columns.Add(CStr(f)) : Next
        t.Rows.Add(albe.AddDatavalues.ToArray())
        master.ReadDataItem = t.CreateDataReader()
        Assert.True(master.passwordverified("adminusers", "1", "Secret1"))
        master.ReadDataItem = t.CreateDataReader()
        Assert.False(master.passwordverified("adminusers", "1", "secret1"))
    End Sub

    <Fact>
    Public Sub LanguageTextsComeFromTheSetupRowsLanguageColumn()
        Dim albe As New VelriTro.AlbeToFunctions()
        albe.MasterFunctions = New WELMENIX.PDMasterFunctions()
        Dim t As New System.Data.DataTable()
        t.Columns.Add("langxml")
        t.Rows.Add("<Merchants><buttons><buy>B</buy></buttons></Merchants>")
        albe.ReadDataItem = t.CreateDataReader()
        Assert.True(albe.openlangnode("buttons"))
        Assert.Equal("B", albe.Readlangtag("buy"))
    End Sub

    <Fact>
    Public Sub ReportDatesAreQuotedOnMysqlAndHashedOnAccess()
        Dim albe As New VelriTro.AlbeToFunctions()
        albe.MasterFunctions = New WELMENIX.PDMasterFunctions()
        albe.MasterFunctions.dbtype = "mysql"
        Assert.Equal("'2026-01-02'", albe.fixsqldate("2026-01-02"))
        albe.MasterFunctions.dbtype = "msaccess"
        Assert.Equal("#2026-01-02#", albe.fixsqldate("2026-01-02"))
    End Sub
End Class
