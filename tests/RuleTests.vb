' Plain rules that the jobs rest on, called in-process on the real classes.
Public Class RuleTests
    Private ReadOnly albe As New VelriTro.AlbeToFunctions()
    Private ReadOnly master As New WELMENIX.PDMasterFunctions()

    <Fact>
    Public Sub CardNumberPassesOnlyTheLuhnCheckAndNoBlockedNumber()
        Assert.True(albe.checkcc("4111111111111111"))
        Assert.True(albe.checkcc(" 79927398713 "))
        Assert.False(albe.checkcc("4111111111111112"))
        Assert.False(albe.checkcc("4111-1111"))
        Assert.False(albe.checkcc("4234567891011"))
    End Sub

    <Fact>
    Public Sub CardExpiryHoldsThroughItsWholeMonth()
        Dim today As Date = Date.Today
        Assert.True(albe.checkexp(New Date(today.Year, today.Month, 1).ToString("yyyy-MM-dd")))
        Assert.True(albe.checkexp(today.AddYears(1).ToString("yyyy-MM-dd")))
        Assert.False(albe.checkexp(today.AddMonths(-1).ToString("yyyy-MM-dd")))
        Assert.False(albe.checkexp("not a date"))
    End Sub

    <Fact>
    Public Sub DomainIsCutFromAUrlAtTheFirstSlashOrColon()
        Assert.Equal("example.com", master.getdomainfromurl("https://www.Example.com/shop/"))
        Assert.Equal("localhost", master.getdomainfromurl("http://localhost:8080/shop/"))
    End Sub

    <Fact>
    Public Sub MissingTextGivesAnEmptyValue()
        Assert.Equal("", albe.fixDelim(DBNull.Value))
        Assert.Equal("xy", master.getatag("a", "<a>xy</a>"))
        Assert.Equal("", master.getatag("a", "<a>xy"))
    End Sub

    <Fact>
    Public Sub FolderSettingGetsATrailingSlash()
        Assert.Equal("store/", albe.fixfolderpaths("store", "/shop/"))
        Assert.Equal("", albe.fixfolderpaths("/", "/shop/"))
    End Sub

    <Fact>
    Public Sub HashesAreLowerCaseHexOfTheSaltedText()
        Assert.Equal("5e884898da28047151d0e56f8dc6292773603d0d6aabbdd62a11ef721d1542d8", master.sha256hash("pass", "word"))
        Assert.Equal("5f4dcc3b5aa765d61d8327deb882cf99", master.md5hash("password"))
    End Sub
End Class
