Imports System.Web
Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

#Region "Datasets"
    Function SaveData_OLEDB(ByVal stask As String, ByVal ssql As String) As String
        Dim saveNewrecord As Integer
        Dim cmd As New System.Data.OleDb.OleDbCommand(ssql, MasterFunctions.dbconn2)
        Try
            saveNewrecord = cmd.ExecuteNonQuery()
        Catch ex As Exception
            showError(1, "012", ex.Message, "", ex.StackTrace)
        End Try
        If stask = "nodata" Then
            cmd.CommandText = "select @@IDENTITY"
            Return cmd.ExecuteScalar()
        End If
        Return 0
    End Function
    Function SaveData_SQL(ByVal stask As String, ByVal ssql As String) As String
        Dim saveNewrecord As Integer
        Dim cmd As New System.Data.SqlClient.SqlCommand(ssql, MasterFunctions.dbconn3)
        Try
            saveNewrecord = cmd.ExecuteNonQuery()
        Catch ex As Exception
            showError(1, "016", ex.Message, "", ex.StackTrace)
        End Try
        If stask = "nodata" Then
            cmd.CommandText = "select @@IDENTITY"
            Return cmd.ExecuteScalar()
        End If
        Return 0
    End Function

    Sub FillDataSet(ByVal ds As DataSet, ByVal sSql As String, ByVal dtname As String)
        setPDshopculture()
        If MasterFunctions.dbstringtype = "ODBC" Then
            FillDataSet_ODBC(ds, sSql, dtname)
        ElseIf MasterFunctions.dbstringtype = "OLEDB" Then
            FillDataSet_OLEDB(ds, sSql, dtname)
        ElseIf MasterFunctions.dbstringtype = "SQLSERVER" Then
            FillDataSet_SQL(ds, sSql, dtname)
        End If
    End Sub
    Sub FillDataSet_ODBC(ByVal ds As DataSet, ByVal sSql As String, ByVal dtname As String)
        Dim da As New System.Data.Odbc.OdbcDataAdapter(sSql, MasterFunctions.dbconn)
        Dim rowsaffected As Integer = da.Fill(ds, dtname)
    End Sub
    Sub FillDataSet_OLEDB(ByVal ds As DataSet, ByVal sSql As String, ByVal dtname As String)
        Dim rowsaffected As Integer
        Dim da As New System.Data.OleDb.OleDbDataAdapter(sSql, MasterFunctions.dbconn2)
        rowsaffected = da.Fill(ds, dtname)
    End Sub
    Sub FillDataSet_SQL(ByVal ds As DataSet, ByVal sSql As String, ByVal dtname As String)
        Dim rowsaffected As Integer
        Dim da As New System.Data.SqlClient.SqlDataAdapter(sSql, MasterFunctions.dbconn3)
        rowsaffected = da.Fill(ds, dtname)
    End Sub


    Sub FillDataSet2(ByVal ds As DataSet, ByVal sSql As String, ByVal dtname As String, ByVal sSql2 As String, ByVal dtname2 As String)
        If MasterFunctions.dbstringtype = "ODBC" Then
            FillDataSet2_ODBC(ds, sSql, dtname, sSql2, dtname2)
        ElseIf MasterFunctions.dbstringtype = "OLEDB" Then
            FillDataSet2_OLEDB(ds, sSql, dtname, sSql2, dtname2)
        ElseIf MasterFunctions.dbstringtype = "SQLSERVER" Then
            FillDataSet2_SQL(ds, sSql, dtname, sSql2, dtname2)
        End If
    End Sub
    Sub FillDataSet2_ODBC(ByVal ds As DataSet, ByVal sSql As String, ByVal dtname As String, ByVal sSql2 As String, ByVal dtname2 As String)
        Dim da As New System.Data.Odbc.OdbcDataAdapter(sSql, MasterFunctions.dbconn)
        Dim rowsaffected As Integer = da.Fill(ds, dtname)
        da.SelectCommand.CommandText = sSql2
        rowsaffected = da.Fill(ds, dtname2)
    End Sub
    Sub FillDataSet2_OLEDB(ByVal ds As DataSet, ByVal sSql As String, ByVal dtname As String, ByVal sSql2 As String, ByVal dtname2 As String)
        Dim rowsaffected As Integer
        Dim da As New System.Data.OleDb.OleDbDataAdapter(sSql, MasterFunctions.dbconn2)
        rowsaffected = da.Fill(ds, dtname)
        da.SelectCommand.CommandText = sSql2
        rowsaffected = da.Fill(ds, dtname2)
    End Sub
    Sub FillDataSet2_SQL(ByVal ds As DataSet, ByVal sSql As String, ByVal dtname As String, ByVal sSql2 As String, ByVal dtname2 As String)
        Dim rowsaffected As Integer
        Dim da As New System.Data.SqlClient.SqlDataAdapter(sSql, MasterFunctions.dbconn3)
        rowsaffected = da.Fill(ds, dtname)
        da.SelectCommand.CommandText = sSql2
        rowsaffected = da.Fill(ds, dtname2)
    End Sub

    Sub FillDataSetPaged(ByVal ds As DataSet, ByVal sSql As String, ByVal dtname As String, ByVal dcurrentpage As Integer, ByVal dpagesize As Integer)
        setPDshopculture()
        If MasterFunctions.dbstringtype = "ODBC" Then
            FillDataSetPaged_ODBC(ds, sSql, dtname, dcurrentpage, dpagesize)
        ElseIf MasterFunctions.dbstringtype = "OLEDB" Then
            FillDataSetPaged_OLEDB(ds, sSql, dtname, dcurrentpage, dpagesize)
        ElseIf MasterFunctions.dbstringtype = "SQLSERVER" Then
            FillDataSetPaged_SQL(ds, sSql, dtname, dcurrentpage, dpagesize)
        End If
    End Sub
    Sub FillDataSetPaged_ODBC(ByVal ds As DataSet, ByVal sSql As String, ByVal dtname As String, ByVal dcurrentpage As Integer, ByVal dpagesize As Integer)
        Dim da As New System.Data.Odbc.OdbcDataAdapter(sSql, MasterFunctions.dbconn)
        Dim rowsaffected As Integer = da.Fill(ds, dcurrentpage, dpagesize, dtname)
    End Sub
    Sub FillDataSetPaged_OLEDB(ByVal ds As DataSet, ByVal sSql As String, ByVal dtname As String, ByVal dcurrentpage As Integer, ByVal dpagesize As Integer)
        Dim da As New System.Data.OleDb.OleDbDataAdapter(sSql, MasterFunctions.dbconn2)
        da.Fill(ds, dcurrentpage, dpagesize, dtname)
    End Sub
    Sub FillDataSetPaged_SQL(ByVal ds As DataSet, ByVal sSql As String, ByVal dtname As String, ByVal dcurrentpage As Integer, ByVal dpagesize As Integer)
        Dim rowsaffected As Integer
        Dim da As New System.Data.SqlClient.SqlDataAdapter(sSql, MasterFunctions.dbconn3)
        rowsaffected = da.Fill(ds, dcurrentpage, dpagesize, dtname)
    End Sub
#End Region

#Region "SQL Execute"
    Sub sqlexecute(ByVal strin As String)
        If demomode = "YES" Then
            If InStr(strin, "create table") Then
                formerror = "Sorry, create table is not allowed in demo mode." : Exit Sub
            End If
        End If
        If MasterFunctions.dbstringtype = "ODBC" Then
            sqlexecute_ODBC(strin)
        ElseIf MasterFunctions.dbstringtype = "OLEDB" Then
            sqlexecute_OLEDB(strin)
        ElseIf MasterFunctions.dbstringtype = "SQLSERVER" Then
            sqlexecute_SQL(strin)
        End If
    End Sub
    Sub sqlexecute_ODBC(ByVal strin As String)
        Dim cmd As New System.Data.Odbc.OdbcCommand(strin, MasterFunctions.dbconn)
        Try
            Dim rowsaffected As Integer = cmd.ExecuteNonQuery()
        Catch ex As Exception
            showError(1, "001", ex.Message, "", ex.StackTrace)
        End Try
        cmd.Dispose()
    End Sub
    Sub sqlexecute_OLEDB(ByVal strin As String)
        Dim rowsaffected As Integer
        Dim cmd As New System.Data.OleDb.OleDbCommand(strin, MasterFunctions.dbconn2)
        Try
            rowsaffected = cmd.ExecuteNonQuery()
        Catch ex As Exception
            showError(1, "001", ex.Message, "", ex.StackTrace)
        End Try
        cmd.Dispose()
    End Sub
    Sub sqlexecute_SQL(ByVal strin As String)
        Dim rowsaffected As Integer
        Dim cmd As New System.Data.SqlClient.SqlCommand(strin, MasterFunctions.dbconn3)
        Try
            rowsaffected = cmd.ExecuteNonQuery()
        Catch ex As Exception
            showError(1, "001", ex.Message, "", ex.StackTrace)
        End Try
        cmd.Dispose()
    End Sub
#End Region

#Region "SQL Execute No Try"
    Sub sqlexecutenotry(ByVal strin As String)
        If MasterFunctions.dbstringtype = "ODBC" Then
            sqlexecutenotry_ODBC(strin)
        ElseIf MasterFunctions.dbstringtype = "OLEDB" Then
            sqlexecutenotry_OLEDB(strin)
        ElseIf MasterFunctions.dbstringtype = "SQLSERVER" Then
            sqlexecutenotry_SQL(strin)
        End If
    End Sub
    Sub sqlexecutenotry_ODBC(ByVal strin As String)
        Dim cmd As New System.Data.Odbc.OdbcCommand(strin, MasterFunctions.dbconn)
        Dim rowsaffected As Integer = cmd.ExecuteNonQuery()
        cmd.Dispose()
    End Sub
    Sub sqlexecutenotry_OLEDB(ByVal strin As String)
        Dim rowsaffected As Integer
        Dim cmd As New System.Data.OleDb.OleDbCommand(strin, MasterFunctions.dbconn2)
        rowsaffected = cmd.ExecuteNonQuery()
        cmd.Dispose()
    End Sub
    Sub sqlexecutenotry_SQL(ByVal strin As String)
        Dim rowsaffected As Integer
        Dim cmd As New System.Data.SqlClient.SqlCommand(strin, MasterFunctions.dbconn3)
        rowsaffected = cmd.ExecuteNonQuery()
        cmd.Dispose()
    End Sub
#End Region

    Function SaveDataParameters() As Integer
        setPDshopculture()
        Dim stask As String = ""
        Dim cmd As Data.OleDb.OleDbCommand
        Dim saveNewrecord, newID As Integer
        If demomode = "YES" Then
            formerror = "Sorry, modify data is not allowed in demo mode.<br>"
            Return 0
        End If
        Dim fieldnames() As String = CType(AddDatafields.ToArray(Type.GetType("System.String")), String())
        Dim datavalues() As String = CType(AddDatavalues.ToArray(Type.GetType("System.String")), String())
        Dim datatypes() As String = CType(AddDatatypes.ToArray(Type.GetType("System.String")), String())
        Dim upperbound As Integer = UBound(datavalues)
        Dim allfields As String = ""
        Dim stringjoin As String = ""
        Dim j As Integer = InStr(AddDatatable, " where ")
        Dim stable As String
        If j > 0 Then
            stable = Left(AddDatatable, j - 1)
            rswhere = Right(AddDatatable, Len(AddDatatable) - j + 1)
            stask = "edit"
        Else
            stable = AddDatatable
            rswhere = ""
            stask = "add"
        End If
        Dim startdelimit As String
        Dim enddelimit As String
        If MasterFunctions.dbtype = "msaccess" Then
            startdelimit = "" : enddelimit = ""
        Else
            startdelimit = "[" : enddelimit = "]"
        End If
        Dim i As Integer

        If stask = "edit" Then
            For i = 0 To upperbound
                allfields = allfields & startdelimit & fieldnames(i) & enddelimit & " = ?, "
            Next
            allfields = Left(allfields, Len(allfields) - 2)
            sql = "update " & stable & " set " & allfields & rswhere
        Else
            For i = 0 To upperbound
                allfields = allfields & startdelimit & fieldnames(i) & enddelimit & ", "
                stringjoin = stringjoin & "?, "
            Next
            allfields = Left(allfields, Len(allfields) - 2)
            stringjoin = Trim(Left(stringjoin, Len(stringjoin) - 2))
            sql = "insert into " & AddDatatable & " (" & allfields & ") values (" & stringjoin & ")"
        End If

        For i = 0 To upperbound
            If datatypes(i) = "Num" Then datavalues(i) = SaveNum(datavalues(i))
            If datatypes(i) = "curr" Then datavalues(i) = savecurr(datavalues(i))
            If datatypes(i) = "yesno" Then datavalues(i) = checkNullN(datavalues(i))
            If datatypes(i) = "date" Then datavalues(i) = savedate(datavalues(i))
            If datatypes(i) = "text" Then
            End If
        Next
        cmd = New System.Data.OleDb.OleDbCommand(sql, MasterFunctions.dbconn2)
        For i = 0 To upperbound
            Dim saveparameter As Data.OleDb.OleDbParameter
            saveparameter = cmd.Parameters.Add(New Data.OleDb.OleDbParameter("@" & fieldnames(i), CType(datavalues(i), String)))
        Next
        Try
            saveNewrecord = cmd.ExecuteNonQuery()
        Catch ex As Exception
            showError(1, "002", ex.Message, "", ex.StackTrace)
        End Try
        If stask = "add" Then
            cmd.CommandText = "select @@IDENTITY"
            newID = CInt(cmd.ExecuteScalar)
            cmd.Dispose()
            SaveDataParameters = newID
        Else
            cmd.Dispose()
            SaveDataParameters = 0
        End If
        cmd.Dispose()
    End Function

#Region "Cookie Functions"
    Sub saveCookie(ByVal fname As String, ByVal fval As String, ByVal fdays As Integer)
        HttpContext.Current.Response.Cookies(fname).Value = fval
        If fdays > 0 Then HttpContext.Current.Response.Cookies(fname).Expires = DateTime.Now.AddDays(fdays)
        MasterFunctions.saveCookie_Validate(fname, fval)
    End Sub


    Public Function getcookie(ByVal strin As String) As String
        Try
            Dim mystring As String
            If HttpContext.Current.Request.Cookies(strin) Is Nothing Then
                mystring = ""
            Else
                mystring = HttpContext.Current.Request.Cookies(strin).Value
            End If
            Dim status As Boolean = True
            If Right(strin, 2) = "ID" And mystring <> "" Then
                If Not IsNumeric(mystring) Then status = False
            End If
            If status = True Then status = MasterFunctions.getcookie_Validate(strin)
            If status = False Then
                removeCookie(strin) : mystring = "" : formerror = "Cookie Validation Error: " & strin & "<br>"
            End If
            getcookie = mystring
        Catch
            getcookie = ""
        End Try
    End Function
    Public Sub removeCookie(ByVal strin As String)
        Dim mystring As String
        If HttpContext.Current.Request.Cookies(strin) Is Nothing Then
            mystring = ""
        Else
            mystring = HttpContext.Current.Request.Cookies(strin).Value
        End If
        If mystring <> "" Then MasterFunctions.removeCookie_Validation(strin)
    End Sub
#End Region

    Function getform(ByVal strin As String) As String
        If HttpContext.Current.Request.Form(strin) Is Nothing Then
            getform = ""
        Else
            getform = HttpContext.Current.Request.Form(strin)
        End If
    End Function

End Class
End Namespace
