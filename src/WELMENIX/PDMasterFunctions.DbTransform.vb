' Copies every upload-type field in productdatabasefields into records built through the
' data-writer helpers. Each field becomes one pdfields record. Each non-empty attributes,
' attributetwo or attributethree column then becomes a pdattribute record, and the field's rows
' from attributeoptions are copied as pdattributeoption records linked to that attribute by the id
' SaveData returns. Each record is built by OpenDataWriter, then AddData calls, then SaveData, in
' that order. The work runs only when demo mode is off and the request op is "manageuploads".
' Outcome text goes to formerror and formaterror.
Imports System.Web
Imports System.data.sqlclient
Imports System.Web.UI
Imports System.Net.Mail
Imports System.Text
Imports App.Resources

Namespace WELMENIX
Partial Public Class PDMasterFunctions
	Inherits Page

    Public Sub dbtransform()
        ' In demo mode nothing is written; adminlevel is forced to 0 and the reason is left in
        ' formerror for the page to show.
        If demomode = "YES" Then
            adminlevel = 0
            formerror = "Database updates disabled in demo mode"
        Else
            ' Only "manageuploads" is handled, so any other op value leaves the database and
            ' formerror untouched.
            Select Case getrequest("op")
                Case "manageuploads"
                    Dim sql As String = "select * from productdatabasefields where type='upload'"
                    Dim ds6 As New DataSet
                    ' A failure reading the field list ends the sub before any record is written;
                    ' the later option queries have no such guard.
                    Try
                        FillDataSet(ds6, sql, StringTable.GetString(20471))
                    Catch ex As Exception
                        formerror = "Failed to retreive field list"
                        Exit Sub
                    End Try
                    ' The counter is declared outside the loop so it still holds a value at the
                    ' summary message: with 3 upload fields the loop runs 0 to 2 and i ends at 3,
                    ' and with none it stays 0.
                    Dim i As Integer
                    For i = 0 To ds6.Tables(0).Rows.Count - 1
                        OpenDataWriter("pdfields")
                        AddData("fieldname", ds6.Tables(0).Rows(i).Item("fieldname"), False)
                        AddData("fieldtitle", ds6.Tables(0).Rows(i).Item("fieldtitle"), False)
                        Dim newid As String = SaveData()
                        ' checkNull lets a null and an empty column both skip attribute creation,
                        ' so a field can yield zero to three pdattribute records.
                        If checkNull(ds6.Tables(0).Rows(i).Item("attributes")) <> "" Then
                            OpenDataWriter("pdattribute")

                            AddData("attributename", ds6.Tables(0).Rows(i).Item("attributes"), "other")
                            AddData("fieldname", ds6.Tables(0).Rows(i).Item("fieldname"), False)
                            ' The returned id is kept as an Integer because every option record
                            ' below stores it in pdattribute_pdattributeoption as a number.
                            Dim attrid As Integer = SaveData()
                            ' Doubling single quotes keeps a field name such as O'Neil inside the
                            ' literal as O''Neil.
                            Dim optsql As String = "select * from attributeoptions where fieldname='" & Replace(checkNull(ds6.Tables(0).Rows(i).Item("fieldname")), "'", "''") & "'"
                            Dim ds5 As New DataSet
                            FillDataSet(ds5, optsql, StringTable.GetString(43482))
                            ' The option query filters only by fieldname, so each attribute made
                            ' for the same field receives the same set of option rows.
                            For j As Integer = 0 To ds5.Tables(0).Rows.Count - 1
                                OpenDataWriter("pdattributeoption")
                                AddData("attributeoption", ds5.Tables(0).Rows(j).Item("attributeoption"), "other")
                                AddData("attributename", ds5.Tables(0).Rows(j).Item("attributename"), False)
                                AddData("fieldname", ds5.Tables(0).Rows(j).Item("fieldname"), False)
                                AddData(StringTable.GetString(31373), ds5.Tables(0).Rows(j).Item(StringTable.GetString(31373)), False)
                                AddData(StringTable.GetString(31539), ds5.Tables(0).Rows(j).Item(StringTable.GetString(31539)), False)
                                AddData("pdattribute_id", 0, "number")
                                AddData("pdfields_id", 1, "number")
                                ' This value ties the option to the pdattribute record saved just
                                ' above.
                                AddData("pdattribute_pdattributeoption", attrid, "number")
                                Dim newid6 As String = SaveData()
                            Next
                        End If
                        ' The second attribute column follows the same steps as the first, with
                        ' its own attribute record and option copies.
                        If checkNull(ds6.Tables(0).Rows(i).Item("attributetwo")) <> "" Then
                            OpenDataWriter("pdattribute")

                            AddData("attributename", ds6.Tables(0).Rows(i).Item("attributetwo"), "other")
                            AddData("fieldname", ds6.Tables(0).Rows(i).Item("fieldname"), False)
                            Dim attrid As Integer = SaveData()
                            Dim optsql As String = "select * from attributeoptions where fieldname='" & Replace(checkNull(ds6.Tables(0).Rows(i).Item("fieldname")), "'", "''") & "'"
                            Dim ds5 As New DataSet
                            FillDataSet(ds5, optsql, StringTable.GetString(43482))
                            For j As Integer = 0 To ds5.Tables(0).Rows.Count - 1
                                OpenDataWriter("pdattributeoption")
                                AddData("attributeoption", ds5.Tables(0).Rows(j).Item("attributeoption"), "other")
                                AddData("attributename", ds5.Tables(0).Rows(j).Item("attributename"), False)
                                AddData("fieldname", ds5.Tables(0).Rows(j).Item("fieldname"), False)
                                AddData(StringTable.GetString(31373), ds5.Tables(0).Rows(j).Item(StringTable.GetString(31373)), False)
                                AddData(StringTable.GetString(31539), ds5.Tables(0).Rows(j).Item(StringTable.GetString(31539)), False)
                                AddData("pdattribute_id", 0, "number")
                                AddData("pdfields_id", 1, "number")
                                AddData("pdattribute_pdattributeoption", attrid, "number")
                                Dim newid6 As String = SaveData()
                            Next
                        End If
                        ' The third attribute column repeats the pattern once more for the same
                        ' field row.
                        If checkNull(ds6.Tables(0).Rows(i).Item("attributethree")) <> "" Then
                            OpenDataWriter("pdattribute")

                            AddData("attributename", ds6.Tables(0).Rows(i).Item("attributethree"), "other")
                            AddData("fieldname", ds6.Tables(0).Rows(i).Item("fieldname"), False)
                            Dim attrid As Integer = SaveData()
                            Dim optsql As String = "select * from attributeoptions where fieldname='" & Replace(checkNull(ds6.Tables(0).Rows(i).Item("fieldname")), "'", "''") & "'"
                            Dim ds5 As New DataSet
                            FillDataSet(ds5, optsql, StringTable.GetString(43482))
                            For j As Integer = 0 To ds5.Tables(0).Rows.Count - 1
                                OpenDataWriter("pdattributeoption")
                                AddData("attributeoption", ds5.Tables(0).Rows(j).Item("attributeoption"), "other")
                                AddData("attributename", ds5.Tables(0).Rows(j).Item("attributename"), False)
                                AddData("fieldname", ds5.Tables(0).Rows(j).Item("fieldname"), False)
                                AddData(StringTable.GetString(31373), ds5.Tables(0).Rows(j).Item(StringTable.GetString(31373)), False)
                                AddData(StringTable.GetString(31539), ds5.Tables(0).Rows(j).Item(StringTable.GetString(31539)), False)
                                AddData("pdattribute_id", 0, "number")
                                AddData("pdfields_id", 1, "number")
                                AddData("pdattribute_pdattributeoption", attrid, "number")
                                Dim newid6 As String = SaveData()
                            Next
                        End If
                    Next

                    ' The schema change runs once, after all fields are processed, and it runs
                    ' even when no upload fields were found.
                    sqlexecute("Alter table productdatabasefields ADD COLUMN type_1 VARCHAR(45) ")
                    ' The message is appended to any text already in formerror and reports the
                    ' final loop counter as the number of fields handled.
                    formerror = formerror & StringTable.GetString(43820) & i & " - Upload fields transformed"
                    formaterror = "message info"


            End Select
        End If

    End Sub

End Class
End Namespace
