' Rewrites bracketed column-type tokens in a SQL type string to suit the database kind held in
' dbtype, and returns the rewritten string.
Imports Microsoft.VisualBasic
Imports WELMENIX.PDMasterFunctions
Namespace WELMENIX
Partial Public Class PDMasterFunctions
    Inherits System.Web.UI.Page
#Region "Database Objects"
    Public Function GetcolumnTypeSql(ByVal ftype As String) As String
        ' Any dbtype other than these two exact strings falls to the last branch.
        If dbtype = "sqlserver" Then
            ' Only this branch drops the brackets from int, so "[int] NULL" becomes "int NULL".
            ftype = Replace(ftype, "[int]", "int")
            ftype = Replace(ftype, "[bit]", "[bit]")
            ftype = Replace(ftype, "[varchar]", "[varchar]")
            ftype = Replace(ftype, "[text]", "[text]")
            ftype = Replace(ftype, "[datetime]", "[datetime]")
        ElseIf dbtype = "sqlserver2012" Then
            ftype = Replace(ftype, "[int]", "[int]")
            ftype = Replace(ftype, "[bit]", "[bit]")
            ftype = Replace(ftype, "[varchar]", "[varchar]")
            ' Each [text] token becomes [varchar](max), so "[text] NULL" returns "[varchar](max)
            ' NULL".
            ftype = Replace(ftype, "[text]", "[varchar](max)")
            ftype = Replace(ftype, "[datetime]", "[datetime]")
            ftype = Replace(ftype, "[varchar](max)", "[varchar](max)")
            ftype = Replace(ftype, "[text]", "[varchar](max)")
        Else
            ftype = Replace(ftype, "[int]", "[int]")
            ' In the fallback branch a bit column is declared as tinyint, so "[bit]" returns
            ' "[tinyint]".
            ftype = Replace(ftype, "[bit]", "[tinyint]")
            ftype = Replace(ftype, "[varchar]", "[varchar]")
            ftype = Replace(ftype, "[text]", "[text]")
            ftype = Replace(ftype, "[datetime]", "[datetime]")
        End If
        Return ftype
    End Function
#End Region

End Class
End Namespace
