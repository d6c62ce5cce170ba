' Stand-in for the project's missing string table. The strings that the code reads by id are
' hidden from a reader and stay hidden: this class decodes nothing and holds no text. Every call
' stops with an exception that names the id, so a run ends visibly at the first hidden string.
Namespace App.Resources
    Public Class StringTable
        Public Shared Function GetString(ByVal id As Integer) As String
            Throw New NotSupportedException("StringTable stand-in: hidden string " & id & " is not available")
        End Function
    End Class
End Namespace
