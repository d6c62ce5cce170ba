' Duplicates a catalog item with its category, price, option-group and image rows, and loads an
' item's option groups and option entries for display. makecopyofitem reads the source cs_catalog
' row and writes it back as a new row through OpenDataWriter, AddData and SaveData. It then passes
' the new id to copycategories, copyitemprices, copyoptiongroups and copyitemimages. Each copier
' clears the target id's rows and re-adds the source rows column by column, skipping the column
' named by string entry 8928 and replacing itemid. bindoptions loads groups and entries into one
' DataSet, fills display columns and links the two tables with a relation.
Imports System
Imports System.Data
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Text
Imports System.Math
Imports App.Resources


Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

#Region " copy "

#Region " copyitem "

    ''' <summary>
    ''' Returns a view over the item's option groups, with a relation to their option entries so a
    ''' bound control can reach each group's entries.
    ''' </summary>
    Function bindoptions(ByVal fitemid As String) As DataView
        Dim i As Integer
        Dim X As Integer
        Dim OptionsData As DataSet
        Dim ovalue As String
        Dim newcolumn As DataColumn
        ' Val keeps only the leading numeric part of the id, so "12abc" queries item 12, and
        ' groups come back in group_order.
        Dim sqlselect5 As String = "SELECT  * from  cs_optiongroups where itemid = " & Val(fitemid) & " order by group_order"
        Dim sqlselect6 As String = StringTable.GetString(207451)

        Dim ptype As Double
        Dim rel1 As DataRelation
        Dim tbl1 As DataView
        Dim oprice As Integer
        OptionsData = New DataSet


        ' Loads two tables into one DataSet: the groups query into the table named by entry 208283
        ' and the second query into cs_optionitems.
        FillDataSet2(OptionsData, sqlselect5, StringTable.GetString(208283), sqlselect6, "cs_optionitems")

        ' A computed OptionID on the group table, taken from the column named by entry 8928, gives
        ' the relation a parent column to join on.
        newcolumn = New DataColumn("OptionID", Type.GetType("System.Int64"))
        newcolumn.Expression = StringTable.GetString(8928)
        OptionsData.Tables(0).Columns.Add(newcolumn)

        ' Plain column, filled in the loop below with a readable name for group_type.
        newcolumn = New DataColumn("group_typename2", Type.GetType("System.String"))
        OptionsData.Tables(0).Columns.Add(newcolumn)


        ' oprice holds a row count here, not a price.
        oprice = OptionsData.Tables(0).Rows.Count

        For i = 0 To oprice - 1
            ' Maps group_type to a label; for example 3 gives "Dropdown Option", and any value
            ' outside 0 to 4 falls back to "Text Entry".
            ptype = checkNullN(OptionsData.Tables(0).Rows(i).Item("group_type"))
            If ptype = 0 Then
                ovalue = "Text Entry"
            ElseIf (ptype = 1) Then
                ovalue = "Radio Buttons"
            ElseIf (ptype = 2) Then
                ovalue = "Checkboxes"
            ElseIf (ptype = 3) Then
                ovalue = "Dropdown Option"
            ElseIf (ptype = 4) Then
                ovalue = "Date Pick (mm/dd/yy)"
            Else
                ovalue = "Text Entry"
            End If
            OptionsData.Tables(0).Rows(i).Item("group_typename2") = ovalue

            ' A blank OptionFinishedString is shown as "Unassigned" rather than left empty.
            If checkNull(OptionsData.Tables(0).Rows(i).Item("OptionFinishedString")) = "" Then
                OptionsData.Tables(0).Rows(i).Item("OptionFinishedString") = "Unassigned"
            End If


        Next

        ' On the entry table OptionID mirrors Option_Group, so both tables expose a same-named
        ' Int64 column for the relation.
        newcolumn = New DataColumn("OptionID", Type.GetType("System.Int64"))
        newcolumn.Expression = "Option_Group"
        OptionsData.Tables(1).Columns.Add(newcolumn)

        newcolumn = New DataColumn("OptionPriceDisplayval", Type.GetType("System.String"))
        OptionsData.Tables(1).Columns.Add(newcolumn)

        newcolumn = New DataColumn("Option_group_typename", Type.GetType("System.String"))
        OptionsData.Tables(1).Columns.Add(newcolumn)


        oprice = OptionsData.Tables(1).Rows.Count

        For i = 0 To oprice - 1
            ' The price display value is copied only when optionref equals string entry 486; other
            ' rows get a single space so the cell is not empty.
            If checkNull(OptionsData.Tables(1).Rows(i).Item("optionref")) = StringTable.GetString(486) Then
                OptionsData.Tables(1).Rows(i).Item("OptionPriceDisplayval") = checkNullN(OptionsData.Tables(1).Rows(i).Item("OptionPriceDisplay")) & ""
            Else
                OptionsData.Tables(1).Rows(i).Item("OptionPriceDisplayval") = " "
            End If

            ' Builds the price label from op_ptype: 1 gives "$" and 2 gives "%" before showcurr of
            ' the column named by entry 111232, 4 gives "=" before showcurr of the column named by
            ' entry 107077, and 3 or any other value gives string entry 67096.
            ptype = checkNullN(OptionsData.Tables(1).Rows(i).Item("op_ptype"))
            If ptype = 1 Then
                ovalue = "$" & showcurr(checkNullN(OptionsData.Tables(1).Rows(i).Item(StringTable.GetString(111232))))
            ElseIf (ptype = 2) Then
                ovalue = "%" & showcurr(checkNullN(OptionsData.Tables(1).Rows(i).Item(StringTable.GetString(111232))))
            ElseIf (ptype = 3) Then
                ovalue = StringTable.GetString(67096)
            ElseIf (ptype = 4) Then
                ovalue = "=" & showcurr(checkNullN(OptionsData.Tables(1).Rows(i).Item(StringTable.GetString(107077))))
            Else
                ovalue = StringTable.GetString(67096)
            End If
            OptionsData.Tables(1).Rows(i).Item("Option_group_typename") = ovalue & ""


            ' Both checkNull calls always run, since And does not short-circuit; the label becomes
            ' "Unassigned" only when both columns are blank.
            If checkNull(OptionsData.Tables(1).Rows(i).Item("option1display")) = "" And checkNull(OptionsData.Tables(1).Rows(i).Item(StringTable.GetString(85433))) = "" Then
                OptionsData.Tables(1).Rows(i).Item("option1display") = "Unassigned"
            End If
        Next
        ' The last argument False adds the relation without constraints, so entries whose
        ' Option_Group has no matching group do not raise an error when it is added.
        rel1 = New DataRelation("catalogRelation", _
            OptionsData.Tables(StringTable.GetString(208283)).Columns("OptionID"), _
            OptionsData.Tables("cs_optionitems").Columns("OptionID"), False)
        OptionsData.Relations.Add(rel1)

        Dim cView As DataView
        cView = _
            New DataView(OptionsData.Tables(StringTable.GetString(208283)))

        ' The view wraps the group table only; entries are reached through catalogRelation.
        bindoptions = cView
    End Function

    ''' <summary>
    ''' Returns the id of the new catalog row. Child rows are copied after the item row is saved,
    ''' because each copier needs the new id.
    ''' </summary>
    Function makecopyofitem(ByVal fitemid As String) As Integer
        Dim i As Integer
        Dim X As Integer
        Dim itemid As Integer
        Dim sqlselect As String
        Dim dataset1 As DataSet
        Dim temp As String

        ' Demo mode ("YES") skips copying; in that case no rows are written and the
        ' caller gets the source id back as if it were the copy.
        If demomode = "YES" Then
            makecopyofitem = fitemid
        Else

            ' The source item is read with all its columns so every column can be replayed into
            ' the new row.
            sqlselect = "select * from cs_catalog where itemid=" & Val(fitemid)
            dataset1 = New DataSet


            FillDataSet(dataset1, sqlselect, StringTable.GetString(21699))
            itemid = 0
            ' itemid starts at 0 and keeps that value if no source row is found, in which case the
            ' child copiers are still called with 0.
            For i = 0 To dataset1.Tables(0).Rows.Count - 1

                ' write data
                OpenDataWriter("cs_catalog")
                ' Each column becomes one AddData call between OpenDataWriter and SaveData, using
                ' the column's own name.
                For X = 0 To dataset1.Tables(0).Columns.Count - 1
                    ' The column named by entry 8928 is never written; copyoptiongroups reads the
                    ' same column as each group's key.
                    If dataset1.Tables(0).Columns(X).ColumnName = StringTable.GetString(8928) Then

                    ElseIf dataset1.Tables(0).Columns(X).ColumnName = "item_title" Then
                        ' Only item_title is changed, so "Shirt" is saved as "Copy of Shirt".
                        AddData(dataset1.Tables(0).Columns(X).ColumnName, "Copy of " & dataset1.Tables(0).Rows(i).Item(dataset1.Tables(0).Columns(X).ColumnName), StringTable.GetString(24288))
                    Else
                        ' String-typed columns are written with type tag 24288. Other columns are
                        ' written with tag 21645 only if their value passes IsNumeric, so null
                        ' values are left out.
                        If dataset1.Tables(0).Columns.Item(X).DataType.ToString() = "System.String" Then
                            AddData(dataset1.Tables(0).Columns(X).ColumnName, dataset1.Tables(0).Rows(i).Item(dataset1.Tables(0).Columns(X).ColumnName), StringTable.GetString(24288))

                        ElseIf IsNumeric(dataset1.Tables(0).Rows(i).Item(dataset1.Tables(0).Columns(X).ColumnName)) Then
                            AddData(dataset1.Tables(0).Columns(X).ColumnName, dataset1.Tables(0).Rows(i).Item(dataset1.Tables(0).Columns(X).ColumnName), StringTable.GetString(21645))
                        End If

                    End If
                Next
                ' SaveData ends the row, and its return value is kept as the new item's id for the
                ' child copies below.
                itemid = SaveData()
            Next
            ' copy categories
            copycategories(fitemid, itemid)

            ' copy prices
            copyitemprices(fitemid, itemid)

            ' copy optiongroups and items
            copyoptiongroups(fitemid, itemid)


            ' copy images
            copyitemimages(fitemid, itemid)

            ' The id is the last value SaveData returned, or 0 if nothing was saved.
            makecopyofitem = itemid

        End If ' end if not demo mode
    End Function
    '*******************************************************************
    '   copy categories
    '*******************************************************************
    Sub copycategories(ByVal fromitemid As String, ByVal toitemid As String)
        Dim dataset1 As DataSet
        Dim sqlselect As String
        Dim i As Integer
        Dim X As Integer
        Dim ptemp As Integer
        ' Clearing the target's rows first means running the copy again against the same id
        ' replaces its categories instead of adding duplicates.
        sqlexecute("delete from cs_itemcategory where itemid = " & Val(toitemid))

        sqlselect = "select * from cs_itemcategory where itemid = " & Val(fromitemid)
        dataset1 = New DataSet
        FillDataSet(dataset1, sqlselect, StringTable.GetString(32188))

        For i = 0 To dataset1.Tables(0).Rows.Count - 1

            ' write data
            OpenDataWriter("cs_itemcategory")
            For X = 0 To dataset1.Tables(0).Columns.Count - 1
                ' Same column rules as the item copy, except that itemid is set to the new item's
                ' id so each category row points at the copy.
                If dataset1.Tables(0).Columns(X).ColumnName = StringTable.GetString(8928) Then

                ElseIf dataset1.Tables(0).Columns(X).ColumnName = "itemid" Then
                    AddData(dataset1.Tables(0).Columns(X).ColumnName, toitemid, StringTable.GetString(24288))
                Else

                    If dataset1.Tables(0).Columns.Item(X).DataType.ToString() = "System.String" Then
                        AddData(dataset1.Tables(0).Columns(X).ColumnName, dataset1.Tables(0).Rows(i).Item(dataset1.Tables(0).Columns(X).ColumnName), StringTable.GetString(24288))

                    ElseIf IsNumeric(dataset1.Tables(0).Rows(i).Item(dataset1.Tables(0).Columns(X).ColumnName)) Then
                        AddData(dataset1.Tables(0).Columns(X).ColumnName, dataset1.Tables(0).Rows(i).Item(dataset1.Tables(0).Columns(X).ColumnName), StringTable.GetString(21645))
                    End If
                End If
            Next
            ' The returned id is not needed, because category rows have no children to copy.
            ptemp = SaveData()
        Next
    End Sub
    '*******************************************************************
    '   copy item prices
    '*******************************************************************
    Sub copyitemprices(ByVal fromitemid As String, ByVal toitemid As String)
        Dim dataset1 As DataSet
        Dim sqlselect As String
        Dim i As Integer
        Dim X As Integer
        Dim ptemp As Integer
        ' Deletes the target's price rows first, so the copy replaces them instead of adding to
        ' them.
        sqlexecute("delete from cs_itemprices where itemid = " & Val(toitemid))

        sqlselect = "select * from cs_itemprices where itemid = " & Val(fromitemid)
        dataset1 = New DataSet
        FillDataSet(dataset1, sqlselect, StringTable.GetString(32188))

        For i = 0 To dataset1.Tables(0).Rows.Count - 1

            ' write data
            OpenDataWriter("cs_itemprices")
            For X = 0 To dataset1.Tables(0).Columns.Count - 1
                If dataset1.Tables(0).Columns(X).ColumnName = StringTable.GetString(8928) Then

                ElseIf dataset1.Tables(0).Columns(X).ColumnName = "itemid" Then
                    ' Each copied price row is tied to the new item through itemid, and the other
                    ' columns are copied as they are.
                    AddData(dataset1.Tables(0).Columns(X).ColumnName, toitemid, StringTable.GetString(24288))
                Else
                    If dataset1.Tables(0).Columns.Item(X).DataType.ToString() = "System.String" Then
                        AddData(dataset1.Tables(0).Columns(X).ColumnName, dataset1.Tables(0).Rows(i).Item(dataset1.Tables(0).Columns(X).ColumnName), StringTable.GetString(24288))

                    ElseIf IsNumeric(dataset1.Tables(0).Rows(i).Item(dataset1.Tables(0).Columns(X).ColumnName)) Then
                        AddData(dataset1.Tables(0).Columns(X).ColumnName, dataset1.Tables(0).Rows(i).Item(dataset1.Tables(0).Columns(X).ColumnName), StringTable.GetString(21645))
                    End If
                End If
            Next
            ptemp = SaveData()
        Next
    End Sub
    '*******************************************************************
    '   copy item images
    '*******************************************************************
    Sub copyitemimages(ByVal fromitemid As String, ByVal toitemid As String)
        Dim dataset1 As DataSet
        Dim sqlselect As String
        Dim i As Integer
        Dim X As Integer
        Dim ptemp As Integer
        ' Deletes the target's image rows first, so the copy replaces them instead of adding to
        ' them.
        sqlexecute("delete from cs_itemimages where itemid = " & Val(toitemid))

        sqlselect = "select * from cs_itemimages where itemid = " & Val(fromitemid)
        dataset1 = New DataSet
        FillDataSet(dataset1, sqlselect, StringTable.GetString(32188))


        For i = 0 To dataset1.Tables(0).Rows.Count - 1

            ' write data
            OpenDataWriter("cs_itemimages")
            For X = 0 To dataset1.Tables(0).Columns.Count - 1
                If dataset1.Tables(0).Columns(X).ColumnName = StringTable.GetString(8928) Then

                ElseIf dataset1.Tables(0).Columns(X).ColumnName = "itemid" Then
                    AddData(dataset1.Tables(0).Columns(X).ColumnName, toitemid, StringTable.GetString(24288))

                Else
                    If dataset1.Tables(0).Columns.Item(X).DataType.ToString() = "System.String" Then
                        AddData(dataset1.Tables(0).Columns(X).ColumnName, dataset1.Tables(0).Rows(i).Item(dataset1.Tables(0).Columns(X).ColumnName), StringTable.GetString(24288))

                    ElseIf IsNumeric(dataset1.Tables(0).Rows(i).Item(dataset1.Tables(0).Columns(X).ColumnName)) Then
                        AddData(dataset1.Tables(0).Columns(X).ColumnName, dataset1.Tables(0).Rows(i).Item(dataset1.Tables(0).Columns(X).ColumnName), StringTable.GetString(21645))
                    End If
                End If
            Next
            ' Image rows have no dependents, so the returned id is discarded.
            ptemp = SaveData()
        Next
    End Sub
    '*******************************************************************
    '   copy optiongroups
    '*******************************************************************
    Sub copyoptiongroups(ByVal fromitemid As String, ByVal toitemid As String)
        Dim dataset1 As DataSet
        Dim sqlselect As String
        Dim i As Integer
        Dim X As Integer
        Dim ptemp As Integer
        ' Deletes only cs_optiongroups rows for the target id before copying groups.
        sqlexecute("delete from cs_optiongroups where itemid = " & Val(toitemid))

        sqlselect = "select * from cs_optiongroups where itemid = " & Val(fromitemid)
        dataset1 = New DataSet
        FillDataSet(dataset1, sqlselect, StringTable.GetString(32188))
        For i = 0 To dataset1.Tables(0).Rows.Count - 1

            ' write data
            OpenDataWriter("cs_optiongroups")
            For X = 0 To dataset1.Tables(0).Columns.Count - 1
                If dataset1.Tables(0).Columns(X).ColumnName = StringTable.GetString(8928) Then

                ElseIf dataset1.Tables(0).Columns(X).ColumnName = "itemid" Then
                    AddData(dataset1.Tables(0).Columns(X).ColumnName, toitemid, StringTable.GetString(24288))

                Else
                    If dataset1.Tables(0).Columns.Item(X).DataType.ToString() = "System.String" Then
                        AddData(dataset1.Tables(0).Columns(X).ColumnName, dataset1.Tables(0).Rows(i).Item(dataset1.Tables(0).Columns(X).ColumnName), StringTable.GetString(24288))

                    ElseIf IsNumeric(dataset1.Tables(0).Rows(i).Item(dataset1.Tables(0).Columns(X).ColumnName)) Then
                        AddData(dataset1.Tables(0).Columns(X).ColumnName, dataset1.Tables(0).Rows(i).Item(dataset1.Tables(0).Columns(X).ColumnName), StringTable.GetString(21645))
                    End If
                End If
            Next
            ' Here the returned id matters: it is the new group's id, needed for that group's
            ' entries.
            ptemp = SaveData()

            ' Passes the source group's key and the new group's id, pairing each old group with
            ' its copy before the next group is written.
            copyoptionitems(dataset1.Tables(0).Rows(i).Item(StringTable.GetString(8928)), ptemp)

        Next
    End Sub


#End Region

#End Region

End Class
End Namespace
