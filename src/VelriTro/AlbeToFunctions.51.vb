Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Data.SqlClient
Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Returns True for empty or Nothing input, because Len and InStr both give zero for it.
    ''' </summary>
    Function isdbfieldname(ByVal strin As String) As Boolean
        ' Keywords match anywhere inside the text, so a name like "fromdate" is rejected.
        If (InStr(strin, "-") > 0) Or (Len(strin) > 15) Or (InStr(strin, "'") > 0) Or (InStr(strin, " ") > 0) _
            Or (InStr(strin, "select") > 0) Or (InStr(strin, "delete") > 0) Or (InStr(strin, "update") > 0) Or (InStr(strin, "drop") > 0) _
            Or (InStr(strin, "alter") > 0) Or (InStr(strin, "table") > 0) Or (InStr(strin, "from") > 0) Then
            isdbfieldname = False
        Else
            isdbfieldname = True
        End If
    End Function
End Class

End Namespace
