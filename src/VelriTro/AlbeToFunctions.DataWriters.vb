Option Explicit On
Option Strict Off

Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Diagnostics
Imports System.Web
Imports System.Web.UI
Imports System.Collections
Imports System.math

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page



    Public Function ReadDataC(ByVal sfield As String) As String
        If readingpdsetup = 1 Then
            Return ReadSetupDataC(sfield)
        Else
            Try
                Return showNumC(CStr(checkNullN(ReadDataItem(sfield))))
            Catch ex As Exception
                showError(1, "error", ex.Message, "reading data: " & sfield, "")
                Return ""
            End Try
        End If
    End Function
    Public Function ReadDataD(ByVal sfield As String) As String
        If readingpdsetup = 1 Then
            Return ReadSetupData(sfield)
        Else
            Try
                Return showdate(ReadDataItem(sfield))
            Catch ex As Exception
                showError(1, "error", ex.Message, "reading data: " & sfield, "")
                Return ""
            End Try
        End If
    End Function
    Public Function ReadDataT(ByVal sfield As String) As String
        If readingpdsetup = 1 Then
            Return ReadSetupData(sfield)
        Else
            Try
                Return showtime(ReadDataItem(sfield))
            Catch ex As Exception
                showError(1, "error", ex.Message, "reading data: " & sfield, "")
                Return ""
            End Try
        End If
    End Function
    Public Function ReadDataX(ByVal sfield As String) As String
        If readingpdsetup = 1 Then
            Return ReadSetupData(sfield)
        Else
            Dim sdata As Object
            Dim sdes As Object
            Try
                sdata = ReadDataItem(sfield) & ""
            Catch ex As Exception
                showError(1, "error", ex.Message, "reading data: " & sfield, "")
                sdata = ""
            End Try
            Try
                sdes = ReadDataItem(sfield & "_des") & ""
            Catch ex As Exception
                showError(1, "error", ex.Message, "reading data: " & sfield & "_des", "")
                sdes = ""
            End Try
            Return MasterFunctions.ReadData_Decrypt(sdata, sdes)
        End If
    End Function

    Public Sub AddData(ByVal strina As String, ByVal strinb As Object, ByVal stype As String)
        If strinb Is Nothing Then
            Exit Sub
        End If
        strinb = strinb & ""
        If stype = "x" Then
            MasterFunctions.AddData_Encrypt(strina, strinb)
            If strina = "password" Then
                AddDatafields.Add("password_hash")
                AddDatavalues.Add(MasterFunctions.password_hashvalue)
                AddDatatypes.Add("x")
                AddDatafields.Add("password_salt")
                AddDatavalues.Add(MasterFunctions.password_saltvalue)
                AddDatatypes.Add("x")
                AddDatafields.Add("password_des")
                AddDatavalues.Add(MasterFunctions.password_desvalue)
                AddDatatypes.Add("x")
                AddDatafields.Add("password")
                AddDatavalues.Add(MasterFunctions.other_encvalue)
                AddDatatypes.Add("x")
            Else
                AddDatafields.Add(strina & "_des")
                AddDatavalues.Add(MasterFunctions.other_desvalue)
                AddDatatypes.Add(stype)
                AddDatafields.Add(strina)
                AddDatavalues.Add(MasterFunctions.other_encvalue)
                AddDatatypes.Add(stype)
            End If
        Else
            AddDatafields.Add(strina)
            AddDatavalues.Add(strinb)
            AddDatatypes.Add(stype)
        End If
    End Sub
    Public Sub AddFormData(ByVal strina As String, ByVal strinb As Object, ByVal zname As String, ByVal stype As String, ByVal smin As Int32, ByVal smax As Int32)
        If strinb Is Nothing Then
            Exit Sub
        End If
        strinb = strinb & ""
        checkForm(CStr(strinb), zname, stype, smin, smax)
        AddData(strina, strinb, stype)
    End Sub
    Public Sub OpenDataWriter(ByVal stable As String)
        AddDatatable = stable
        AddDatafields = New ArrayList
        AddDatavalues = New ArrayList
        AddDatatypes = New ArrayList
        If demomode = "YES" Then
            formerror = "This function is disabled in demo mode."
        End If

    End Sub
    Public Function SaveData() As String
        Dim sfields() As String
        Dim svalues() As String
        Dim stypes() As String
        If writingpdsetup = 1 Then
            Return SaveSetupData()
        End If
        If writingxmldata = 1 Then
            Return SaveXmlData()
        End If
        SaveData = ""
        setPDshopculture()
        If demomode = "YES" Then
            formerror = "This function is disabled in demo mode."
            Return ""
        End If
        If MasterFunctions.dbstringtype = "OLEDB" And MasterFunctions.dbtype = "sqlserver" Then
            Return CStr(SaveDataParameters())
        End If
        sfields = CType(AddDatafields.ToArray(GetType(String)), String())
        svalues = CType(AddDatavalues.ToArray(GetType(String)), String())
        stypes = CType(AddDatatypes.ToArray(GetType(String)), String())
        Dim n As Int32 = UBound(svalues)

        Dim sdata As String = ""
        Dim sdata2 As String = ""

        Dim uptable As String
        Dim swhere As Int32
        Dim dotask As String
        If InStr(AddDatatable, " where ") > 0 Then
            swhere = InStr(AddDatatable, " where ")
            uptable = Left(AddDatatable, swhere - 1)
            rswhere = Right(AddDatatable, Len(AddDatatable) - swhere + 1)
            dotask = "updatedata"
        Else
            uptable = AddDatatable
            rswhere = ""
            dotask = "nodata"
        End If
        Dim svdel As String
        Dim svdel2 As String

        Dim ic As Int32
        If MasterFunctions.dbtype = "txt" Then
            svdel = ""
            svdel2 = ""
        Else
            svdel = "["
            svdel2 = "]"
        End If

        If dotask = "updatedata" Then
            For ic = 0 To n
                If stypes(ic) = "d" Then
                    sdata = sdata & svdel & sfields(ic) & svdel2 & "=" & SaveNum(svalues(ic)) & ", "
                ElseIf stypes(ic) = "curr" Then
                    sdata = sdata & svdel & sfields(ic) & svdel2 & "=" & savecurr(svalues(ic)) & ", "
                ElseIf stypes(ic) = "n" Then
                    sdata = sdata & svdel & sfields(ic) & svdel2 & "=" & CStr(checkNullN(svalues(ic))) & ", "
                ElseIf stypes(ic) = "t" Then
                    sdata = sdata & svdel & sfields(ic) & svdel2 & "='" & savedate(svalues(ic)) & "', "
                ElseIf stypes(ic) = "x" Then
                    If MasterFunctions.dbtype = "mysql" Then
                        sdata = sdata & svdel & sfields(ic) & svdel2 & "='" & FixcryptAP(svalues(ic)) & "', "
                    Else
                        sdata = sdata & svdel & sfields(ic) & svdel2 & "='" & FixcryptAP(svalues(ic)) & "', "
                    End If
                ElseIf MasterFunctions.dbtype = "mysql" Then
                    sdata = sdata & svdel & sfields(ic) & svdel2 & "='" & FormatSqlText(svalues(ic)) & "', "
                Else
                    sdata = sdata & svdel & sfields(ic) & svdel2 & "='" & FormatSqlText(svalues(ic)) & "', "
                End If
            Next
            sdata = Left(sdata, Len(sdata) - 2)
            sql = "update " & uptable & " set " & sdata & rswhere
        Else
            For ic = 0 To n
                sdata = sdata & svdel & sfields(ic) & svdel2 & ", "
                If stypes(ic) = "d" Then
                    sdata2 = sdata2 & SaveNum(svalues(ic)) & ", "
                ElseIf stypes(ic) = "curr" Then
                    sdata2 = sdata2 & savecurr(svalues(ic)) & ", "
                ElseIf stypes(ic) = "n" Then
                    sdata2 = sdata2 & CStr(checkNullN(svalues(ic))) & ", "
                ElseIf stypes(ic) = "t" Then
                    sdata2 = sdata2 & "'" & savedate(svalues(ic)) & "', "
                ElseIf stypes(ic) = "x" Then
                    If MasterFunctions.dbtype = "mysql" Then
                        sdata2 = sdata2 & "'" & FixcryptAP(svalues(ic)) & "', "
                    Else
                        sdata2 = sdata2 & "'" & FixcryptAP(svalues(ic)) & "', "
                    End If
                ElseIf MasterFunctions.dbtype = "mysql" Then
                    sdata2 = sdata2 & "'" & FormatSqlText(svalues(ic)) & "', "
                Else
                    sdata2 = sdata2 & "'" & FormatSqlText(svalues(ic)) & "', "
                End If
            Next
            sdata = Left(sdata, Len(sdata) - 2)
            sdata2 = Trim(Left(sdata2, Len(sdata2) - 2))
            sql = "insert into " & AddDatatable & " (" & sdata & ") values (" & sdata2 & ")"
        End If

        If MasterFunctions.dbstringtype = "ODBC" Then
            Return SaveData_ODBC(dotask, sql)
        ElseIf MasterFunctions.dbstringtype = "OLEDB" Then
            Return SaveData_OLEDB(dotask, sql)
        ElseIf MasterFunctions.dbstringtype = "SQLSERVER" Then
            Return SaveData_SQL(dotask, sql)
        End If
        Return SaveData
    End Function
    Public Function passwordverified(ByVal ftable As String, ByVal fid As String, ByVal fpassword As String) As Boolean
        passwordverified = MasterFunctions.passwordverified(ftable, fid, fpassword)
    End Function
    Public Function SaveData_ODBC(ByVal stask As String, ByVal ssql As String) As String
        Dim dbc As New Odbc.OdbcCommand(ssql, MasterFunctions.dbconn)
        Dim nx As Int32
        Try
            nx = dbc.ExecuteNonQuery()
        Catch ex As Exception
            showError(1, "database error", ex.Message, "", ex.StackTrace)
        End Try

        If stask = "nodata" Then
            dbc.CommandText = "SELECT @@IDENTITY"
            Return CStr(dbc.ExecuteScalar())
        End If
        Return 0
    End Function

End Class
End Namespace
