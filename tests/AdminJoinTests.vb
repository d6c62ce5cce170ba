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
    Public Sub SetupAndLanguageXmlShareTheMastersRootWithTheWriter()
        Dim albe As New VelriTro.AlbeToFunctions()
        albe.setupxmldoc = New System.Xml.XmlDocument()
        albe.setupxmldoc.LoadXml("<Merchants><Core><storename>S</storename></Core><PPC><mode>t</mode></PPC></Merchants>")
        albe.ChangeSetupDataReaderNode("PPC")
        Assert.Equal("t", albe.ReadSetupData("mode"))
        albe.OpenSetupDataWriter("setupxml", "Core")
        Assert.Equal(1, albe.setupxmldoc.SelectNodes(albe.Adddatanode).Count)
        albe.langxmldoc = New System.Xml.XmlDocument()
        albe.langxmldoc.LoadXml("<Merchants><buttons><buy>B</buy></buttons></Merchants>")
        albe.openlangnode("buttons")
        Assert.Equal("B", albe.Readlangtag("buy"))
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
End Class
