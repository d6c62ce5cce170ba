' Checks whether a string can be used as a database field name, rejecting it by length, by certain
' characters or by certain keywords.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Data.SqlClient
Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page
    Function isdbfieldname(ByVal strin As String) As Boolean
        ' Keywords match anywhere in the string regardless of case, so names like "FromDate" or
        ' "updated" are rejected, and any 16-character name fails on length alone.
        If (InStr(strin, "-") > 0) Or (Len(strin) > 15) Or (InStr(strin, "'") > 0) Or (InStr(strin, " ") > 0) _
            Or (InStr(strin, "select", CompareMethod.Text) > 0) Or (InStr(strin, "delete", CompareMethod.Text) > 0) Or (InStr(strin, "update", CompareMethod.Text) > 0) Or (InStr(strin, "drop", CompareMethod.Text) > 0) _
            Or (InStr(strin, "alter", CompareMethod.Text) > 0) Or (InStr(strin, "table", CompareMethod.Text) > 0) Or (InStr(strin, "from", CompareMethod.Text) > 0) Then
            isdbfieldname = False
        Else
            isdbfieldname = True
        End If
    End Function
End Class

End Namespace
