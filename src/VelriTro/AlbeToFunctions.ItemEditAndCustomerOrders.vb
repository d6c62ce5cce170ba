' Builds the DataViews that pages bind to: the items of a numeric subcategory for editing, a
' customer's order list with view-order buttons, and the downloadable items of a customer or an
' order with download buttons or status text. Each function builds SQL from string-table fragments
' and the caller's id, loads rows through the shared data helpers, then adds computed string
' columns row by row. Page state such as sEmail, demomode, popuptype and the window sizes decides
' which query runs and which script each button calls.
#Region "Imports"
Imports System
Imports System.Web
Imports System.Data
Imports App.Resources
#End Region

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Returns Nothing when scatid is empty or not numeric, so callers must handle a null view.
    ''' Otherwise every column is a String, filled from the reader one row per record.
    ''' </summary>
    Public Function binditemstoedit(ByVal scatid As String) As DataView
        If scatid = "" Or Not (IsNumeric(scatid)) Then
            binditemstoedit = Nothing
            Exit Function
        End If

        Dim dcitems As DataColumn
        Dim dritem As DataRow
        Dim dtitems As DataTable
        Dim vitems As DataView

        Dim strSQL As String = StringTable.GetString(132921) & scatid & StringTable.GetString(133485)

        dtitems = New DataTable(StringTable.GetString(119048))

        dcitems = New DataColumn("cprodid", Type.GetType("System.String"))
        dtitems.Columns.Add(dcitems)

        dcitems = New DataColumn(StringTable.GetString(31168), Type.GetType("System.String"))
        dtitems.Columns.Add(dcitems)

        dcitems = New DataColumn(StringTable.GetString(31276), Type.GetType("System.String"))
        dtitems.Columns.Add(dcitems)

        dcitems = New DataColumn(StringTable.GetString(31302), Type.GetType("System.String"))
        dtitems.Columns.Add(dcitems)

        dcitems = New DataColumn(StringTable.GetString(31321), Type.GetType("System.String"))
        dtitems.Columns.Add(dcitems)

        dcitems = New DataColumn(StringTable.GetString(31287), Type.GetType("System.String"))
        dtitems.Columns.Add(dcitems)

        dcitems = New DataColumn(StringTable.GetString(31194), Type.GetType("System.String"))
        dtitems.Columns.Add(dcitems)

        dcitems = New DataColumn(StringTable.GetString(31334), Type.GetType("System.String"))
        dtitems.Columns.Add(dcitems)

        ' The reader opened here is shared state. The loop reads a property, named by a
        ' string-table entry, from ReadDataItem until it is False, and CloseData releases the
        ' reader once the loop ends.
        OpenDataReader(strSQL)
        While CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get))
            dritem = dtitems.NewRow()
            ' cprodid is read through ReadDataN, but the column is typed String, so the value is
            ' stored as text.
            dritem("cprodid") = ReadDataN("cprodid")
            dritem(StringTable.GetString(31168)) = ReadData(StringTable.GetString(31168))
            dritem(StringTable.GetString(31276)) = ReadDataC(StringTable.GetString(31276))
            dritem(StringTable.GetString(31302)) = ReadDataC(StringTable.GetString(31302))
            dritem(StringTable.GetString(31321)) = ReadData(StringTable.GetString(31321))
            dritem(StringTable.GetString(31287)) = ReadData(StringTable.GetString(31287))
            dritem(StringTable.GetString(31194)) = ReadData(StringTable.GetString(31194))
            dritem(StringTable.GetString(31334)) = ReadData(StringTable.GetString(31334))
            dtitems.Rows.Add(dritem)
        End While
        CloseData()

        ' DefaultView has no filter or sort, so rows stay in the order the query returned them.
        vitems = dtitems.DefaultView
        Return vitems

    End Function

    ''' <summary>
    ''' Returns Nothing for an empty or non-numeric id. When an email is known and demo mode is off,
    ''' the query needs both the account number and the email to match, and lists the newest
    ''' zorderid first.
    ''' </summary>
    Public Function bindcustomerorders(ByVal scustomerid As String) As DataView
        If scustomerid = "" Or Not (IsNumeric(scustomerid)) Then
            bindcustomerorders = Nothing
            Exit Function
        End If

        Dim sSQL As String
        Dim cndorders As DataColumn
        Dim i As Integer

        ' A blank email or demomode "YES" falls back to the string-table query, which is keyed
        ' only on the id.
        If checkNull(sEmail) = "" Or demomode = "YES" Then
            sSQL = StringTable.GetString(133554) & scustomerid & StringTable.GetString(133631)
        Else
            sSQL = "select zorderid, cdateordered, " _
             & "copenstatus, cPONUM from tblzorders where cacctnum = '" & scustomerid _
             & "' and cemail ='" & FormatSqlText(sEmail) _
             & "' order by zorderid desc"
        End If

        Dim corders As New DataSet
        FillDataSet(corders, sSQL, "corders")
        ' The three added columns start as DBNull. xordernum ends up holding the formatted order
        ' date, not a number.
        cndorders = New DataColumn("xordernum", Type.GetType("System.String"))
        corders.Tables(0).Columns.Add(cndorders)

        cndorders = New DataColumn("xorderkey", Type.GetType("System.String"))
        corders.Tables(0).Columns.Add(cndorders)

        cndorders = New DataColumn("cbuttons", Type.GetType("System.String"))
        corders.Tables(0).Columns.Add(cndorders)

        Dim idsttest As Date

        For i = 0 To corders.Tables(0).Rows.Count - 1

            ' getOrderKey is computed from the raw zorderid. It is computed again for the button
            ' URL below, so both uses see the same key.
            corders.Tables(0).Rows(i)("xorderkey") = getOrderKey(corders.Tables(0).Rows(i)("zorderid"))

            ' Rows with no order date keep a null xordernum. The date is converted by
            ' concatenating to a string and then using CType.
            If Not (IsDBNull(corders.Tables(0).Rows(i)("cdateordered"))) Then
                idsttest = CType(corders.Tables(0).Rows(i)("cdateordered") & "", Date)
                corders.Tables(0).Rows(i)("xordernum") = showdate(idsttest.ToShortDateString)
            End If

            ' When popuptype is "window", the button opens the order through popit, sized by
            ' ordwinw and ordwinh. Any other value uses redir, with noeditor=1 added to the URL.
            If popuptype = "window" Then
                corders.Tables(0).Rows(i)("cbuttons") = getButton("ViewOrder", "", "popit('vieworder.aspx?zkey=" & _secureBaseUrl & "&zorderid=" & corders.Tables(0).Rows(i)("zorderid") & StringTable.GetString(134299) & getOrderKey(corders.Tables(0).Rows(i)("zorderid")) & StringTable.GetString(24335) & ordwinw & StringTable.GetString(24330) & ordwinh & StringTable.GetString(134310), "")
            Else
                corders.Tables(0).Rows(i)("cbuttons") = getButton("ViewOrder", "", "redir('vieworder.aspx?noeditor=1&zkey=" & _secureBaseUrl & "&zorderid=" & corders.Tables(0).Rows(i)("zorderid") & StringTable.GetString(134299) & getOrderKey(corders.Tables(0).Rows(i)("zorderid")) & StringTable.GetString(134398) & ordwinw & StringTable.GetString(107704) & ordwinh & StringTable.GetString(134407), "")
            End If

        Next i

        ' The view is looked up by the name "corders", the same name passed to FillDataSet, and is
        ' expected to be the Tables(0) edited above.
        Dim vcorders As New DataView(corders.Tables("corders"))
        Return vcorders


    End Function

    ''' <summary>
    ''' When zorderid is 0 and scustomerid is positive, rows are selected by customer. When
    ''' scustomerid is 0 and zorderid is positive, they are selected by order. Any other pair leaves
    ''' sSQL as "" when it is passed to FillDataSet.
    ''' </summary>
    Public Function bindcustomerdownloads(ByVal scustomerid As Integer, ByVal zorderid As Integer) As DataView
        Dim sSQL As String = ""
        Dim shost As String
        Dim cndorders As DataColumn
        Dim i As Integer

        If zorderid = 0 And scustomerid > 0 Then

            If checkNull(sEmail) = "" Or demomode = "YES" Then
                sSQL = StringTable.GetString(134424) & scustomerid
            Else
                'force a check on email
                sSQL = StringTable.GetString(135178) & scustomerid _
                & StringTable.GetString(135934) & FormatSqlText(sEmail) _
                & StringTable.GetString(135983)
            End If

        ElseIf scustomerid = 0 And zorderid > 0 Then

            ' The by-order path adds no email condition, unlike the by-customer path.
            sSQL = StringTable.GetString(136169) & zorderid

        End If

        Dim currDs As New DataSet

        FillDataSet(currDs, sSQL, "orderitems")

        cndorders = New DataColumn("xordernum", Type.GetType("System.String"))
        currDs.Tables(0).Columns.Add(cndorders)

        cndorders = New DataColumn(StringTable.GetString(136916), Type.GetType("System.String"))
        currDs.Tables(0).Columns.Add(cndorders)

        cndorders = New DataColumn(StringTable.GetString(136945), Type.GetType("System.String"))
        currDs.Tables(0).Columns.Add(cndorders)
        Dim idsttest As Date

        For i = 0 To currDs.Tables(0).Rows.Count - 1

            If Not (IsDBNull(currDs.Tables(0).Rows(i)("cdateordered"))) Then
                idsttest = CType(currDs.Tables(0).Rows(i)("cdateordered") & "", Date)
                currDs.Tables(0).Rows(i)("xordernum") = idsttest.ToShortDateString
            End If

            ' A dateexpire that is not a date is replaced with today plus two days. For example, a
            ' run on the 10th writes the 12th, so such a row cannot count as expired in the check
            ' below.
            If Not IsDate(currDs.Tables(0).Rows(i)("dateexpire")) Then
                currDs.Tables(0).Rows(i)("dateexpire") = System.DateTime.Now.AddDays(2).ToShortDateString
            End If

            ' Only the first matching case sets the row's status. cDownloaded 0 gives the err247
            ' text. Otherwise a past expiry gives err248. Otherwise a non-null zdowntrackid gets a
            ' download button. Rows that match no case keep both added columns null.
            If currDs.Tables(0).Rows(i)("cDownloaded") = 0 Then
                currDs.Tables(0).Rows(i)(StringTable.GetString(136945)) = geterrtext("err247")
            ElseIf System.DateTime.Now > Convert.ToDateTime(currDs.Tables(0).Rows(i)("dateexpire")) Then
                currDs.Tables(0).Rows(i)(StringTable.GetString(136945)) = geterrtext("err248")

            ElseIf Not (IsDBNull(currDs.Tables(0).Rows(i)("zdowntrackid"))) Then

                ' With popuptype "window", the server host name picks the script. If the host
                ' contains the string-table fragment, the window width and height are not
                ' appended.
                shost = HttpContext.Current.Request.ServerVariables("SERVER_NAME")

                If popuptype = "window" Then
                    If InStr(shost, StringTable.GetString(137010)) > 0 Then
                        currDs.Tables(0).Rows(i)(StringTable.GetString(136916)) = getButton("DownloadItem", "", StringTable.GetString(137066) & currDs.Tables(0).Rows(i)("zdowntrackid") & StringTable.GetString(137111) & currDs.Tables(0).Rows(i)("cprodid"), "")
                    Else
                        currDs.Tables(0).Rows(i)(StringTable.GetString(136916)) = getButton("DownloadItem", "", StringTable.GetString(137124) & currDs.Tables(0).Rows(i)("zdowntrackid") & StringTable.GetString(137111) & currDs.Tables(0).Rows(i)("cprodid") & StringTable.GetString(24335) & alertwinw & StringTable.GetString(24330) & alertwinh & StringTable.GetString(137217), "")
                    End If
                Else
                    ' The non-window path puts a different string-table separator before alertwinh
                    ' and uses its own closing fragment.
                    currDs.Tables(0).Rows(i)(StringTable.GetString(136916)) = getButton("DownloadItem", "", StringTable.GetString(137258) & currDs.Tables(0).Rows(i)("zdowntrackid") & StringTable.GetString(137111) & currDs.Tables(0).Rows(i)("cprodid") & StringTable.GetString(24335) & alertwinw & StringTable.GetString(24834) & alertwinh & StringTable.GetString(137351), "")
                End If
            End If
        Next i

        Dim vcurrDs As New DataView(currDs.Tables("orderitems"))
        Return vcurrDs


    End Function
End Class
End Namespace
