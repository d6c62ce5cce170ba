' Builds report data for an order administration page and turns category parent links into
' breadcrumb text. The two report methods run SQL filtered by an inclusive date range and an
' optional status, add string display columns to the first result table, and fill them row by row.
' They also store column totals in the sfoot1 to sfoot6 fields, so a caller reads those fields
' after taking the returned DataView. The two tree methods follow nParentcatid upward from a
' category, or from an item's category, and join the names root first with an HTML-encoded arrow.
' A last helper runs a numeric check and passes its input back.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

  
    ''' <summary>
    ''' Turns both dates into the stored form with savedate before validating them. Each row's
    ''' figures are not read from the SELECT columns but from shared fields read right after
    ''' getOrderVariables is called with that row's nOrderID.
    ''' </summary>
    Public Function bindordersreport(ByVal fstartdate As String, ByVal fenddate As String, ByVal fstatus As String) As DataView
        fstartdate = savedate(fstartdate)
        fenddate = savedate(fenddate)

        ' Or evaluates both checks. If either date is invalid, formerror is set and Nothing is
        ' returned, so callers must test for Nothing before binding.
        If Not IsDate(fstartdate) Or Not IsDate(fenddate) Then
            formerror = StringTable.GetString(209990)
            Return Nothing
        End If

        Dim fstatussql As String
        ' "All" drops the status filter. Both date bounds use >= and <=, so orders on the start
        ' and end dates are included.
        If fstatus = "All" Then
            fstatussql = " WHERE dOrderDate >= " & fixsqldate(fstartdate) & " AND dOrderDate <= " & fixsqldate(fenddate)
        Else
            fstatussql = " WHERE sOrderStatusID = " & FormatSqlText(fstatus) & " AND dOrderDate >= " & fixsqldate(fstartdate) & " AND dOrderDate <= " & fixsqldate(fenddate) & " "
        End If

        Dim tDataSet As New DataSet
        Dim displaydemo As String = ""
        ' It also sets formerror, so a returned view can come with
        ' formerror set.
        If demomode = "YES" Then
            displaydemo = "(DEMO) "
            formerror = StringTable.GetString(211794)
        End If
        ' Display aliases such as 'Order #' and 'Customer' become the column names the view
        ' exposes, alongside the string columns added below.
        Dim mysqlquery As String = "SELECT nOrderID, sOrderID as 'Order #', dOrderDate, (sOrderSurname + ', ' + sOrderFirstname) as 'Customer', (sOrderBillCountry) as 'Country', sOrderStatusID as 'Status', sPaymentAuthCode as 'Payment', dOrderSubTotalPrice, dOrderTotalPrice, nOrderDiscount, dOrderCarrierCharge FROM Orders " & fstatussql
        FillDataSet(tDataSet, mysqlquery, "FL2")

        Dim tCol As DataColumn
        ' Formatted values go into new string columns, so the numeric source columns such as
        ' dOrderTotalPrice keep their original values.
        tCol = New DataColumn("Date", System.Type.GetType("System.String"))
        tDataSet.Tables(0).Columns.Add(tCol)

        tCol = New DataColumn("Subtotal", System.Type.GetType("System.String"))
        tDataSet.Tables(0).Columns.Add(tCol)

        tCol = New DataColumn("Discounts", System.Type.GetType("System.String"))
        tDataSet.Tables(0).Columns.Add(tCol)

        tCol = New DataColumn("Shipping", System.Type.GetType("System.String"))
        tDataSet.Tables(0).Columns.Add(tCol)

        tCol = New DataColumn("Tax", System.Type.GetType("System.String"))
        tDataSet.Tables(0).Columns.Add(tCol)

        tCol = New DataColumn("Total", System.Type.GetType("System.String"))
        tDataSet.Tables(0).Columns.Add(tCol)

        Dim orderscount As Integer
         ' Holds the last row index, not the count. With no orders it is -1, so the loop never
         ' runs and every footer shows showcurr(0).
         orderscount = tDataSet.Tables(0).Rows.Count - 1 ' count only. rows start at 0
        Dim st1, st2, st3, st4, st5, st6 As Double
        st1 = 0 : st2 = 0 : st3 = 0 : st4 = 0 : st5 = 0 : st6 = 0

        Dim ic As Integer
        For ic = 0 To orderscount
            ' This call must come before the reads below, since dOrdersub, dDiscounts,
            ' dCarrierrate, dOrdertaxtotal and dOrdertotal are read right after it for this row.
            getOrderVariables("", checkNullN(tDataSet.Tables(0).Rows(ic).Item("nOrderID")), "")
            tDataSet.Tables(0).Rows(ic).Item("Date") = showdate(CallByName(tDataSet.Tables(0).Rows(ic).Item("dOrderDate"), StringTable.GetString(211476), CallType.Get))
            tDataSet.Tables(0).Rows(ic).Item("Subtotal") = showcurr(dOrdersub)
            ' Only a positive discount gets a leading minus. A discount of 0 is shown as
            ' showcurr(0) with no sign.
            If dDiscounts > 0 Then
                tDataSet.Tables(0).Rows(ic).Item("Discounts") = "-" & showcurr(dDiscounts)
            Else
                tDataSet.Tables(0).Rows(ic).Item("Discounts") = showcurr(dDiscounts)
            End If
            tDataSet.Tables(0).Rows(ic).Item("Shipping") = showcurr(dCarrierrate)
            tDataSet.Tables(0).Rows(ic).Item("Tax") = showcurr(dOrdertaxtotal)
            tDataSet.Tables(0).Rows(ic).Item("Total") = showcurr(dOrdertotal)
            st1 = st1 + dOrdersub
            st2 = st2 + dDiscounts
            st3 = st3 + dCarrierrate
            st4 = st4 + dOrdertaxtotal
            st5 = st5 + dOrdertotal
        Next

        sfoot1 = showcurr(st1)
        ' The discount footer always gets the minus prefix, including when the summed discounts
        ' are zero.
        sfoot2 = "-" & showcurr(st2)
        sfoot3 = showcurr(st3)
        sfoot4 = showcurr(st4)
        sfoot5 = showcurr(st5)
        sfoot6 = showcurr(st6)

        ' The view is over the table named "FL2", the name passed to FillDataSet, which is the
        ' table the loop filled.
        Dim myDataView As New DataView(tDataSet.Tables("FL2"))
        Return myDataView
    End Function


    ''' <summary>
    ''' FillDataSet2 fills two tables, "FL1" from the item query and "FL2" from the order-line
    ''' query. Each FL1 row then gets the sums of Quantity and Items over every FL2 row whose Name
    ''' equals its own. The nested loop makes the work items times lines.
    ''' </summary>
    Public Function binditemreport(ByVal fstartdate As String, ByVal fenddate As String, ByVal fstatus As String) As DataView
        fstartdate = savedate(fstartdate)
        fenddate = savedate(fenddate)
        Dim st1, st2, st3, st4, st5, st6, sttemp, stitem, stave As Double
        Dim tDataSet As DataSet
        Dim vD As DataView
        Dim tCol As DataColumn
        Dim vi, vj, iCount, jcount As Integer
        Dim vvar1 As String
        Dim fstatussql, fitem, fordersubquery, fmainquery As String

        If fstatus = "All" Then
            vvar1 = StringTable.GetString(212312)
        Else
            vvar1 = StringTable.GetString(212312)
        End If
        fitem = StringTable.GetString(212337)
        ' The SQL text is put together from string-table entries, and the two status branches
        ' above give the same entry.
        fmainquery = StringTable.GetString(212370) & vvar1 & fitem

        If fstatus = "All" Then
            ' The status filter is built the same way as in bindordersreport and sits between the
            ' two string-table fragments of the order subquery.
            fstatussql = "WHERE O.dOrderDate >= " & fixsqldate(fstartdate) & " AND dOrderDate <= " & fixsqldate(fenddate) & " "
        Else
            fstatussql = " WHERE sOrderStatusID = " & FormatSqlText(fstatus) & " AND dOrderDate >= " & fixsqldate(fstartdate) & " AND dOrderDate <= " & fixsqldate(fenddate) & " "
        End If
        fordersubquery = StringTable.GetString(212619) & fstatussql & StringTable.GetString(213015)

        tDataSet = New DataSet

        FillDataSet2(tDataSet, fmainquery, "FL1", fordersubquery, "FL2")


        tCol = New DataColumn("Sku", System.Type.GetType("System.String"))
        tDataSet.Tables(0).Columns.Add(tCol)

        tCol = New DataColumn("Subtotal", System.Type.GetType("System.String"))
        tDataSet.Tables(0).Columns.Add(tCol)

        tCol = New DataColumn("Items", System.Type.GetType("System.String"))
        tDataSet.Tables(0).Columns.Add(tCol)

        tCol = New DataColumn("AveSales", System.Type.GetType("System.String"))
        tDataSet.Tables(0).Columns.Add(tCol)

        vi = tDataSet.Tables(0).Rows.Count
        vj = tDataSet.Tables(1).Rows.Count
        st1 = 0 : st2 = 0 : st3 = 0 : st4 = 0 : st5 = 0 : st6 = 0
        For iCount = 0 To vi - 1
            sttemp = 0 : stitem = 0 : stave = 0

            ' Sku and Name are overwritten in place with their HTML-encoded text before the inner
            ' loop runs.
            tDataSet.Tables(0).Rows(iCount).Item("Sku") = dohtmlencode(checkNull(tDataSet.Tables(0).Rows(iCount).Item("Sku")))
            tDataSet.Tables(0).Rows(iCount).Item("Name") = dohtmlencode(checkNull(tDataSet.Tables(0).Rows(iCount).Item("Name")))

            For jcount = 0 To vj - 1
                If checkNull(tDataSet.Tables(1).Rows(jcount).Item("Name")) = checkNull(tDataSet.Tables(0).Rows(iCount).Item("Name")) Then
                    sttemp = sttemp + checkNullN(tDataSet.Tables(1).Rows(jcount).Item("Quantity"))
                    stitem = stitem + checkNullN(tDataSet.Tables(1).Rows(jcount).Item("Items"))
                End If
            Next
            ' Items takes the raw number, while Subtotal and AveSales go through showcurr.
            tDataSet.Tables(0).Rows(iCount).Item("Items") = stitem
            tDataSet.Tables(0).Rows(iCount).Item("Subtotal") = showcurr(sttemp)
            ' Both sums must be above zero, which avoids division by zero. For example, a quantity
            ' sum of 150 over 4 items gives Math.Round(37.5, 2) = 37.5.
            If sttemp > 0.0 And stitem > 0.0 Then
                stave = Math.Round((sttemp / stitem), 2)
            Else
                stave = 0.0
            End If
            tDataSet.Tables(0).Rows(iCount).Item("AveSales") = showcurr(stave)
            ' Only st3 (items) and st5 (quantity sums) grow. The other totals add zero, which is
            ' why their footers are set to blank below.
            st1 = st1 + 0.0
            st2 = st2 + 0.0
            st3 = st3 + stitem
            st4 = st4 + 0.0
            st5 = st5 + sttemp
        Next

        sfoot1 = ""
        sfoot2 = ""
        ' sfoot3 gets the plain item total without currency formatting.
        sfoot3 = st3
        sfoot4 = ""
        sfoot5 = showcurr(st5)
        sfoot6 = ""
        vD = New DataView(tDataSet.Tables("FL1"))
        Return vD
    End Function


    ''' <summary>
    ''' Returns "" for empty or non-numeric input. Otherwise it follows each category to its parent
    ''' and stores names leaf first with an increasing ncatorder. For example, category 7 "Shirts"
    ''' with parent 3 "Clothing", whose parent is 0, gives the rows [Shirts, Clothing].
    ''' </summary>
    Public Function getsinglecategorytreeastext(ByVal scatid As String) As String
        If scatid = "" Or Not IsNumeric(scatid) Then
            Return ""
        End If
        Dim arrmain As String
        Dim tDataTable As DataTable
        Dim tCol As DataColumn
        Dim myNewRow As DataRow

        tDataTable = New DataTable("CATTREE")
        tCol = New DataColumn("sCatname", System.Type.GetType("System.String"))
        tDataTable.Columns.Add(tCol)

        tCol = New DataColumn("ncatorder", System.Type.GetType("System.Int32"))
        tDataTable.Columns.Add(tCol)

        ' first get selected category
        Dim ccount As Integer = scatid
        Dim ics As Integer = 0

        ' Stops when a parent ID of 0 is reached or when a lookup finds no row, because the Else
        ' branch sets ccount to 0.
        While (ccount <> 0)
            OpenDataReader("SELECT sCatname, nParentcatid FROM Categories WHERE nCatid = " & ccount & "")
            If CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
                myNewRow = tDataTable.NewRow()
                myNewRow("sCatname") = ReadData("sCatname")
                myNewRow("ncatorder") = ics

                tDataTable.Rows.Add(myNewRow)

                ccount = ReadDataN2("nParentcatid")
                ics = ics + 1
            Else
                ccount = 0
            End If
            ' Closes the shared reader on every pass, so the next OpenDataReader can open it
            ' again.
            CloseData()
        End While

        arrmain = ""
        Dim iValue As Integer
        iValue = tDataTable.Rows.Count - 1

        ics = iValue
        ' Walks the rows from last to first, so the root comes out first. The example above
        ' becomes "Clothing &gt; Shirts &gt; ".
        For ccount = 0 To iValue
            arrmain = arrmain & tDataTable.Rows(ics).Item("sCatname") & " &gt; "
            ics = ics - 1
        Next
        ' Removes the trailing six-character separator. When no rows were found, arrmain stays ""
        ' and is returned as is.
        If Right(arrmain, 6) = " &gt; " Then arrmain = Left(arrmain, Len(arrmain) - 6) ' removes final arrow
        Return Trim(arrmain)
    End Function
    ' **************************************************************************************
    ' **************************************************************************************
    Public Function getitemcategorytreeastext(ByVal sitemid As String) As String
        ' Finds the item's category in CategoryItems, then builds the same root-first path as
        ' getsinglecategorytreeastext.
        If sitemid = "" Or Not IsNumeric(sitemid) Then
            Return ""
        End If
        Dim arrmain As String
        Dim tDataTable As DataTable
        Dim tCol As DataColumn
        Dim myNewRow As DataRow

        tDataTable = New DataTable("CATTREE")
        tCol = New DataColumn("sCatname", System.Type.GetType("System.String"))
        tDataTable.Columns.Add(tCol)

        tCol = New DataColumn("ncatorder", System.Type.GetType("System.Int32"))
        tDataTable.Columns.Add(tCol)
        ' first get selected category
        OpenDataReader("SELECT * FROM CategoryItems WHERE nItemid = " & sitemid)
        Dim ccount, ics As Integer
        ' Only the first CategoryItems row is read, so an item linked to several categories yields
        ' one path. With no link, ccount is 0 and the result is "".
        If CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
            ccount = ReadDataN2("nCatid")
        Else
            ccount = 0
        End If
        CloseData()
        ics = 0
        While (ccount <> 0)
            OpenDataReader("SELECT sCatname, nParentcatid FROM Categories WHERE nCatid = " & ccount & "")
            If CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
                myNewRow = tDataTable.NewRow()
                myNewRow("sCatname") = ReadData("sCatname")
                myNewRow("ncatorder") = ics

                tDataTable.Rows.Add(myNewRow)

                ccount = ReadDataN2("nParentcatid")
                ics = ics + 1
            Else
                ccount = 0
            End If
            CloseData()
        End While

        arrmain = ""
        Dim iValue As Integer
        iValue = tDataTable.Rows.Count - 1

        ics = iValue
        For ccount = 0 To iValue
            arrmain = arrmain & tDataTable.Rows(ics).Item("sCatname") & " &gt; "
            ics = ics - 1
        Next

        If Right(arrmain, 6) = " &gt; " Then arrmain = Left(arrmain, Len(arrmain) - 6)
        Return Trim(arrmain)
    End Function

    ' ************************************************************************************************************
    ' ************************************************************************************************************
    ' SQL Garbage and checking values
    ' ************************************************************************************************************
    ' ************************************************************************************************************

    Public Function checksqlN(ByVal strin)
        ' Returns strin unchanged whether or not it is numeric. The only effect of a non-numeric
        ' value is the showError call with string-table messages.
        Dim i As Integer = 0
        If Not IsNumeric(strin) Then
            i = 1
        End If
        If i = 1 Then showError(0, StringTable.GetString(213279), StringTable.GetString(213312), "", "")
        Return strin
    End Function
End Class
End Namespace
