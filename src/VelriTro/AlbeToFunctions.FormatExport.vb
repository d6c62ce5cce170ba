' Formats one export field: non-empty text is wrapped in a table string with inner copies of it
' replaced, and every field after a row's first gets a leading string.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data.SqlClient
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    Public Function formatexport(ByVal strin) As String
        Dim thestr As String

        ' Appending empty text turns Nothing into an empty string before the comparison.
        strin = strin & ""
        If strin <> "" Then
            thestr = StringTable.GetString(24837) & Replace(strin, StringTable.GetString(24837), StringTable.GetString(184102)) & StringTable.GetString(24837)
        Else
            thestr = ""
        End If

        ' Only the row's first field skips the prefix; switching exportrowstart here makes later
        ' fields get it.
        If (exportrowstart = StringTable.GetString(1408)) Then
            exportrowstart = StringTable.GetString(2182)
        Else
            thestr = StringTable.GetString(24834) & thestr
        End If
        Return thestr
    End Function

End Class
End Namespace
