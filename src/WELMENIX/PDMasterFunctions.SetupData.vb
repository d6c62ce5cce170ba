' Stores settings, language and admin data as XML documents rooted at Merchants, kept in one
' column of a table's row with PDid 1, and reads and writes named fields inside them.
' SaveSetupData takes parallel lists of field names, values and types from shared fields, loads
' the stored XML, creates any missing elements along the target path, sets each field, and writes
' the whole document back with an UPDATE. Each reader family keeps its document and selected nodes
' in shared fields: an Open call must run before the Read calls, which query that node set, and a
' Close call clears it. Stored text without a Merchants root is read as an empty Merchants
' document.
Imports System.Web
Imports System.Data
Imports System.Xml
Imports Microsoft.VisualBasic

Namespace WELMENIX
Partial Public Class PDMasterFunctions
    Inherits System.Web.UI.Page

    ' database reader time ****************************************
    'Fields to builder sql string of processing end and value data type
    'setup data xml variables *********************************
    'language data xml variables *********************************
    'admin xml variables *****************************

Public Function SaveSetupData() As String
        writingpdsetup = 0

        Dim sdatafields, sdatavalues, sdatatypes_a As String()
        Dim xmldoc As XmlDocument
        Dim xmlNodes As XmlNodeList
        Dim ds As DataSet
        Dim icolumns As Integer
        Dim strxmlb, strxml, strfields, stable, snode, sxpath_a As String
        Dim stringWriter_a As System.IO.StringWriter
        Dim sxmlarray As Array
        Dim sxnode, sxmlnodebase As String
        Dim xmlWriter As System.Xml.XmlTextWriter
        Dim ii, ib As Integer
        Dim xxmlNodes As XmlNodeList
        Dim node, objElemNew, xnodeNew As XmlNode

        'Fields to send to create a table entry
        If demomode = "YES" Then
            ' In demo mode nothing is read or written and only formerror is set; the function
            ' returns 0 (as a string) on both paths, so callers must check formerror to tell a
            ' refusal from a save.
            formerror = "ERROR_noprivileges"
            SaveSetupData = 0
            Exit Function
        End If

        ' The three lists are parallel: index ib names, values and types the same field. Loop
        ' bounds come from the values list, so names and types need at least as many entries; an
        ' empty values list gives UBound -1 and no field is written.
        sdatafields = AddDatafields.ToArray(Type.GetType("System.String"))
        sdatavalues = AddDatavalues.ToArray(Type.GetType("System.String"))
        sdatatypes_a = AddDatatypes.ToArray(Type.GetType("System.String"))
        icolumns = UBound(sdatavalues)
        stable = AddDatatable
        snode = Adddatanode
        strxmlb = ""
        For ib = 0 To icolumns
            If sdatatypes_a(ib) = "number" Or sdatatypes_a(ib) = "decimal" Or sdatatypes_a(ib) = "percent" Then
                sdatavalues(ib) = Me.SaveNum(sdatavalues(ib))
            End If
        Next

        ' The row with PDid 1 must already exist; without it the update changes nothing.
        strfields = "select * from " & stable & " where PDid =1"
        ds = New DataSet
        FillDataSet(ds, strfields, "D")
        If ds.Tables(0).Rows.Count > 0 Then
            ' The table name is also the column name. Only PDmerchantdata goes through pdcrypt,
            ' and only when dbcryptxml is not "none"; other tables are read through checkNull.
            If AddDatatable = "PDmerchantdata" Then
                If dbcryptxml = "none" Then
                    strxmlb = Me.checkNull(ds.Tables(0).Rows(0).Item(stable))
                Else
                    strxmlb = Me.pdcrypt(ds.Tables(0).Rows(0).Item(stable))
                End If
            Else
                strxmlb = Me.checkNull(ds.Tables(0).Rows(0).Item(stable))
            End If
        End If
        ' Text that lacks the Merchants root, for example after decrypting,
        ' restarts as an empty document, and the save then replaces the stored data.
        If InStr(strxmlb, "<Merchants") = 0 Or InStr(strxmlb, "</Merchants>") = 0 Then
            strxmlb = "<Merchants></Merchants>"
        End If

        xmldoc = New XmlDocument
        xmldoc.XmlResolver = Nothing
        xmldoc.LoadXml(strxmlb)

        ' Each path segment after the first is created if missing. For snode
        ' "Merchants/General/Tax", the parts are Merchants, General and Tax, and UBound is 2. On
        ' pass ii=0, every Merchants node gets a General child if it lacks one. On pass ii=1,
        ' every Merchants/General node gets a Tax child.
        sxmlarray = Split(snode, "/")

        sxmlnodebase = UBound(sxmlarray)
        sxnode = ""
        For ii = 0 To sxmlnodebase - 1
            If sxnode <> "" Then
                sxnode = sxnode & "/" & sxmlarray(ii)
            Else
                sxnode = sxnode & sxmlarray(ii)
            End If
            sxpath_a = sxmlarray(ii + 1)
            ' The document is re-parsed from strxmlb on each pass and then serialised back, so
            ' each level sees the elements added on the previous pass.
            xmldoc = New XmlDocument
            xmldoc.XmlResolver = Nothing
            xmldoc.LoadXml(strxmlb)
            xxmlNodes = xmldoc.SelectNodes(sxnode)

            For Each node In xxmlNodes
                If Not node.SelectSingleNode(sxpath_a) Is Nothing Then
                Else
                    objElemNew = xmldoc.CreateNode(Xml.XmlNodeType.Element, sxpath_a, "")
                    objElemNew.InnerText = ""
                    xnodeNew = node.AppendChild(objElemNew)
                End If
            Next
            stringWriter_a = New System.IO.StringWriter
            xmlWriter = New System.Xml.XmlTextWriter(stringWriter_a)
            xmldoc.WriteTo(xmlWriter)
            strxmlb = stringWriter_a.ToString()
        Next

        xmldoc = New XmlDocument
        xmldoc.XmlResolver = Nothing
        xmldoc.LoadXml(strxmlb)
        ' Every node matching snode receives every field. If nothing matches, the document is
        ' unchanged but is still written back.
        xmlNodes = xmldoc.SelectNodes(snode)


        For Each node In xmlNodes
            For ib = 0 To icolumns
                If Not node.SelectSingleNode(sdatafields(ib)) Is Nothing Then

                    ' An existing element is rewritten only when its text differs; a missing
                    ' element is appended with the value.
                    If node.SelectSingleNode(sdatafields(ib)).InnerText <> sdatavalues(ib) Then
                        node.SelectSingleNode(sdatafields(ib)).InnerText = sdatavalues(ib)
                    End If
                Else
                    objElemNew = xmldoc.CreateNode(Xml.XmlNodeType.Element, sdatafields(ib), "")
                    objElemNew.InnerText = sdatavalues(ib)
                    xnodeNew = node.AppendChild(objElemNew)
                End If
            Next
        Next
        stringWriter_a = New System.IO.StringWriter
        xmlWriter = New System.Xml.XmlTextWriter(stringWriter_a)
        xmldoc.WriteTo(xmlWriter)
        strxml = stringWriter_a.ToString()


        ' make the xml string sql ready
        If AddDatatable = "PDmerchantdata" Then
            If dbcryptxml = "none" Then
                strxml = Me.FormatSqlText(strxml)
            Else
                strxml = Me.FixcryptAP(Me.pdcrypt(strxml))
            End If
        Else
            strxml = Me.FormatSqlText(strxml)
        End If

        ' The XML is embedded as a quoted SQL literal. The sqlserver branch adds the N prefix for
        ' Unicode text; the other database types use plain quotes.
        If dbtype = "sqlserver" Then
            strfields = "Update " & stable & " set " & stable & " = N'" & strxml & "' where PDid =1"
        ElseIf dbtype = "MSSQL2000" Then
            strfields = "Update " & stable & " set " & stable & " = '" & strxml & "' where PDid =1"
        Else
            strfields = "Update " & stable & " set " & stable & " = '" & strxml & "' where PDid =1"
        End If
        sqlexecute(strfields)
        SaveSetupData = 0

    End Function

    Public Sub OpenSetupDataReader(ByVal strin As String, ByVal strinb As String)
        Dim xpath As String
        Dim sxmldata As String
        ' Only PDsetupmerchants checks the node name with checkxmlnodename; the other tables
        ' accept strinb as given.
        If strin = "PDsetupmerchants" And Not checkxmlnodename(strinb) Then
            Me.showErrorMessage("Invalid_xml_node_name")
            Exit Sub
        End If
        ' When adminlevel is -1, the cached strings setupxml, langxml or encryptedxml are used. If
        ' the cache is empty, or at any other level, the row is read from the database.
        If adminlevel = -1 Then
            If strin = "PDsetupdata" Then
                sxmldata = Me.setupxml
            ElseIf strin = "PDsetupmerchants" Then
                sxmldata = Me.langxml
            ElseIf strin = "PDmerchantdata" Then
                sxmldata = Me.encryptedxml
            Else
                sxmldata = ""
            End If
        Else
            sxmldata = ""
        End If
        If sxmldata = "" Or IsDBNull(sxmldata) Then
            OpenDataReader("select * from " & strin & " where PDid =1")
            If ReadDataItem.Read Then
                If strin = "PDmerchantdata" And dbcryptxml <> "none" Then
                    ' Only merchant data is decrypted here, and only when dbcryptxml is not "none".
                    sxmldata = Me.pdcrypt(ReadData(strin))
                Else
                    sxmldata = ReadData(strin)
                End If

            End If
            CloseData()
        End If
        ' readingpdsetup stays 1 until CloseSetupData resets it to 0.
        readingpdsetup = 1
        If InStr(sxmldata, "<Merchants") = 0 Or InStr(sxmldata, "</Merchants>") = 0 Then
            sxmldata = "<Merchants></Merchants>"
        End If
        ' Both the apostrophe and the entity are replaced: "a'&lt;b" becomes "a&#60;b".
        sxmldata = System.Text.RegularExpressions.Regex.Replace(sxmldata, "'(&lt;)", "&#60;")
        setupxmldoc = New XmlDocument
        setupxmldoc.XmlResolver = Nothing
        setupxmldoc.LoadXml(sxmldata)
        ' An empty strinb selects the Merchants elements themselves. Otherwise, for example,
        ' "General" selects every General child of any Merchants element.
        If strinb = "" Then
            xpath = "//Merchants"
        Else
            xpath = "//Merchants/" & strinb
        End If
        setupxmlNodes = setupxmldoc.SelectNodes(xpath)
    End Sub
    ''' <summary>
    ''' Loads any table, column and row id into the same setupxmldoc and setupxmlNodes, so the
    ''' ReadSetupData functions work on it too. There is no cache, no pdcrypt and no node-name check
    ''' here.
    ''' </summary>
    Public Sub OpenXmlDataReader(ByVal stable As String, ByVal scolumn As String, ByVal snode As String, ByVal sid As Integer)
        Dim sxmldata, xpath As String

        OpenDataReader("select " & scolumn & " from " & stable & " where PDid =" & sid)
        If ReadDataItem.Read Then
            sxmldata = ReadData(scolumn)
        Else
            sxmldata = ""
        End If
        CloseData()
        readingpdsetup = 1
        If InStr(sxmldata, "<Merchants") = 0 Or InStr(sxmldata, "</Merchants>") = 0 Then
            sxmldata = "<Merchants></Merchants>"
        End If
        setupxmldoc = New XmlDocument
        setupxmldoc.XmlResolver = Nothing
        setupxmldoc.LoadXml(sxmldata)
        If snode = "" Then
            xpath = "//Merchants"
        Else
            xpath = "//Merchants/" & snode
        End If
        setupxmlNodes = setupxmldoc.SelectNodes(xpath)
    End Sub

    ''' <summary>
    ''' Reselects nodes in the document that is already loaded, without reading the database again.
    ''' An Open call must have set setupxmldoc first.
    ''' </summary>
    Public Sub ChangeSetupDataReaderNode(ByVal strinb As String)
        Dim xpath As String
        If strinb = "" Then
            xpath = "//Merchants"
        Else
            xpath = "//Merchants/" & strinb
        End If
        setupxmlNodes = setupxmldoc.SelectNodes(xpath)
    End Sub

    ''' <summary>
    ''' The loop overwrites data on every node, so the last selected node decides the result. When
    ''' that node lacks the child, the null access is caught and the result is "", even if earlier
    ''' nodes had a value.
    ''' </summary>
    Public Function ReadSetupData(ByVal strin As String) As String
        Dim rssetupitem As XmlNode
        Dim data As String
        data = ""
        'this check ensures setupxmlNodes is not blank ************
        If Not IsNothing(setupxmlNodes) Then
            For Each rssetupitem In setupxmlNodes
                Try
                    data = rssetupitem.SelectSingleNode(strin).InnerText & ""
                Catch
                    data = ""
                End Try
            Next
        Else
            data = ""
        End If
        ReadSetupData = data
    End Function
    ''' <summary>
    ''' Missing and non-numeric values both become 0 before formatting. For example, text "12.5"
    ''' passes through CDbl and CStr before shownum formats it, while "abc" yields shownum("0").
    ''' </summary>
    Public Function ReadSetupDataN(ByVal strin As String) As String
        Dim rssetupitem As XmlNode
        Dim data As String
        Dim datanumber As Double
        data = ""
        'this check ensures setupxmlNodes is not blank ************
        If Not IsNothing(setupxmlNodes) Then
            For Each rssetupitem In setupxmlNodes
                Try
                    data = rssetupitem.SelectSingleNode(strin).InnerText & ""
                Catch
                    data = "0"
                End Try
            Next
        End If

        If IsDBNull(data) Or Not IsNumeric(data) Then
            datanumber = 0
        Else
            datanumber = CDbl(data)
        End If
        ReadSetupDataN = Me.shownum(CStr(datanumber))
    End Function
    ''' <summary>
    ''' Uses the same lookup as ReadSetupDataN but returns the unformatted Double, with 0 for
    ''' missing or non-numeric text.
    ''' </summary>
    Public Function ReadSetupDataN2(ByVal strin As String) As Double
        Dim rssetupitem As XmlNode
        Dim data As String
        Dim datanumber As Double
        data = ""
        'this check ensures setupxmlNodes is not blank ************
        If Not IsNothing(setupxmlNodes) Then
            For Each rssetupitem In setupxmlNodes
                Try
                    data = rssetupitem.SelectSingleNode(strin).InnerText & ""
                Catch
                    data = "0"
                End Try
            Next
        End If

        If IsDBNull(data) Or Not IsNumeric(data) Then
            datanumber = 0
        Else
            datanumber = CDbl(data)
        End If
        ReadSetupDataN2 = datanumber
    End Function
    ''' <summary>
    ''' Uses the same lookup and fallback to 0 as ReadSetupDataN, but formats through showNumC.
    ''' </summary>
    Public Function ReadSetupDataC(ByVal strin As String) As String
        Dim rssetupitem As XmlNode
        Dim data As String
        Dim datanumber As Double
        data = ""
        'this check ensures setupxmlNodes is not blank ************
        If Not IsNothing(setupxmlNodes) Then
            For Each rssetupitem In setupxmlNodes
                Try
                    data = rssetupitem.SelectSingleNode(strin).InnerText & ""
                Catch
                    data = "0"
                End Try
            Next
        End If

        If IsDBNull(data) Or Not IsNumeric(data) Then
            datanumber = 0
        Else
            datanumber = CDbl(data)
        End If
        ReadSetupDataC = Me.showNumC(CStr(datanumber))
    End Function


    ''' <summary>
    ''' After this call, the Read functions return their empty or zero defaults until another Open
    ''' call runs.
    ''' </summary>
    Public Sub CloseSetupData()
        setupxmldoc = Nothing
        setupxmlNodes = Nothing
        readingpdsetup = 0
    End Sub
    'language data read *******************************************************************
    Public Function openlangnode(ByVal strin As String) As Boolean
        ' The language document is loaded once and reused by later calls, since nothing here sets
        ' langxmldoc back to Nothing. When no row is found, langxml keeps its earlier value. There
        ' is no Merchants fallback, and LoadXml sits outside the Try, so bad or empty text throws
        ' instead of returning False.
        If IsNothing(langxmldoc) Then
            OpenDataReader("select * from PDsetupmerchants where PDid =1")
            If ReadDataItem.Read Then
                Me.langxml = Me.ReadData("PDsetupmerchants")
            End If
            CloseData()
            langxmldoc = New XmlDocument
            langxmldoc.XmlResolver = Nothing
            langxmldoc.LoadXml(langxml)
        End If
        Try
            ' The Try covers only the selection: an XPath made invalid by strin returns False.
            langxmlNodes = langxmldoc.SelectNodes("//Merchants/" & strin)
            openlangnode = True
        Catch
            openlangnode = False
        End Try
    End Function
    ''' <summary>
    ''' As in ReadSetupData, the last selected node wins, and a missing child gives "".
    ''' </summary>
    Public Function Readlangtag(ByVal strin As String) As String
        Dim rssetupitem As XmlNode
        Dim data As String
        data = ""
        'this check ensures langxmlNodes is not blank ************
        If Not IsNothing(langxmlNodes) Then
            For Each rssetupitem In langxmlNodes
                Try
                    data = rssetupitem.SelectSingleNode(strin).InnerText & ""
                Catch
                    data = ""
                End Try
            Next
        End If
        Readlangtag = data
    End Function
    ''' <summary>
    ''' Only the node set is cleared. The cached langxmldoc stays loaded for the next openlangnode.
    ''' </summary>
    Public Sub closelangnode()
        langxmlNodes = Nothing
    End Sub
    'end language data read *******************************************************************
    'admin xml file reading read *******************************************************************
    Public Function openxmldoc(ByVal sxml As String) As Boolean
        ' The text must contain "<infCert", "<SignatureValue>" and "/"; otherwise it is replaced
        ' by an empty Merchants document.
        If InStr(sxml, "<infCert") = 0 Or InStr(sxml, "<SignatureValue>") = 0 Or InStr(sxml, "/") = 0 Then
            sxml = "<Merchants></Merchants>"
        End If
        adminxmldoc = New XmlDocument
        adminxmldoc.XmlResolver = Nothing
        adminxmldoc.LoadXml(sxml)
        Try
            ' Selecting "/" yields the document node alone, so ReadXmltag evaluates its XPath from
            ' the document, for example "//SignatureValue".
            adminxmlNodes = adminxmldoc.SelectNodes("/")
            openxmldoc = True
        Catch
            openxmldoc = False
        End Try
    End Function
    Public Function ReadXmltag(ByVal snode As String) As String
        Dim rssetupitem As XmlNode
        Dim data As String
        data = ""
        'this check ensures adminxmlNodes is not blank ************
        If Not IsNothing(adminxmlNodes) Then
            For Each rssetupitem In adminxmlNodes
                Try
                    data = rssetupitem.SelectSingleNode(snode).InnerText & ""
                Catch
                    data = ""
                End Try
            Next
        End If
        ReadXmltag = data
    End Function
    ''' <summary>
    ''' Only the node set is cleared. adminxmldoc is replaced by the next openxmldoc call.
    ''' </summary>
    Public Sub closeXmldoc()
        adminxmlNodes = Nothing
    End Sub
    'end admin xml file reading *******************************************************************


End Class
End Namespace
