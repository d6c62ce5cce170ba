Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Math
Imports System.Text
Imports App.Resources
Namespace WELMENIX
Partial Public Class PDMasterFunctions
    Inherits System.Web.UI.Page
    Public Function SaveDataParameters() As Integer
        setPDshopculture()
        'dims
        Dim mycmd2 As OleDbCommand
        Dim fields() As String
        Dim values2() As String
        Dim datatypes() As String
        Dim sqltext As String
        Dim ubcount As Integer
        Dim retid2 As Integer
        Dim retidctr As Integer
        'setup
        retidctr = 0
        If demomode = StringTable.GetString(491) Then
            formerror = StringTable.GetString(21542)
            Return retidctr
        End If
        fields = AddDatafields.ToArray(System.Type.GetType(StringTable.GetString(21615)))
        values2 = AddDatavalues.ToArray(System.Type.GetType(StringTable.GetString(21615)))
        datatypes = AddDatatypes.ToArray(System.Type.GetType(StringTable.GetString(21615)))
        ubcount = UBound(values2)
        Dim fieldlist As String = ""
        Dim paramlist As String = ""
        Dim src As String
        Dim idname As String
        Dim inscount As Integer
        If InStr(AddDatatable, StringTable.GetString(24291)) > 0 Then
            inscount = InStr(AddDatatable, StringTable.GetString(24291))
            src = Left(AddDatatable, inscount - 1)
            rswhere = Right(AddDatatable, Len(AddDatatable) - inscount + 1)
            idname = StringTable.GetString(24304)
        Else
            src = AddDatatable
            rswhere = ""
            idname = StringTable.GetString(24317)
        End If
        Dim selectid As String
        Dim selectid2 As String
        If dbtype = StringTable.GetString(21842) Then
            selectid = ""
            selectid2 = ""
        Else
            selectid = StringTable.GetString(24324)
            selectid2 = StringTable.GetString(24327)
        End If
        Dim ct As Integer
        If idname = StringTable.GetString(24304) Then
            For ct = 0 To ubcount
                fieldlist = fieldlist & selectid & fields(ct) & selectid2 & StringTable.GetString(24758) & fields(ct) & StringTable.GetString(24330)
            Next
            fieldlist = Left(fieldlist, Len(fieldlist) - 2)
            sqltext = StringTable.GetString(21782) & src & StringTable.GetString(21853) & fieldlist & rswhere
        Else
            For ct = 0 To ubcount
                fieldlist = fieldlist & selectid & fields(ct) & selectid2 & StringTable.GetString(24330)
                paramlist = paramlist & StringTable.GetString(24763) & fields(ct) & StringTable.GetString(24330)
            Next
            fieldlist = Left(fieldlist, Len(fieldlist) - 2)
            paramlist = Trim(Left(paramlist, Len(paramlist) - 2))
            sqltext = StringTable.GetString(24357) & AddDatatable & StringTable.GetString(24382) & fieldlist & StringTable.GetString(24387) & paramlist & StringTable.GetString(24408)
        End If
        If pdshopdebugmode = StringTable.GetString(486) Then
            Write(sqltext)
        End If
        Dim i2 As Integer
        For i2 = 0 To ubcount
            Select Case datatypes(i2)
                Case StringTable.GetString(2182)
                    values2(i2) = SaveNum(values2(i2))
                Case StringTable.GetString(21642)
                    values2(i2) = savecurr(values2(i2))
                Case StringTable.GetString(21645)
                    values2(i2) = checkNullN(values2(i2))
                Case StringTable.GetString(7285)
                    values2(i2) = savedate(values2(i2))
                Case StringTable.GetString(24206)
            End Select
        Next
        mycmd2 = New OleDbCommand(sqltext, dbconn2)
        For i2 = 0 To ubcount
            Dim parm As OleDbParameter = mycmd2.Parameters.Add(New OleDbParameter(StringTable.GetString(24763) & fields(i2), values2(i2)))
        Next
        Try
            Dim r As Integer = mycmd2.ExecuteNonQuery
        Catch ex As Exception
            showError(1, StringTable.GetString(24543), ex.Message, "savedata", ex.StackTrace)
        End Try
        If idname = StringTable.GetString(24317) Then
            mycmd2.CommandText = StringTable.GetString(24560)
            retid2 = mycmd2.ExecuteScalar()
            mycmd2.Dispose()
            retidctr = retid2
        Else
            mycmd2.Dispose()
            retidctr = 0
        End If
        mycmd2.Dispose()
        Return retidctr
    End Function
    Public Function FormatSqlText(ByVal strin As String) As String
        Dim s2 As String
        s2 = Replace(strin, StringTable.GetString(24349), StringTable.GetString(24766))
        s2 = Replace(s2, StringTable.GetString(24771), "")
        FormatSqlText = s2
    End Function
    Public Function FixcryptAP(ByVal strin As String) As String
        Dim s2 As String
        s2 = Replace(strin, StringTable.GetString(24349), StringTable.GetString(24766))
        If dbtype = StringTable.GetString(898) Then
            s2 = Replace(s2, StringTable.GetString(24771), StringTable.GetString(24774))
        ElseIf dbtype = StringTable.GetString(21771) Then
            s2 = Replace(s2, StringTable.GetString(24771), StringTable.GetString(24803))
        End If
        FixcryptAP = s2
    End Function
    Function shownum(ByVal numin As String) As String
        If skipnumfmt <> StringTable.GetString(2182) Then
            shownum = numin
            Exit Function
        End If
        Dim count1 As Integer
        Dim count2 As Integer
        ' A minus sign is taken off first, so "-0.5" keeps it.
        Dim countsign As String = ""
        If Left(numin, 1) = "-" Then countsign = "-" : numin = Mid(numin, 2)
        count1 = Len(Fix(numin) & "")
        count2 = Len(numin & "")
        If count2 > count1 Then
            shownum = countsign & Left(numin, count1) & numdec1 & Right(numin, count2 - count1 - 1)
        Else
            shownum = countsign & numin
        End If
    End Function
    Sub FillDataSet(ByVal ds As DataSet, ByVal sSql As String, ByVal dtname As String)
        setPDshopculture()
        If dbstringtype = StringTable.GetString(9971) Then
            FillDataSet_ODBC(ds, sSql, dtname)
        ElseIf dbstringtype = StringTable.GetString(887) Then
            FillDataSet_OLEDB(ds, sSql, dtname)
        ElseIf dbstringtype = StringTable.GetString(10240) Then
            FillDataSet_SQL(ds, sSql, dtname)
        End If
    End Sub
    Sub FillDataSet_ODBC(ByVal ds As DataSet, ByVal sSql As String, ByVal dtname As String)
        Dim myDataAdapter As OdbcDataAdapter
        myDataAdapter = New OdbcDataAdapter(sSql, dbconn)
        Dim reccount As Integer = myDataAdapter.Fill(ds, dtname)
    End Sub
    Sub FillDataSet_OLEDB(ByVal ds As DataSet, ByVal sSql As String, ByVal dtname As String)
        Dim myDataAdapter2 As OleDbDataAdapter
        myDataAdapter2 = New OleDbDataAdapter(sSql, dbconn2)
        Dim reccount2 As Integer = myDataAdapter2.Fill(ds, dtname)
    End Sub
    Sub FillDataSet_SQL(ByVal ds As DataSet, ByVal sSql As String, ByVal dtname As String)
        Dim myDataAdapter3 As SqlDataAdapter
        myDataAdapter3 = New SqlDataAdapter(sSql, dbconn3)
        Dim reccount3 As Integer = myDataAdapter3.Fill(ds, dtname)
    End Sub
    Sub FillDataSet2(ByVal ds As DataSet, ByVal sSql As String, ByVal dtname As String, ByVal sSql2 As String, ByVal dtname2 As String)
        If dbstringtype = StringTable.GetString(9971) Then
            FillDataSet2_ODBC(ds, sSql, dtname, sSql2, dtname2)
        ElseIf dbstringtype = StringTable.GetString(887) Then
            FillDataSet2_OLEDB(ds, sSql, dtname, sSql2, dtname2)
        ElseIf dbstringtype = StringTable.GetString(10240) Then
            FillDataSet2_SQL(ds, sSql, dtname, sSql2, dtname2)
        End If
    End Sub
    Sub FillDataSet2_ODBC(ByVal ds As DataSet, ByVal sSql As String, ByVal dtname As String, ByVal sSql2 As String, ByVal dtname2 As String)
        Dim myDataAdapter As OdbcDataAdapter
        myDataAdapter = New OdbcDataAdapter(sSql, dbconn)
        Dim reccount As Integer = myDataAdapter.Fill(ds, dtname)
        myDataAdapter.SelectCommand.CommandText = sSql2
        Dim reccount2 As Integer = myDataAdapter.Fill(ds, dtname2)
    End Sub
    Sub FillDataSet2_OLEDB(ByVal ds As DataSet, ByVal sSql As String, ByVal dtname As String, ByVal sSql2 As String, ByVal dtname2 As String)
        Dim myDataAdapter2 As OleDbDataAdapter
        myDataAdapter2 = New OleDbDataAdapter(sSql, dbconn2)
        Dim reccount2 As Integer = myDataAdapter2.Fill(ds, dtname)
        myDataAdapter2.SelectCommand.CommandText = sSql2
        myDataAdapter2.Fill(ds, dtname2)
    End Sub
    Sub FillDataSet2_SQL(ByVal ds As DataSet, ByVal sSql As String, ByVal dtname As String, ByVal sSql2 As String, ByVal dtname2 As String)
        Dim myDataAdapter3 As SqlDataAdapter
        myDataAdapter3 = New SqlDataAdapter(sSql, dbconn3)
        Dim reccount2 As Integer = myDataAdapter3.Fill(ds, dtname)
        myDataAdapter3.SelectCommand.CommandText = sSql2
        myDataAdapter3.Fill(ds, dtname2)
    End Sub
    Sub FillDataSetPaged(ByVal ds As DataSet, ByVal sSql As String, ByVal dtname As String, ByVal dcurrentpage As Integer, ByVal dpagesize As Integer)
        setPDshopculture()
        If dbstringtype = StringTable.GetString(9971) Then
            FillDataSetPaged_ODBC(ds, sSql, dtname, dcurrentpage, dpagesize)
        ElseIf dbstringtype = StringTable.GetString(887) Then
            FillDataSetPaged_OLEDB(ds, sSql, dtname, dcurrentpage, dpagesize)
        ElseIf dbstringtype = StringTable.GetString(10240) Then
            FillDataSetPaged_SQL(ds, sSql, dtname, dcurrentpage, dpagesize)
        End If
    End Sub
    Sub FillDataSetPaged_ODBC(ByVal ds As DataSet, ByVal sSql As String, ByVal dtname As String, ByVal dcurrentpage As Integer, ByVal dpagesize As Integer)
        Dim myDataAdapter As OdbcDataAdapter
        myDataAdapter = New OdbcDataAdapter(sSql, dbconn)
        myDataAdapter.Fill(ds, dcurrentpage, dpagesize, dtname)
    End Sub
    Sub FillDataSetPaged_OLEDB(ByVal ds As DataSet, ByVal sSql As String, ByVal dtname As String, ByVal dcurrentpage As Integer, ByVal dpagesize As Integer)
        Dim myDataAdapter2 As OleDbDataAdapter
        myDataAdapter2 = New OleDbDataAdapter(sSql, dbconn2)
        Dim reccount2 As Integer = myDataAdapter2.Fill(ds, dcurrentpage, dpagesize, dtname)
    End Sub
    Sub FillDataSetPaged_SQL(ByVal ds As DataSet, ByVal sSql As String, ByVal dtname As String, ByVal dcurrentpage As Integer, ByVal dpagesize As Integer)
        Dim myDataAdapter3 As SqlDataAdapter
        myDataAdapter3 = New SqlDataAdapter(sSql, dbconn3)
        Dim reccount3 As Integer = myDataAdapter3.Fill(ds, dcurrentpage, dpagesize, dtname)
    End Sub
    Function SaveNum(ByVal numin As String) As String
        If skipnumfmt <> StringTable.GetString(2182) Then
            Dim s2 As String
            s2 = ("" & numin)
            If InStr(FormatNumber(1, 2), StringTable.GetString(9823)) > 0 Then
                s2 = Replace(s2, StringTable.GetString(24834), "")
            Else
                s2 = Replace(s2, StringTable.GetString(9823), "")
            End If
            SaveNum = s2
            Exit Function
        End If
        Dim s1 As String
        s1 = "" & numin
        s1 = Replace(s1, numdec1, StringTable.GetString(7285))
        s1 = Replace(s1, numsep1, "")
        If writingpdsetup = 1 Or writingxmldata = 1 Then
            SaveNum = Replace(s1, StringTable.GetString(7285), StringTable.GetString(9823))
            Exit Function
        End If
        SaveNum = Replace(s1, StringTable.GetString(7285), numdec2)
    End Function
    Function SaveNumInSql(ByVal numin As String) As String
        Dim s2 As String
        s2 = "" & numin
        If fixnuminsql = StringTable.GetString(1408) Then
            If InStr(s2, StringTable.GetString(24834)) > 0 Then
                s2 = Replace(s2, StringTable.GetString(24834), StringTable.GetString(9823))
            End If
        End If
        SaveNumInSql = s2
    End Function
    Function savecurr(ByVal numin As String) As String
        If skipnumfmt <> StringTable.GetString(2182) Then
            Dim s2 As String
            s2 = ("" & numin)
            If InStr(FormatNumber(1, 2), StringTable.GetString(9823)) > 0 Then
                s2 = Replace(s2, StringTable.GetString(24834), "")
            Else
                s2 = Replace(s2, StringTable.GetString(9823), "")
            End If
            savecurr = s2
            Exit Function
        End If
        Dim s1 As String
        s1 = "" & numin
        s1 = Replace(s1, curdec1, StringTable.GetString(7285))
        s1 = Replace(s1, cursep1, "")
        If writingpdsetup = 1 Or writingxmldata = 1 Then
            savecurr = Replace(s1, StringTable.GetString(7285), StringTable.GetString(9823))
            Exit Function
        End If
        savecurr = Replace(s1, StringTable.GetString(7285), curdec2)
    End Function
    Function checkxmlnodename(ByVal strin As String) As Boolean
        Dim ibad As Integer
        ibad = 0
        If InStr(strin, StringTable.GetString(24837)) > 0 Then
            ibad = 1
        End If
        If InStr(strin, StringTable.GetString(24840)) > 0 Then
            ibad = 1
        End If
        If InStr(strin, StringTable.GetString(24843)) > 0 Then
            ibad = 1
        End If
        If InStr(strin, StringTable.GetString(24349)) > 0 Then
            ibad = 1
        End If
        If InStr(strin, StringTable.GetString(24846)) > 0 Then
            ibad = 1
        End If
        If InStr(strin, StringTable.GetString(24408)) > 0 Then
            ibad = 1
        End If
        If InStr(strin, StringTable.GetString(9685)) > 0 Then
            ibad = 1
        End If
        If InStr(strin, StringTable.GetString(24849)) > 0 Then
            ibad = 1
        End If
        If InStr(strin, StringTable.GetString(22148)) > 0 Then
            ibad = 1
        End If
        If InStr(strin, StringTable.GetString(22151)) > 0 Then
            ibad = 1
        End If
        If InStr(strin, StringTable.GetString(20468)) > 0 Then
            ibad = 1
        End If
        If Right(strin, 1) = StringTable.GetString(2142) Then
            ibad = 1
        End If
        If ibad = 1 Then
            checkxmlnodename = False
        Else
            checkxmlnodename = True
        End If
    End Function
    Sub showErrorMessage(ByVal exstrin As String)
        showError(0, "", "", exstrin, "")
    End Sub
End Class
End Namespace
