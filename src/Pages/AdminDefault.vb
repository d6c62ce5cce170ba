Namespace Pages
    ''' <summary>
    ''' The admin's home page (admin folder, default.aspx): opens the admin at level 0, where no sign-in is
    ''' needed yet, closes it, and hands errors to the code's own error page.
    ''' </summary>
    Public Class AdminDefault
        Inherits VelriTro.AlbeToFunctions

        Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
            LoadPDadmin(0)
            UnloadPDadmin()
        End Sub

        Private Sub Page_Error(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Error
            AlbeToError()
        End Sub
    End Class
End Namespace
