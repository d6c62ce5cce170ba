' The start over HTTP, against the site that start.sh serves on 127.0.0.1:8080.
Public Class HostTests
    Private Shared Function GetPage(ByVal path As String) As String
        Dim client As New System.Net.WebClient()
        Try
            Return client.DownloadString("http://127.0.0.1:8080" & path)
        Catch ex As System.Net.WebException When ex.Response IsNot Nothing
            Using reader As New System.IO.StreamReader(ex.Response.GetResponseStream())
                Return reader.ReadToEnd()
            End Using
        End Try
    End Function

    ' Each home page runs the real classes through the plain start (the master's getdbvars) up to the first
    ' hidden string, and the code's own error page (AlbeToError) shows that stop with the routines' frames.
    <Fact>
    Public Sub HomePagesRunTheStartUpToTheFirstHiddenString()
        For Each p In {New String() {"/shop/default.aspx", "VelriTro.AlbeToFunctions.LoadAlbeTo", "Pages.ShopDefault.Page_Load"},
                       New String() {"/PDadmin/default.aspx", "VelriTro.AlbeToFunctions.LoadPDadmin", "Pages.AdminDefault.Page_Load"}}
            Dim html As String = GetPage(p(0))
            Assert.Contains("Error Stack", html)
            Assert.Contains("hidden string 2142 is not available", html)
            Assert.Contains("at WELMENIX.PDMasterFunctions.fixfolderpaths", html)
            Assert.Contains("at WELMENIX.PDMasterFunctions.getdbvars", html)
            Assert.Contains("at " & p(1), html)
            Assert.Contains("at " & p(2), html)
        Next
    End Sub
End Class
