Namespace Pages
    ''' <summary>
    ''' The shop's home page (shop folder, default.aspx): opens the shop, writes the page shell around the
    ''' page's content, closes the shop, and hands errors to the code's own error page.
    ''' </summary>
    Public Class ShopDefault
        Inherits VelriTro.AlbeToFunctions

        Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
            LoadAlbeTo()
            ' No column layout: the home page's content fills the middle column.
            getMasterHtml("")
            Response.Write(templateleft_html)
            Response.Write(templateright_html)
            UnLoadAlbeTo()
        End Sub

        Private Sub Page_Error(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Error
            AlbeToError()
        End Sub
    End Class
End Namespace
