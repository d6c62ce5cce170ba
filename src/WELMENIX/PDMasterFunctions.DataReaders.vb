Imports System.Math
Imports System.Web
Imports System.IO
Imports System.Web.UI.WebControls ' allows datagrid to see dataitem
Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Xml

Namespace WELMENIX
Partial Public Class PDMasterFunctions ' DATA analysis
    Inherits System.Web.UI.Page
    Const cPDDBTypeODBC As String = "ODBC"
    Const cPDDBTypeOLEDB As String = "OLEDB"
    Const cPDDBTypeSQL As String = "SQLSERVER"
    Const cPDDBTypeAccess As String = "msaccess"
    Const cPDDBTypeFB As String = "firebird"
    Const cPDTrue As String = "YES"
    Const cPDDispMsgNoAddUpdtInDemo As String = "Sorry, no changes can be saved while in demo mode."
    Const cCFieldID As String = "pditem.pdi_id"

Public Function getversion() As String

        Dim lversionandbuild As String
        Dim lversion As String
        Dim lbuildcount As String
        Try
            lversionandbuild = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        Catch ex As Exception
            lversionandbuild = "100.0.0"
        End Try
        lversionandbuild = Replace(lversionandbuild, ".", "")
        lbuildcount = Right(lversionandbuild, 3)
        lversion = Left(lversionandbuild, Len(lversionandbuild) - 3)
        lversionandbuild = lversion & "." & lbuildcount
        getversion = lversionandbuild

        If Len(pdverlimits) > 0 Then
            getversion = getversion
        End If


    End Function
    Public Sub Write(restrin As String)

        ' remove any possible script injection. html does not support CRLF control strings
        Dim lstring As String = Server.HtmlEncode(restrin & "")
        lstring = Replace(lstring, vbLf, "<br>")   '<br /> doesn't work since the br is coded out;
        lstring = Replace(lstring, vbTab, "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
        'width is set by the .tdtext class
        HttpContext.Current.Response.Write( _
                        "<table cellpadding='0' cellspacing='0' border='0' bgcolor='#FFFFE7'" & _
                        "style='border-style:solid; border-width:1 1 1 1; border-color:#808080" & _
                        "'><td><font color=black class='tdtext'>" & lstring & " </td></tr></table>")

    End Sub
    Public Sub OpenDataReader(stable As String)
        setPDshopculture()

        'limit item data to max itemid published.
        If adminlevel = -1 Then    ' only need these checks for public pages
            If pditemlimit > 0 Then   ' if a limit system- limit user to the last system id of items
                stable = Replace(stable, "pditem.pdi_active=1", "pditem.pdi_active=1 and pditem.pdi_id<=" & CStr(pdmaxitemid) & " ")
            End If
            'limit category data to max catid published.
            If pdcatlimit > 0 Then   ' if a limit system- limit user to the last system id of categories
                stable = Replace(stable, "pdcategory.pdg_active=1", "pdcategory.pdg_active=1 and pdcategory.pdg_id<=" & CStr(pdmaxcatid) & " ")
            End If
            'limit customer data to max custid published.
            If pdcustlimit > 0 Then   ' if a limit system- limit user to the last system id of customers
                stable = Replace(stable, "pdcust.pdx_active=1", "pdcust.pdx_active=1 and pdcust.pdx_id<=" & CStr(pdmaxcustid) & " ")
            End If
        End If

        If dbstringtype = cPDDBTypeODBC Then
            OpenDataReader_ODBC(stable)
        ElseIf dbstringtype = cPDDBTypeOLEDB Then
            OpenDataReader_OLEDB(stable)
        ElseIf dbstringtype = cPDDBTypeSQL Then
            OpenDataReader_SQL(stable)
        End If
    End Sub
    Public Sub OpenDataReader_ODBC(stable As String)
        rscom = New OdbcCommand(stable, dbconn)
        Try
            ReadDataItem = rscom.ExecuteReader()
        Catch ex As Exception
            showError(1, "problem running: opendatareader", ex.Message, "", ex.StackTrace)
        End Try
    End Sub
    Public Sub OpenDataReader_OLEDB(stable As String)
        rscom2 = New OleDbCommand(stable, dbconn2)
        Try
            ReadDataItem = rscom2.ExecuteReader()
        Catch ex As Exception
            showError(1, "problem running: opendatareader", ex.Message, "", ex.StackTrace)
        End Try
    End Sub
    Public Sub OpenDataReader_SQL(stable As String)
        rscom3 = New SqlCommand(stable, dbconn3)
        Try
            ReadDataItem = rscom3.ExecuteReader()
        Catch ex As Exception
            showError(1, "problem running: opendatareader", ex.Message, "", ex.StackTrace)
        End Try
    End Sub

    Public Sub OpenDataReadernotry(stable As String)
        If dbstringtype = cPDDBTypeODBC Then
            OpenDataReadernotry_ODBC(stable)
        ElseIf dbstringtype = cPDDBTypeOLEDB Then
            OpenDataReadernotry_OLEDB(stable)
        ElseIf dbstringtype = cPDDBTypeSQL Then
            OpenDataReadernotry_SQL(stable)
        End If
    End Sub
    Public Sub OpenDataReadernotry_ODBC(stable As String)
        rscom = New OdbcCommand(stable, dbconn)
        ReadDataItem = rscom.ExecuteReader()
    End Sub
    Public Sub OpenDataReadernotry_OLEDB(stable As String)
        rscom2 = New OleDbCommand(stable, dbconn2)
        ReadDataItem = rscom2.ExecuteReader()
    End Sub
    Public Sub OpenDataReadernotry_SQL(stable As String)
        rscom3 = New SqlCommand(stable, dbconn3)
        ReadDataItem = rscom3.ExecuteReader()
    End Sub

    Public Sub CloseData()
        If readingpdsetup = 1 Then  '0 data analysis 1 setup analysis
            CloseSetupData()
        ElseIf dbstringtype = cPDDBTypeODBC Then
            CloseData_ODBC()
        ElseIf dbstringtype = cPDDBTypeOLEDB Then
            CloseData_OLEDB()
        ElseIf dbstringtype = cPDDBTypeSQL Then
            CloseData_SQL()
        End If
    End Sub
    Public Sub CloseData_ODBC()
        ReadDataItem.close()
        rscom.Dispose()
    End Sub
    Public Sub CloseData_OLEDB()
        ReadDataItem.close()
        rscom2.Dispose()
    End Sub
    Public Sub CloseData_SQL()
        ReadDataItem.close()
        rscom3.Dispose()
    End Sub

    'general item add functions. add page data to execute
    'mod/add/delete
    'Begin writing records to the database
    Public Sub OpenSetupDataWriter(stable As String, snodes As String)
        AddDatatable = stable
        If snodes = "" Then
            Adddatanode = "Merchants"
        Else
            'allow for non-standard root nodes
            Adddatanode = "Merchants/" & snodes
        End If
        AddDatafields = New ArrayList()
        AddDatavalues = New ArrayList()
        AddDatatypes = New ArrayList()
        writingpdsetup = 1
        If demomode = cPDTrue Then
            formerror = cPDDispMsgNoAddUpdtInDemo
        End If

    End Sub
    'Begin writing records to the database
  Public Sub OpenXmlDataWriter(stable As String, scolumn As String, snodes As String, sid As Integer)
        AddDatatable = stable & "/" & scolumn & "/" & sid
        If snodes = "" Then
            Adddatanode = "Merchants"
        Else
            'allow for non-standard root nodes
            Adddatanode = "Merchants/" & snodes
        End If
        AddDatafields = New ArrayList()
        AddDatavalues = New ArrayList()
        AddDatatypes = New ArrayList()
        writingxmldata = 1
        If demomode = cPDTrue Then
            formerror = cPDDispMsgNoAddUpdtInDemo
        End If

    End Sub
    Public Function SaveXmlData() As String

        Dim lfields As String()
        Dim lvalues As String()
        Dim ltypes As String()
        Dim Xmlstring As String
        Dim savecode As String
        Dim output As String

        'execute the saved add
        writingxmldata = 0
        If demomode = cPDTrue Then
            formerror = cPDDispMsgNoAddUpdtInDemo
            SaveXmlData = 0
        Else
            lfields = AddDatafields.ToArray(System.Type.GetType("System.String"))
            lvalues = AddDatavalues.ToArray(System.Type.GetType("System.String"))
            ltypes = AddDatatypes.ToArray(System.Type.GetType("System.String"))

            Dim ub As Integer = UBound(lvalues)
            Dim tabledef As Array
            tabledef = Split(AddDatatable, "/")
            Dim ltable As String
            Dim datacolumn As String
            Dim did As Integer
            ltable = tabledef(0)
            datacolumn = tabledef(1)
            did = tabledef(2)
            Dim nstring As String = Adddatanode
            Dim dataresult As String = ""
            Dim xmldoc As XmlDocument
            Dim fieldlist As XmlNodeList
            Dim i As Integer
            Dim j As Integer
            ' handle sql date value
            For i = 0 To ub
                If ltypes(i) = "system.datetime" Or ltypes(i) = "system.date" Or ltypes(i) = "system.number" Then
                    lvalues(i) = SaveNum(lvalues(i))
                End If
            Next
            Dim lquery As String
            lquery = "select " & datacolumn & " from " & ltable & " where " & cCFieldID & "=" & did
            Dim rssetup As System.Data.DataSet
            rssetup = New DataSet()
            FillDataSet(rssetup, lquery, "price2")
            If rssetup.Tables(0).Rows.Count > 0 Then
                dataresult = checkNull(rssetup.Tables(0).Rows(0).Item(datacolumn))
                If InStr(dataresult, "<Merchants") = 0 Or InStr(dataresult, "</Merchants>") = 0 Then
                    'missing or invalid root;
                    dataresult = "<Merchants></Merchants>"
                End If
            End If
            xmldoc = New XmlDocument()
            xmldoc.loadxml(dataresult)

            Dim fieldarray As Array
            fieldarray = Split(nstring, "/")
            Dim numparms As Integer
            numparms = UBound(fieldarray)
            Dim ftext As String
            Dim ltext As String
            ftext = ""
            Dim fcheck As XmlNode
            For j = 0 To numparms - 1
                If ftext = "" Then
                    ftext = ftext & fieldarray(j)
                Else
                    ftext = ftext & "/" & fieldarray(j)
                End If
                ltext = fieldarray(j + 1)
                'Select all nodes that have parm text
                xmldoc = New XmlDocument()
                xmldoc.loadxml(dataresult)
                fieldlist = xmldoc.SelectNodes(ftext)
                For Each currentitem As XmlNode In fieldlist
                    fcheck = currentitem.SelectSingleNode(ltext)  'items may be in 2 tables, do check. 

                    ' node does not exist; so cannot have a entry for it. 
                    If fcheck Is Nothing Then
                        Dim xnode As XmlNode = xmldoc.CreateNode(XmlNodeType.Element, ltext, "")
                        xnode.innertext = ""
                        currentitem.AppendChild(xnode)
                    End If
                Next
                Dim sw As New System.IO.StringWriter
                Dim xw As New XmlTextWriter(sw)
                xmldoc.WriteTo(xw)
                dataresult = sw.ToString()
            Next
            'next step is to put in data loaded elements
            'Select all nodes that have parm text
            xmldoc = New XmlDocument()
            xmldoc.loadxml(dataresult)
            fieldlist = xmldoc.SelectNodes(nstring)
            Dim setnode As XmlNode
            For Each currentitem As XmlNode In fieldlist
                For i = 0 To ub
                    fcheck = currentitem.SelectSingleNode(lfields(i))  'items may be in 2 tables, do check. 

                    ' node does not exist; so cannot have a entry for it. 
                    If fcheck Is Nothing Then
                        setnode = xmldoc.CreateNode(XmlNodeType.Element, lfields(i), "")
                        setnode.innertext = lvalues(i)
                        currentitem.AppendChild(setnode)
                    Else
                        If currentitem.SelectSingleNode(lfields(i)).innertext <> lvalues(i) Then
                            currentitem.SelectSingleNode(lfields(i)).innertext = lvalues(i)
                        End If
                    End If
                Next
            Next

            Dim sw2 As New System.IO.StringWriter
            Dim xw2 As New XmlTextWriter(sw2)
            xmldoc.WriteTo(xw2)
            Xmlstring = sw2.ToString()
            Xmlstring = FormatSqlText(Xmlstring)


            If dbtype = cPDDBTypeAccess Then
                savecode = "update " & ltable & " set [" & datacolumn & "]='" & Xmlstring & "'   Where pditem.pdi_id=" & did
            ElseIf dbtype = cPDDBTypeFB Then
                savecode = "update " & ltable & " set [" & datacolumn & "]='" & Xmlstring & "'   Where pditem.pdi_id=" & did
            Else
                savecode = "update " & ltable & " set [" & datacolumn & "]='" & Xmlstring & "'   Where pditem.pdi_id=" & did
            End If
            sqlexecute(savecode)

            'this is the id only if is an add/ not used with update
            output = 0
            SaveXmlData = output
        End If
    End Function
End Class
End Namespace
