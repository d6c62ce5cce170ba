Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Mail
Imports System.data.oledb
Imports System.data.sqlclient
Imports System.Math
Imports System.Net.Mail.MailMessage
Imports System.Net.Mail.smtpClient
Imports System.Net.Networkinformation.ping

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page
    Public Function Getsearchsql() As String
        Dim j As Integer
        Dim k As Integer
        Dim keywords As String
        keywords = getrequest("qu")
        Dim keywords2 As String
        keywords2 = getrequest("items")
        Dim arrTemp As Array
        Dim strStringText As String
        strStringText = ""
        If keywords2 = "" Then
            keywords2 = "allwords"
        End If
        If keywords <> "" Then
            'remove some sql code
            keywords = Trim(keywords)
            keywords = Replace(keywords, "'", "")
            keywords = Replace(keywords, "=", "")
            keywords = Replace(keywords, "/", "")
            keywords = Replace(keywords, "\", "!")
            keywords = Replace(keywords, "&", "")
            keywords = Replace(keywords, "?", "")
            keywords = Replace(keywords, """", "")
            keywords = Replace(keywords, "<", "")
            keywords = Replace(keywords, ">", "")
            keywords = Replace(keywords, "%22", "")
            keywords = Replace(keywords, ";", "")
            keywords = Replace(keywords, "%", "")
            keywords = Replace(keywords, "!", "'")
            'split into array of keywords
            arrTemp = Split(keywords, "'")
            strStringText = ""
            Dim swn As String
            If MasterFunctions.dbtype = "sqlserver" Then swn = "N" Else swn = ""
            k = 0
            For j = 0 To UBound(arrTemp)
                arrTemp(j) = FormatSqlText(Trim(arrTemp(j))) & ""
                If arrTemp(j) <> "" And k < 10 Then
                    If keywords2 = "exactphrase" Or keywords2 = "allwords" Then
                        'code to search product name and id
                        strStringText = strStringText & " or (itemno like " & swn & "'%" & arrTemp(j) & "%'"
                        strStringText = strStringText & " or name like " & swn & "'%" & arrTemp(j) & "%'"
                        If keywords2 = "allwords" Then
                            If InStr(cfconfig, "search/inshortdescription") > 0 Then strStringText = strStringText & " or shortdescription like " & swn & "'%" & arrTemp(j) & "%'"
                            If InStr(cfconfig, "search/includedesc") > 0 Then strStringText = strStringText & " or description like " & swn & "'%" & arrTemp(j) & "%'"
                            If InStr(cfconfig, "search/searchxfields") > 0 Then strStringText = strStringText & " or xfield1 like " & swn & "'%" & arrTemp(j) & "%'"
                        End If
                        strStringText = strStringText & " or brand like " & swn & "'%" & arrTemp(j) & "%')"
                    ElseIf keywords2 = "itemno" Or keywords2 = "displayshort" Or keywords2 = "name" Or keywords2 = "xfield1" Or keywords2 = "xfield2" Or keywords2 = "xfield3" Then
                        'code to search a single field
                        strStringText = strStringText & " or " & keywords2 & " like " & swn & "'%" & arrTemp(j) & "%'"
                    End If
                    k = k + 1
                End If
            Next
        End If
        If strStringText = "" Then
            strStringText = " and 1=0"
        End If
        strStringText = Right(strStringText, Len(strStringText) - 4)
        searchsql = strStringText
        searchkeywords = keywords
        Return searchsql
    End Function
    Public Function getcatimgsizehtmlL() As String
        Dim tval1 As String = ""
        If CategoryLargeImageWidth > 0 Then
            tval1 = " width=" & CategoryLargeImageWidth & " "
        End If
        If climgh > 0 Then
            tval1 = tval1 & " height=" & climgh & " "
        End If
        Return tval1
    End Function
    Public Function getcatimgsizehtmlS() As String
        Dim tval1 As String = ""
        If CategorySmallImageWidth > 0 Then
            tval1 = " width=" & CategorySmallImageWidth & " "
        End If
        If csimgh > 0 Then
            tval1 = tval1 & " height=" & csimgh & " "
        End If
        Return tval1
    End Function
    Public Function bindsubcategories(ByVal scatid As String) As DataView
        If scatid = "" Or IsNumeric(scatid) = False Then
            Return Nothing
        End If
        Dim sqlcmd As String
        sqlcmd = "select top 1000 cat_id,name,parentid,displayshort,image1,image2,catsummary" _
        & " from categories where parentid=" & scatid & " and not deleted=1 order by " & SortOrder
        Dim ds As DataSet
        ds = New DataSet
        Me.FillDataSet(ds, sqlcmd, "fcats")
        Dim pic_name As DataColumn
        pic_name = New DataColumn("caturl", _
           System.Type.GetType("System.String"))
        ds.Tables(0).Columns.Add(pic_name)
        pic_name = New DataColumn("catlink", _
           System.Type.GetType("System.String"))
        ds.Tables(0).Columns.Add(pic_name)
        Dim ii As Integer
        Dim jj As Integer
        jj = ds.Tables(0).Rows.Count
        Dim caturl As String
        Dim catsimghtml As String 'code for size of image
        catsimghtml = getcatimgsizehtmlS() ' width height properties
        For ii = 0 To jj - 1
            caturl = getcategoryurl(checkNullN(ds.Tables(0).Rows(ii)("cat_id")), checkNull(ds.Tables(0).Rows(ii)("displayshort")), checkNull(ds.Tables(0).Rows(ii)("name")))
            ds.Tables(0).Rows(ii)("caturl") = "<a href=""" & caturl & """>" & dohtmlencode(ds.Tables(0).Rows(ii)("displayshort")) & "</a>"
            ds.Tables(0).Rows(ii)("displayshort") = dohtmlencode(ds.Tables(0).Rows(ii)("displayshort"))
            ds.Tables(0).Rows(ii)("name") = dohtmlencode(ds.Tables(0).Rows(ii)("name"))
            If checkNull(ds.Tables(0).Rows(ii)("image1")) <> "" Then
                ds.Tables(0).Rows(ii)("catlink") = "<a href=""" & caturl & """>" & "<img border=0 src=""" & pdimagesurl & ds.Tables(0).Rows(ii)("image1") & """" & catsimghtml & " alt=""" & dohtmlencode(ds.Tables(0).Rows(ii)("displayshort")) & """></a>"
            End If
        Next ii
        Dim myDataView As Data.DataView = New Data.DataView(ds.Tables("fcats"))
        Return myDataView
    End Function
    Public Function bindsinglecategorytree(ByVal scatid As String, ByVal ssubof As Integer) As DataView
        If scatid = "" Or IsNumeric(scatid) = False Then
            Return Nothing
        End If
        Dim caturl As String
        Dim table1 As System.Data.DataTable
        Dim column1 As System.Data.DataColumn
        Dim row1 As System.Data.DataRow
        Dim sqlparent As String
        sqlparent = "select cat_id,name,parentid,displayshort,image1,image2,catsummary from categories"
        table1 = New System.Data.DataTable("categories")
        column1 = New System.Data.DataColumn("invlist", _
           System.Type.GetType("System.String"))
        table1.Columns.Add(column1)
        column1 = New System.Data.DataColumn("ilevel", _
           System.Type.GetType("System.Int32"))
        table1.Columns.Add(column1)
        Dim subof As Integer
        subof = ssubof
        Dim v As Integer
        v = 0
        Dim sqldata As String
        Do Until subof = 0
            sqldata = "select cat_id,name,parentid,displayshort,image1,image2,catsummary" _
            & " from categories where cat_id=" & subof & ""
            OpenDataReader(sqldata)
            If ReadDataItem.Read() Then
                row1 = table1.NewRow()
                caturl = getcategoryurl(ReadDataN2("cat_id"), ReadData("displayshort"), ReadData("name"))
                row1("invlist") = "<a href=""" & caturl & """>" & dohtmlencode(ReadData("displayshort")) & "</a>"
                row1("ilevel") = v
                table1.Rows.Add(row1)
                subof = ReadDataN2("parentid")
                v = v + 1
            Else
                subof = 0
            End If
            CloseData()
        Loop

        Dim filterview As DataView
        filterview = table1.DefaultView
        filterview.Sort = "ilevel desc"
        Return filterview
    End Function
End Class
End Namespace
