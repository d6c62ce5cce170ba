Imports System.Data.OleDb
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Xml
Imports System.Text.RegularExpressions

Imports WELMENIX

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    'used for save functions

    'used for display functions

#Region "New DB save method"

    Sub OpenXmlDataWriter(ByVal stable As String, ByVal scolumn As String, ByVal snodes As String, ByVal sid As Integer)
        AddDatatable = stable & Chr(34) & scolumn & Chr(34) & sid
        If snodes = "" Then
            Adddatanode = "Merchants"
        Else
            Adddatanode = "Merchants/" & snodes
        End If
        AddDatafields = New ArrayList
        AddDatavalues = New ArrayList
        AddDatatypes = New ArrayList
        writingxmldata = 1
        If demomode = "YES" Then
            formerror = "<font color=red><P><B><center>Demo mode is turned on : updates are not permitted</center></B></P></font>"
        End If
    End Sub

    Function SaveXmlData() As String
        writingxmldata = 0

        If demomode = "YES" Then
            formerror = "<font color=red><P><B><center>Demo mode is turned on : updates are not permitted</center></B></P></font>"
            SaveXmlData = 0
            Exit Function
        End If

        Dim arrfields() As String = AddDatafields.ToArray(Type.GetType("System.String"))
        Dim arrvalues() As String = AddDatavalues.ToArray(Type.GetType("System.String"))
        Dim arrtypes() As String = AddDatatypes.ToArray(Type.GetType("System.String"))
        Dim arrfieldscount = UBound(arrvalues)
        Dim telements() As String = Split(AddDatatable, Chr(34))
        Dim scolumnf As String = telements(0)
        Dim scolumnv As String = telements(1)
        Dim scolumni As Integer = telements(2)

        Dim tnode As String = Adddatanode

        Dim I As Integer

        For I = 0 To arrfieldscount
            If arrtypes(I) = "numeric" Or arrtypes(I) = "check" Or arrtypes(I) = "combo" Then
                arrvalues(I) = SaveNum(arrvalues(I))
            End If
        Next

        Dim strSQLstring As String = "select " & scolumnv & " from " & scolumnf & " where " _
            & "id" & "=" & scolumni

        Dim mdataset as New Dataset
        FillDataSet(mdataset, strSQLstring, "data")
        Dim stringtouse As String = ""
        If mdataset.Tables(0).Rows.Count > 0 Then
            stringtouse = checkNull(mdataset.Tables(0).Rows(0).Item(scolumnv))
            If InStr(stringtouse, "<Merchants") = 0 Or InStr(stringtouse, "</Merchants>") = 0 Then
                stringtouse = "<Merchants></Merchants>"
            End If
        End If

        Dim queryXMLDoc As New XmlDocument
        queryXMLDoc.LoadXml(stringtouse)

        Dim atnodes() As String = Split(tnode, "/")
        Dim atnodescount As Integer = UBound(atnodes)

        Dim unode As String = ""
        Dim addtonode As String = ""

        For I = 0 To atnodescount - 1
            If unode <> "" Then
                unode = unode & "/" & atnodes(I)
            Else
                unode = unode & atnodes(I)
            End If
            addtonode = atnodes(I + 1)
            Dim rnode As XmlNodeList
            Dim xNode As XmlNode
            queryXMLDoc = New XmlDocument
            queryXMLDoc.LoadXml(stringtouse)
            rnode = queryXMLDoc.SelectNodes(unode)
            For Each xNode In rnode
                Dim newNode As XmlNode
                Dim qnode As XmlNode
                qnode = xNode.SelectSingleNode(addtonode)
                If qnode Is Nothing Then
                    newNode = queryXMLDoc.CreateNode(XmlNodeType.Element, addtonode, "")
                    newNode.InnerText = ""
                    Dim insertedNode As XmlNode = xNode.AppendChild(newNode)
                End If
            Next
            Dim mtextwriter As StringWriter = New StringWriter()
            Dim mxmlwriter As XmlTextWriter = New XmlTextWriter(mtextwriter)
            queryXMLDoc.WriteTo(mxmlwriter)
            stringtouse = mtextwriter.ToString()
        Next

        queryXMLDoc = New XmlDocument
        queryXMLDoc.LoadXml(stringtouse)

        Dim rnodesend As XmlNodeList

        Dim yNode As XmlNode

        rnodesend = queryXMLDoc.SelectNodes(tnode)


        For Each yNode In rnodesend

            For I = 0 To arrfieldscount

                If yNode.SelectSingleNode(arrfields(I)) Is Nothing Then
                    Dim newdNode As XmlNode
                    newdNode = queryXMLDoc.CreateNode(XmlNodeType.Element, arrfields(I), "")
                    newdNode.InnerText = arrvalues(I)
                    Dim insertednodd As XmlNode = yNode.AppendChild(newdNode)
                Else
                    If yNode.SelectSingleNode(arrfields(I)).InnerText <> arrvalues(I) Then
                        yNode.SelectSingleNode(arrfields(I)).InnerText = arrvalues(I)
                    End If
                End If
            Next
        Next

        Dim mtextwirterd As StringWriter = New StringWriter()
        Dim mxmlwriterd As XmlTextWriter = New XmlTextWriter(mtextwirterd)
        queryXMLDoc.WriteTo(mxmlwriterd)
        Dim stringtosave As String = mtextwirterd.ToString()

        stringtosave = FormatSqlText(stringtosave)

        Dim strSQLinsert As String

        If MasterFunctions.dbtype = "msaccess" Then
            strSQLinsert = "update " & scolumnf & " set " & scolumnv & " = '" & stringtosave _
                & "' where id=" & scolumni
        Else If MasterFunctions.dbtype = "oracle" Then
            strSQLinsert = "update " & scolumnf & " set " & scolumnv & " = '" & stringtosave _
                & "' where id=" & scolumni
        Else
            strSQLinsert = "update " & scolumnf & " set " & scolumnv & " = '" & stringtosave _
                & "' where id=" & scolumni
        End If

        sqlexecute(strSQLinsert)

        SaveXmlData = 0

    End Function
#End Region

    Function SaveSetupData() As String

        writingpdsetup = 0
        If demomode = "YES" Then
            formerror = "<font color=red><P><B><center>Demo mode is turned on : updates are not permitted</center></B></P></font>"
            SaveSetupData = 0
            Exit Function
        End If

        Dim arrfields() As String = AddDatafields.ToArray(Type.GetType("System.String"))
        Dim arrvalues() As String = AddDatavalues.ToArray(Type.GetType("System.String"))
        Dim arrtypes() As String = AddDatatypes.ToArray(Type.GetType("System.String"))
        Dim arrfieldscount = UBound(arrvalues)
        Dim scolumnv As String = AddDatatable
        Dim tnode As String = Adddatanode

        Dim I As Integer

        For I = 0 To arrfieldscount
            If arrtypes(I) = "numeric" Or arrtypes(I) = "check" Or arrtypes(I) = "combo" Then
                arrvalues(I) = SaveNum(arrvalues(I))
            End If
        Next

        Dim strSQLstring As String = "select " & scolumnv & " from pdsetup where id=1"

        Dim mdataset As New Dataset
        FillDataSet(mdataset, strSQLstring, "data")
        Dim stringtouse As String = ""
        If mdataset.Tables(0).Rows.Count > 0 Then
            If AddDatatable = "encryptedxml" Then
                If DbCryptXml = "none" Then
                    stringtouse = checkNull(mdataset.Tables(0).Rows(0).Item(scolumnv))
                Else
                    stringtouse = MasterFunctions.pdcrypt(mdataset.Tables(0).Rows(0).Item(scolumnv))
                End If

                If InStr(stringtouse, "<Merchants") = 0 Or InStr(stringtouse, "</Merchants>") = 0 Then
                    stringtouse = "<Merchants></Merchants>"
                End If
            Else
                stringtouse = checkNull(mdataset.Tables(0).Rows(0).Item(scolumnv))
                If InStr(stringtouse, "<Merchants") = 0 Or InStr(stringtouse, "</Merchants>") = 0 Then
                    stringtouse = "<Merchants></Merchants>"
                End If
            End If

        End If

        Dim queryXMLDoc As New XmlDocument
        queryXMLDoc.LoadXml(stringtouse)

        Dim atnodes() As String = Split(tnode, "/")
        Dim atnodescount As String = UBound(atnodes)


        Dim unode As String = ""
        Dim addtonode As String = ""

        For I = 0 To atnodescount - 1
            If unode <> "" Then
                unode = unode & "/" & atnodes(I)
            Else
                unode = unode & atnodes(I)
            End If
            addtonode = atnodes(I + 1)
            Dim rnode As XmlNodeList
            Dim xNode As XmlNode
            queryXMLDoc = New XmlDocument
            queryXMLDoc.LoadXml(stringtouse)
            rnode = queryXMLDoc.SelectNodes(unode)
            For Each xNode In rnode
                Dim newNode As XmlNode
                Dim qnode As XmlNode
                qnode = xNode.SelectSingleNode(addtonode)
                If qnode Is Nothing Then
                    newNode = queryXMLDoc.CreateNode(XmlNodeType.Element, addtonode, "")
                    newNode.InnerText = ""
                    Dim insertedNode As XmlNode = xNode.AppendChild(newNode)
                End If
            Next
            Dim mtextwriter As StringWriter = New StringWriter()
            Dim mxmlwriter As XmlTextWriter = New XmlTextWriter(mtextwriter)
            queryXMLDoc.WriteTo(mxmlwriter)
            stringtouse = mtextwriter.ToString()
        Next

        queryXMLDoc = New XmlDocument

        queryXMLDoc.LoadXml(stringtouse)

        Dim rnodesend As XmlNodeList

        rnodesend = queryXMLDoc.SelectNodes(tnode)

        Dim yNode As XmlNode


        For Each yNode In rnodesend
            For I = 0 To arrfieldscount
                If yNode.SelectSingleNode(arrfields(I)) Is Nothing Then
                    Dim newdNode As XmlNode
                    newdNode = queryXMLDoc.CreateNode(XmlNodeType.Element, arrfields(I), "")
                    newdNode.InnerText = arrvalues(I)
                    Dim insertednodd As XmlNode = yNode.AppendChild(newdNode)
                Else
                    If yNode.SelectSingleNode(arrfields(I)).InnerText <> arrvalues(I) Then
                        yNode.SelectSingleNode(arrfields(I)).InnerText = arrvalues(I)
                    End If
                End If
            Next
        Next

        Dim mtextwirterd As StringWriter = New StringWriter()
        Dim mxmlwriterd As XmlTextWriter = New XmlTextWriter(mtextwirterd)
        queryXMLDoc.WriteTo(mxmlwriterd)
        Dim stringtosave As String = mtextwirterd.ToString()
        If AddDatatable = "encryptedxml" Then
            If DbCryptXml = "none" Then
                stringtosave = FormatSqlText(stringtosave)
            Else
                stringtosave = FixcryptAP(MasterFunctions.pdcrypt(stringtosave))
            End If
        Else
            stringtosave = FormatSqlText(stringtosave)
        End If


        Dim strSQLinsert As String

        If MasterFunctions.dbtype = "msaccess" Then
            strSQLinsert = "update pdsetup set " & scolumnv & " = '" & stringtosave _
                & "' where id=1"
        Else If MasterFunctions.dbtype = "oracle" Then
            strSQLinsert = "update pdsetup set " & scolumnv & " = '" & stringtosave _
                & "' where id=1"
        Else
            strSQLinsert = "update pdsetup set " & scolumnv & " = '" & stringtosave _
                & "' where id=1"
        End If

        sqlexecute(strSQLinsert)

        SaveSetupData = 0

    End Function

    Sub OpenSetupDataReader(ByVal strin As String, ByVal strinb As String)

        If strin = "langxml" And Not checkxmlnodename(strinb) Then
            showErrorMessage("Syntax error: XML nodename must be allphanumeric and not duplicate existing filetype names - see Help file for further information")
            Exit Sub
        End If
        Dim stringdtouse As String
        If adminlevel = -1 Then
            If strin = "setupxml" Then
                stringdtouse = setupxml
            ElseIf strin = "langxml" Then
                stringdtouse = langxml
            ElseIf strin = "encryptedxml" Then
                stringdtouse = encryptedxml
            Else
                stringdtouse = ""
            End If
        Else
            stringdtouse = ""
        End If
        If stringdtouse = "" Or IsDBNull(stringdtouse) Then
            OpenDataReader("select " & strin & " from pdsetup where id=1")
            If ReadDataItem.read Then
                If strin = "encryptedxml" And DbCryptXml <> "none" Then
                    stringdtouse = MasterFunctions.pdcrypt(ReadData(strin))
                Else
                    stringdtouse = ReadData(strin)
                End If
            End If
            CloseData()
        End If
        readingpdsetup = 1

        If InStr(stringdtouse, "<Merchants") = 0 Or InStr(stringdtouse, "</Merchants>") = 0 Then
            stringdtouse = "<Merchants></Merchants>"
        End If

        stringdtouse = Regex.Replace(stringdtouse, "<\?.*\?>", "")

        setupxmldoc = New XmlDocument
        setupxmldoc.LoadXml(stringdtouse)

        Dim tnode As String

        If strinb = "" Then
            tnode = "//Merchants"
        Else
            tnode = "//Merchants/" & strinb
        End If

        setupxmlNodes = setupxmldoc.SelectNodes(tnode)

    End Sub

End Class
End Namespace
