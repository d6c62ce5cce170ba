Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Namespace WELMENIX
Partial Public Class PDMasterFunctions
    Inherits System.Web.UI.Page

    Public Function SaveData() As String
        If writingpdsetup = 1 Then
            SaveData = SaveSetupData()
        ElseIf writingxmldata = 1 Then
            SaveData = SaveXmlData()
        Else
            SaveData = ""
            setPDshopculture()
            If demomode = "YES" Then
                formerror = "Sorry, no changes can be saved while in demo mode."
                SaveData = ""
            ElseIf dbstringtype = "OLEDB" And dbtype = "access2003" Then
                'special routine for storing some unicode text in Microsoft Access using parameterised query
                SaveData = SaveDataParameters()
            Else
                Dim StringArr() As String = AddDatafields.ToArray(Type.GetType("System.String"))
                Dim DatafieldArr() As String = AddDatavalues.ToArray(Type.GetType("System.String"))
                Dim DatatypeArr() As String = AddDatatypes.ToArray(Type.GetType("System.String"))
                Dim dblastitem As Integer
                dblastitem = UBound(DatafieldArr)
                Dim i As Integer
                Dim savestring As String = ""
                Dim savestring2 As String = ""
                Dim ssql As String
                'need to set rswhere
                Dim tabletype As String
                Dim basepart As String
                If InStr(AddDatatable, " where ", CompareMethod.Binary) > 0 Then
                    Dim whereplace As Integer = InStr(AddDatatable, " where ", CompareMethod.Binary)
                    basepart = Microsoft.VisualBasic.Left(AddDatatable, whereplace - 1)
                    rswhere = Microsoft.VisualBasic.Right(AddDatatable, Len(AddDatatable) - whereplace + 1)
                    tabletype = "UPDATE"
                Else
                    basepart = AddDatatable
                    rswhere = ""
                    tabletype = "INSERT"
                End If


                Dim leftdbfield As String
                Dim rightdbfield As String
                If dbtype = "access2000" Then
                    leftdbfield = ""
                    rightdbfield = ""
                Else
                    leftdbfield = "["
                    rightdbfield = "]"
                End If

                If tabletype = "UPDATE" Then
                    For i = 0 To dblastitem
                        If DatatypeArr(i) = "number" Then
                            savestring = savestring & leftdbfield & StringArr(i) & rightdbfield & "=" & SaveNum(DatafieldArr(i)) & ", "
                        ElseIf DatatypeArr(i) = "currency" Then
                            savestring = savestring & leftdbfield & StringArr(i) & rightdbfield & "=" & savecurr(DatafieldArr(i)) & ", "
                        ElseIf DatatypeArr(i) = "checkbox" Then
                            savestring = savestring & leftdbfield & StringArr(i) & rightdbfield & "=" & checkNullN(DatafieldArr(i)) & ", "
                        ElseIf DatatypeArr(i) = "date" Then
                            savestring = savestring & leftdbfield & StringArr(i) & rightdbfield & "='" & savedate(DatafieldArr(i)) & "', "
                        ElseIf DatatypeArr(i) = "password" Then
                            If dbtype = "access2007" Then
                                savestring = savestring & leftdbfield & StringArr(i) & rightdbfield & "=" & "'" & FixcryptAP(DatafieldArr(i)) & "'" & ", "
                            Else
                                savestring = savestring & leftdbfield & StringArr(i) & rightdbfield & "='" & FixcryptAP(DatafieldArr(i)) & "', "
                            End If
                        ElseIf dbtype = "access2007" Then
                            savestring = savestring & leftdbfield & StringArr(i) & rightdbfield & "=" & "'" & FormatSqlText(DatafieldArr(i)) & "'" & ", "
                        Else
                            savestring = savestring & leftdbfield & StringArr(i) & rightdbfield & "='" & FormatSqlText(DatafieldArr(i)) & "', "
                        End If
                    Next i
                    savestring = Microsoft.VisualBasic.Left(savestring, Len(savestring) - 2)
                    ssql = "UPDATE " & basepart & " SET " & savestring & rswhere
                Else
                    For i = 0 To dblastitem
                        savestring = savestring & leftdbfield & StringArr(i) & rightdbfield & ", "
                        If DatatypeArr(i) = "number" Then
                            savestring2 = savestring2 & "" & SaveNum(DatafieldArr(i)) & ", "
                        ElseIf DatatypeArr(i) = "currency" Then
                            savestring2 = savestring2 & "" & savecurr(DatafieldArr(i)) & ", "
                        ElseIf DatatypeArr(i) = "checkbox" Then
                            savestring2 = savestring2 & "" & checkNullN(DatafieldArr(i)) & ", "
                        ElseIf DatatypeArr(i) = "date" Then
                            savestring2 = savestring2 & "'" & savedate(DatafieldArr(i)) & "', "
                        ElseIf DatatypeArr(i) = "password" Then
                            If dbtype = "access2007" Then
                                savestring2 = savestring2 & "'" & FixcryptAP(DatafieldArr(i)) & "', "
                            Else
                                savestring2 = savestring2 & "'" & FixcryptAP(DatafieldArr(i)) & "', "
                            End If
                        ElseIf dbtype = "access2007" Then
                            savestring2 = savestring2 & "'" & FormatSqlText(DatafieldArr(i)) & "', "
                        Else
                            savestring2 = savestring2 & "'" & FormatSqlText(DatafieldArr(i)) & "', "
                        End If
                    Next i
                    savestring = Microsoft.VisualBasic.Left(savestring, Len(savestring) - 2)
                    savestring2 = Trim(Microsoft.VisualBasic.Left(savestring2, Len(savestring2) - 2))
                    ssql = "INSERT INTO " & AddDatatable & " (" & savestring & ") VALUES (" & savestring2 & ")"
                End If
                If pdshopdebugmode = "yes" Then
                    Write(ssql)
                End If
                If dbstringtype = "ODBC" Then
                    SaveData = SaveData_ODBC(tabletype, ssql)
                ElseIf dbstringtype = "OLEDB" Then
                    SaveData = SaveData_OLEDB(tabletype, ssql)
                ElseIf dbstringtype = "SQLSERVER" Then
                    SaveData = SaveData_SQL(tabletype, ssql)
                End If
                SaveData = SaveData

            End If
        End If

    End Function

    Public Function passwordverified(ByVal ftable As String, ByVal fid As String, ByVal fpassword As String) As Boolean
        Dim storedpassword As String
        Dim salt As String
        Dim storedhash As String
        Dim blnVerified As Boolean = False
        If Not IsNumeric(fid) Then
            Return False
        End If
        OpenDataReader("SELECT password_hash, password_salt, password, password_des from " & ftable & " WHERE adminuserid = " & fid)
        If ReadDataItem.read() Then
            salt = ReadData("password_salt")
            storedhash = ReadData("password_hash")
            If storedhash = "" Then
                storedpassword = ReadDataX("password")
                If storedpassword = fpassword Then blnVerified = True
            ElseIf storedhash = sha256hash(salt, fpassword) Then
                blnVerified = True
            End If
        Else
            blnVerified = False
        End If
        CloseData()
        passwordverified = blnVerified
    End Function


    Public Function SaveData_ODBC(ByVal stask As String, ByVal ssql As String) As String
        Dim dbcommand As OdbcCommand
        Dim result As Integer
        dbcommand = New OdbcCommand(ssql, dbconn)
        Try
            result = dbcommand.ExecuteNonQuery()
        Catch ex As Exception
            showError(1, "Error executing save data command ", ex.Message, "", ex.StackTrace)
        End Try
        If stask = "INSERT" Then
            dbcommand.CommandText = "SELECT @@IDENTITY"
            SaveData_ODBC = dbcommand.ExecuteScalar()
        Else
            SaveData_ODBC = 0
        End If
        dbcommand.Dispose()
    End Function
    Public Function SaveData_OLEDB(ByVal stask As String, ByVal ssql As String) As String
        Dim dbcommand As OleDbCommand
        dbcommand = New OleDbCommand(ssql, dbconn2)
        Try
            dbcommand.ExecuteNonQuery()
        Catch ex As Exception
            showError(1, "Error executing save data command ", ex.Message, "", ex.StackTrace)
        End Try
        If stask = "INSERT" Then
            dbcommand.CommandText = "SELECT @@IDENTITY"
            SaveData_OLEDB = dbcommand.ExecuteScalar()
        Else
            SaveData_OLEDB = 0
        End If
    End Function

    Public Function SaveData_SQL(ByVal stask As String, ByVal ssql As String) As String
        Dim dbcommand As SqlCommand
        dbcommand = New SqlCommand(ssql, dbconn3)
        Try
            dbcommand.ExecuteNonQuery()
        Catch ex As Exception
            showError(1, "Error executing save data command ", ex.Message, "", ex.StackTrace)
        End Try
        If stask = "INSERT" Then
            dbcommand.CommandText = "SELECT @@IDENTITY"
            SaveData_SQL = dbcommand.ExecuteScalar()
        Else
            SaveData_SQL = 0
        End If
    End Function

    Sub sqlexecute(ByVal strin As String)
        '{demomode}
        If demomode = "YES" Then
            If InStr(strin, "where password", CompareMethod.Binary) <> 0 Then
                formerror = "Sorry, password changes can't be made while in demo mode."
                Exit Sub
            End If
        End If
        '{/demomode}
        If dbstringtype = "ODBC" Then
            sqlexecute_ODBC(strin)
        ElseIf dbstringtype = "OLEDB" Then
            sqlexecute_OLEDB(strin)
        ElseIf dbstringtype = "SQLSERVER" Then
            sqlexecute_SQL(strin)
        End If
    End Sub
    Sub sqlexecute_ODBC(ByVal strin As String)
        Dim dbcommand As OdbcCommand
        dbcommand = New OdbcCommand(strin, dbconn)
        Try
            dbcommand.ExecuteNonQuery()
        Catch ex As Exception
            showError(1, "Error storing data ", ex.Message, "", ex.StackTrace)
        End Try
        dbcommand.Dispose()
    End Sub
    Sub sqlexecute_OLEDB(ByVal strin As String)
        Dim dbcommand As OleDbCommand
        dbcommand = New OleDbCommand(strin, dbconn2)
        Try
            dbcommand.ExecuteNonQuery()
        Catch ex As Exception
            showError(1, "Error storing data ", ex.Message, "", ex.StackTrace)
        End Try
        dbcommand.Dispose()
    End Sub
    Sub sqlexecute_SQL(ByVal strin As String)
        Dim dbcommand As SqlCommand
        Dim result As Integer
        dbcommand = New SqlCommand(strin, dbconn3)
        Try
            result = dbcommand.ExecuteNonQuery()
        Catch ex As Exception
            showError(1, "Error storing data ", ex.Message, "", ex.StackTrace)
        End Try
        dbcommand.Dispose()
    End Sub
    'these versions don't have the try catch procedure and are used where failure is expected to be a common outcome.
    Sub sqlexecutenotry(ByVal strin As String)
        If dbstringtype = "ODBC" Then
            sqlexecutenotry_ODBC(strin)
        ElseIf dbstringtype = "OLEDB" Then
            sqlexecutenotry_OLEDB(strin)
        ElseIf dbstringtype = "SQLSERVER" Then
            sqlexecutenotry_SQL(strin)
        End If
    End Sub
    Sub sqlexecutenotry_ODBC(ByVal strin As String)
        Dim dbcommand As OdbcCommand
        Dim result As Integer
        dbcommand = New OdbcCommand(strin, dbconn)
        Try
            result = dbcommand.ExecuteNonQuery()
        Finally
            dbcommand.Dispose()
        End Try
    End Sub
    Sub sqlexecutenotry_OLEDB(ByVal strin As String)
        Dim dbcommand As OleDbCommand
        Dim result As Integer
        dbcommand = New OleDbCommand(strin, dbconn2)
        result = dbcommand.ExecuteNonQuery()
        dbcommand.Dispose()
    End Sub
    Sub sqlexecutenotry_SQL(ByVal strin As String)
        Dim dbcommand As SqlCommand
        Dim result As Integer
        dbcommand = New SqlCommand(strin, dbconn3)
        result = dbcommand.ExecuteNonQuery()
        dbcommand.Dispose()
    End Sub

End Class
End Namespace
