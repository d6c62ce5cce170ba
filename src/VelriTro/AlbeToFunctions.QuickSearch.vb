Imports System
Imports System.Data.SqlClient
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.HttpUtility

Namespace VelriTro
Partial Public Class AlbeToFunctions
Inherits System.Web.UI.Page

    Function bindquicksearch(ByVal ftable As String, ByVal ffield As String, ByVal fdata As String, ByVal fsearchfield As String, ByVal fsearchtype As String, ByVal fpagesize As Integer) As DataView
        Dim iCurrentPage, irecordcount As Integer
        Dim dset As DataSet
        Dim dview As DataView
        Dim strwhere As String
        Dim strselect As String
        Dim sSql, sSql1, sSql2 As Object
        Dim sSelectFields As Array
        Dim sWhereFields As Array
        Dim sSearchWords As Array
        Dim irowfetch As Object
        Dim searchcriteria As String = getrequest("searchcriteria")
        strwhere = searchcriteria
        searchtype = fsearchtype
        If searchtype = "AND" Or searchtype = "" Then
            searchtype = "AND"
        Else
            searchtype = "OR"
        End If

        sSearchWords = getSearchWordsArray(fdata)
        sSelectFields = getSearchSelectArr(ffield)
        If formerror <> "" Then
            Return Nothing
        End If
        sWhereFields = getSearchWhereArr(fsearchfield)
        If formerror <> "" Then
            Return Nothing
        End If
        sSql = getSelectSql(sSelectFields)
        If formerror <> "" Then
            Return Nothing
        End If
        sSql1 = getReplaceSql(ftable, sWhereFields, sSearchWords)
        If formerror <> "" Then
            Return Nothing
        End If
        sSql2 = getWhereSql(ftable, sWhereFields, sSearchWords)
        If formerror <> "" Then
            Return Nothing
        End If

        If searchcriteria = "" Then
            If MasterFunctions.dbtype = "sqlserver" Then
                irowfetch = "TOP 100 *"
            Else
                irowfetch = "*"
            End If
        Else
            Dim scheck As String = LCase(searchcriteria)
            scheck = Replace(scheck, "order", "")
            scheck = Replace(scheck, "desc", "")
            If isdbfieldname(scheck) = False Then
                formerror = "Invalid fields were passed to the function:bindquicksearch"
                Return Nothing
            End If
            irowfetch = "* " & FormatSqlText(searchcriteria) & ""
        End If
        If ftable = "products" And IsNumeric(Trim(fdata)) = False Then
            sSql2 = sSql2 & " AND fDeleted=0 AND fonsite=1"
        End If

        If MasterFunctions.dbtype = "sqlserver" Then
            sSql = "SELECT " & sSql & " " & sSql1 & " FROM " & ftable & " " & sSql2 & " ORDER BY " & sSql1 & " " & irowfetch
            strselect = "SELECT COUNT(*) FROM " & ftable & " " & sSql2 & ""
        Else
            sSql = "SELECT " & sSql & " FROM " & ftable & " " & sSql2 & " " & irowfetch
            strselect = "SELECT COUNT(*) FROM " & ftable & " " & sSql2 & ""
        End If

        Dim ipagecount As String = getrequest("page")
        If IsNumeric(ipagecount) = False Then ipagecount = ""
        If ipagecount = "" Then
            iCurrentPage = 1
        Else
            iCurrentPage = Convert.ToInt32(ipagecount)
        End If
        irecordcount = getScalar(strselect)
        recordcount = irecordcount
        If MasterFunctions.dbtype = "msaccess" Then
            sSql = sSql & " OFFSET " & (iCurrentPage * fpagesize) & ""
        Else
            Dim scriteria As String = " OFFSET " & (iCurrentPage * fpagesize) & " ROWS ONLY OPTION (RECOMPILE)"
            sSql = Replace(sSql, "*", scriteria)
        End If

        dset = New Data.DataSet()
        Dim fpagenum As Object = (iCurrentPage - 1) * fpagesize
        FillDataSetPaged(dset, sSql, "sites", fpagenum, fpagesize)
        dview = dset.Tables("sites").DefaultView
        bindquicksearch = dview
    End Function

    Function getSearchWordsArray(ByVal fdatain As String) As Array
        'format into words
        Dim fdata As Object = Trim(fdatain)
        pdsearchsymbol = ""
        If Left(fdata, 1) = "-" Then pdsearchsymbol = "-"
        If Left(fdata, 1) = "*" Then pdsearchsymbol = "*"
        If Left(fdata, 1) = "~" Then pdsearchsymbol = "~"
        If Left(fdata, 2) = "<=" Then pdsearchsymbol = "<="
        If Left(fdata, 2) = ">=" Then pdsearchsymbol = ">="
        fdata = Replace(fdata, "<=", "")
        fdata = Replace(fdata, ">=", "")
        fdata = Replace(fdata, "<>", "")
        fdata = Replace(fdata, "><", "OR")
        fdata = Replace(fdata, "<>", "")
        fdata = Replace(fdata, "<", "")
        fdata = Replace(fdata, ">", "")
        fdata = Replace(fdata, "(", "")
        fdata = Replace(fdata, ")", "")
        fdata = Replace(fdata, "-", "")
        fdata = Replace(fdata, "*", "")
        fdata = Replace(fdata, "~", "")
        If pdsearchsymbol <> "-" Then
            fdata = Replace(fdata, "-", "<>")
        End If
        Dim farraysearchwords As Object = Split(fdata, "<>")
        Dim i As Object
        For i = 0 To UBound(farraysearchwords)
            farraysearchwords(i) = FormatSqlText(Trim(farraysearchwords(i))) & ""
        Next
        getSearchWordsArray = farraysearchwords
    End Function

    Function getSearchSelectArr(ByRef ffield As String) As Array
        Dim sSelectFields As Object = ""
        Dim i As Object

        Dim farrayselfields As Object = Split(ffield, "<>")
        For i = 0 To UBound(farrayselfields)
            If isdbfieldname(farrayselfields(i)) = False Then
                formerror = "Invalid fields were passed to the function:bindquicksearch"
                Return farrayselfields
            End If
            sSelectFields = "ok"
        Next
        If sSelectFields = "" Then
            formerror = "Invalid fields were passed to the function:bindquicksearch"
            Return farrayselfields
        End If
        getSearchSelectArr = farrayselfields
    End Function

    Function getSearchWhereArr(ByRef ffield As String) As Array
        Dim sSelectFields As Object = ""
        Dim i As Object

        Dim farrayselfields As Object = Split(ffield, "<>")
        For i = 0 To UBound(farrayselfields)
            If isdbfieldname(farrayselfields(i)) = False Then
                formerror = "Invalid dbfields were passed to the function:bindquicksearch"
                Return farrayselfields
            End If
            sSelectFields = "ok"
        Next
        If sSelectFields = "" Then
            formerror = "Invalid fields were passed to the function:bindquicksearch"
            Return farrayselfields
        End If
        getSearchWhereArr = farrayselfields
    End Function

    Function getSelectSql(ByVal sSelectFields As Array) As String
        Dim i As Object
        Dim s As Object = ""
        For i = 0 To UBound(sSelectFields)
            If sSelectFields(i) <> "Select" Then
                s = s & sSelectFields(i)
                If i <> UBound(sSelectFields) Then
                    s = s & ","
                End If
            End If
        Next
        getSelectSql = s
    End Function
End Class
End Namespace
