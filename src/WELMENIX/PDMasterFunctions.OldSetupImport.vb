' Upgrades stored setup data from an older layout into an XML-based one. dbdefaultXmldata merges a
' defaults XML file into a stored XML field. It loads both into the shared fields dbDoc1 (stored)
' and dbDoc2 (defaults), and then dbxmlCompare and dbxmlCompareLower copy in the defaults elements
' whose name path is absent from dbDoc1, using dbxmlCreatePath to build those paths.
' dbOldSetupImport copies table columns into a setup XML node, and dbOldLangImport rebuilds
' language settings as XML through dbGetOldLangtags, which appends to the shared LangXmlBuilder.
' Progress is reported by appending HTML fragments to formerror.
Imports Microsoft.VisualBasic
Imports System.configuration
Imports System.data.SqlClient
Imports System.Data
Imports System.Text
Imports System.Web.UI.WebControls
Imports System.security.Cryptography
Imports System.Web
Imports System.Web.Caching
Imports System.Web.HttpContext
Imports System.Net.Mail
Imports System.IO
Imports System.Web.UI
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Web.Mail
Imports System.Net.Configuration
Imports App.Resources
Namespace WELMENIX
Partial Public Class PDMasterFunctions
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Merges the defaults file ffile into the stored XML field ffield and writes the merged result
    ''' back. Elements already stored keep their content, and only missing ones are added.
    ''' </summary>
    Public Sub dbdefaultXmldata(ByVal ffile As String, ByVal ffield As String)
        formerror = formerror & "<div>update data to " & ffield & ".....</div>"

        Dim ffilepath As String
        Dim ffielddata As String = ""
        Dim fnewdata As String
        OpenDataReader("select " & ffield & StringTable.GetString(21876))

        ' Reads the value only when the query returned a row; otherwise ffielddata stays empty and
        ' falls through to the replacement below.
        If CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
            ffielddata = ReadData(ffield)
        End If
        CloseData()

        ' InStr returns 0 when the text is absent, so stored data missing either tag, including an
        ' empty value, is discarded and replaced by an empty directories root.
        If InStr(ffielddata, "<directories>") = 0 Or InStr(ffielddata, "</directories>") = 0 Then
            ffielddata = "<directories></directories>"
        End If

        dbDoc1 = New XmlDocument
        dbDoc2 = New XmlDocument
        ' With no resolver, DTDs and external entities referenced by either document are not
        ' fetched while loading.
        dbDoc1.XmlResolver = Nothing
        dbDoc2.XmlResolver = Nothing
        ffilepath = Current.Server.MapPath(ffile)
        dbDoc1.LoadXml(ffielddata)
        ' Both shared documents must be loaded before dbxmlCompare runs, because it reads dbDoc2
        ' and writes into dbDoc1.
        dbDoc2.Load(ffilepath)
        dbxmlCompare()
        Dim sw As New System.IO.StringWriter()
        Dim w As New XmlTextWriter(sw)
        ' dbDoc1 now holds the stored content plus the imported default elements, serialized here
        ' as a single string.
        dbDoc1.WriteTo(w)
        fnewdata = sw.ToString()
        OpenDataWriter("tblpagedesign")
        AddData(ffield, fnewdata, "text")
        Dim rowno As String = SaveData()
    End Sub
    ''' <summary>
    ''' Copies the columns of ftable into the setup node fnode under ffield, one save per row. Only
    ''' columns whose tag name appears in the current setup XML are copied, apart from the
    ''' credential columns handled separately below.
    ''' </summary>
    Public Sub dbOldSetupImport(ByVal ftable As String, ByVal ffield As String, ByVal fnode As String)
        Dim valuelist As New ArrayList
        Dim fieldlist As New ArrayList
        Dim fwrite As Integer
        Dim F2 As Integer
        Dim F3 As Object
        Dim fappendit As String
        Dim fxmldata As String = ""
        OpenSetupDataReader(ffield, "")
        For Each F3 In setupxmlNodes
            Try
                ' Concatenates the inner XML of fnode from every setup node, and it is later
                ' searched for tag names. A node without fnode raises an error that is swallowed,
                ' so that node contributes nothing.
                fxmldata = fxmldata & F3(fnode).InnerXml & ""
            Catch
            End Try
        Next
        CloseData()
        formerror = formerror & "<hr/>Import data " & ftable & ".....</hr>"
        Try
            ' A failing statement marks the table as already handled. The server error is cleared
            ' and no rows are imported.
            sqlexecutenotry(StringTable.GetString(26474) & ftable)
            fappendit = ""
        Catch ex As Exception
            fappendit = "trap"
            HttpContext.Current.Server.ClearError()
        End Try
        If fappendit = "trap" Then
            formerror = formerror & "<div>table " & ftable & " has been updated </div>"
        Else
            Dim sqlString As String = StringTable.GetString(26474) & ftable & StringTable.GetString(32165)

            Dim fileds As DataSet
            Dim i As Integer
            Dim j As Integer
            fileds = New DataSet
            FillDataSet(fileds, sqlString, ftable)

            Dim colname As String
            Dim colcontent As String
            fieldlist = New ArrayList
            valuelist = New ArrayList
            ' Each row opens its own writer and ends with its own SaveData, so a table with three
            ' rows produces three saves.
            For j = 0 To fileds.Tables(0).Rows.Count - 1
                OpenSetupDataWriter(ffield, fnode)
                fwrite = 0
                For i = 0 To fileds.Tables(0).Columns.Count - 1
                    ' Column names are lower-cased, so the literal comparisons below use lower
                    ' case. The ftable comparisons are exact, so the special cases apply only to
                    ' "tblSystem" and "tblMailer" spelled exactly that way.
                    colname = LCase(fileds.Tables(0).Columns(i).ColumnName & "")

                    colcontent = checkNull(fileds.Tables(0).Rows(j).Item(fileds.Tables(0).Columns(i).ColumnName))
                    If Len(colcontent) >= 0 Then
                        If ftable = "tblSystem" And (colname = "systempassword" Or colname = "systemdbpassword" Or colname = "systemlogon") Then
                            ' These credential columns are passed through pdcrypt and set aside
                            ' for the mailer node instead of being written to the current row.
                            ' They are collected even when their tag is absent from fxmldata.
                            colcontent = pdcrypt(colcontent) & ""
                            F2 = fieldlist.Add(colname)
                            F2 = valuelist.Add(colcontent)

                        ElseIf ftable = "tblMailer" And (colname = "mailerpassword" Or colname = "mailerhost" Or colname = "mailerlogon" Or colname = "mailerport" Or colname = "mailerssl") Then
                            ' Mailer connection columns are set aside unchanged for the same
                            ' mailer node.
                            F2 = fieldlist.Add(colname)
                            F2 = valuelist.Add(colcontent)
                        Else
                            'only these are imported for the new setup
                            'all languge stuff is now done including upgrades automatically
                            If InStr(fxmldata, "<" & colname & ">") > 0 Or InStr(fxmldata, "<" & colname & " ") > 0 Then
                                AddData(colname, colcontent, "text")
                                fwrite = fwrite + 1
                            End If
                        End If
                    End If
                Next
                formerror = formerror & "<div>" & ffield & ">" & fnode & " set updated " & fwrite & " records in " & ftable & "</div>"
                Dim rowno As String = SaveData()
            Next

            ' The lists accumulate across every row. They are written together after the loop
            ' under the fixed "mailer" node with one SaveData.
            If fieldlist.Count > 0 Then
                OpenSetupDataWriter(ffield, "mailer")
                For F2 = 0 To fieldlist.Count - 1
                    AddData(fieldlist(F2), valuelist(F2), "text")
                    formerror = formerror & "<div>" & ftable & " set updated " & fieldlist(F2) & "</div>"
                Next
                Dim rowno As String = SaveData()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the language settings from four old columns into one XML document and saves it to
    ''' tbldesignsets.
    ''' </summary>
    Public Sub dbOldLangImport()
        formerror = formerror & "<hr/>convert language data.....</hr>"
        'this routine will take 4 columns and convert it back to xml data

        Dim fsql As String = StringTable.GetString(32585)
        Dim fileds As DataSet
        Dim colname As String
        Dim fNo As Integer
        fileds = New DataSet
        FillDataSet(fileds, fsql, StringTable.GetString(32188))
        fNo = 0
        For j As Integer = 0 To fileds.Tables(0).Rows.Count - 1
            For i As Integer = 0 To fileds.Tables(0).Columns.Count - 1
                colname = LCase(fileds.Tables(0).Columns(i).ColumnName & "")
                If colname = "langname" Or colname = "langdefault" Or colname = "langtext" Or colname = "langdata" Then
                    fNo = fNo + 1
                End If
            Next
        Next
        ' The count spans all rows and columns, so it equals 4 only for exactly one row having all
        ' four columns. No rows gives 0, and two such rows give 8, and both cases stop here.
        If fNo <> 4 Then
            formerror = formerror & "<div>setting record not done - try again</div>"
        Else

            OpenDataReader(StringTable.GetString(32779))
            Dim flangname As String
            Dim flangdefault As String
            Dim flangtext As String
            Dim flangdata As String

            ' Only the first returned row is used. With no row, all four sources are empty and
            ' every tag lookup finds nothing.
            If CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
                flangname = ReadData("langname")
                flangdefault = ReadData("langdefault")
                flangtext = ReadData("langtext")
                flangdata = ReadData("langdata")
            Else
                flangname = ""
                flangdefault = ""
                flangtext = ""
                flangdata = ""
            End If
            CloseData()

            ' LangXmlBuilder is shared with dbGetOldLangtags, so it must be created before any of
            ' the calls below.
            LangXmlBuilder = New StringBuilder


            LangXmlBuilder.Append("<languages>")
            LangXmlBuilder.Append(vbCrLf & vbTab & "<language>")
            dbGetOldLangtags("langname", flangdata)
            dbGetOldLangtags("langdefault", flangdata)
            dbGetOldLangtags("langtext", flangdata)
            dbGetOldLangtags("langtranslation", flangdata)
            dbGetOldLangtags("langkeywords", flangdata)
            dbGetOldLangtags("langdescription", flangdata)
            dbGetOldLangtags("langprompt", flangdata)
            For fNo = 1 To 50
                dbGetOldLangtags("langlookup" & fNo, flangdata)
            Next

            For fNo = 1 To 10
                dbGetOldLangtags("langbkey" & fNo, flangdata)
            Next

            ' Adds one "langtag" entry per language row in setup order. For example, a
            ' setupxmldata of "fr" looks up the tag "langtagfr".
            OpenDataReader("SELECT s.setupxmldata as setupxmldata2, s.setupdata as setupdata2, st.setupxmldata,st.setupitem from tblsystemtags st inner join tblsetup s on st.setupitemid = s.id where st.setupitem = 'language' order by s.id")

            Do While CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)
                dbGetOldLangtags("langtag" & ReadData("setupxmldata"), flangdata)
            Loop
            CloseData()

            LangXmlBuilder.Append(vbCrLf & vbTab & "</language>")
            'saftertext
            LangXmlBuilder.Append(vbCrLf & vbTab & "<beforeafter>")

            ' The before/after sections read from different source columns: flangtext here, then
            ' flangname and flangdefault for the two sections below.
            For fNo = 1 To 50
                dbGetOldLangtags("langsafter" & fNo, flangtext)
            Next

            LangXmlBuilder.Append(vbCrLf & vbTab & "</beforeafter>")
            'bnoldtext
            LangXmlBuilder.Append(vbCrLf & vbTab & "<beforenoafter>")
            For fNo = 1 To 150
                dbGetOldLangtags("langbno" & fNo, flangname)
            Next
            LangXmlBuilder.Append(vbCrLf & vbTab & "</beforenoafter>")
            LangXmlBuilder.Append(vbCrLf & vbTab & "<beforeno>")
            For fNo = 1 To 150
                dbGetOldLangtags("langbo" & fNo, flangdefault)
            Next
            LangXmlBuilder.Append(vbCrLf & vbTab & "</beforeno>")
            LangXmlBuilder.Append(vbCrLf & "</languages>")
            ' flangdata is reused to hold the finished XML, and the builder is emptied after its
            ' text is taken.
            flangdata = LangXmlBuilder.ToString()
            LangXmlBuilder.Length = 0

            OpenDataWriter("tbldesignsets")
            AddData("settingxmldata", flangdata, "text")
            Dim rowno As String = SaveData()

            formerror = formerror & "<div>add new language definitions to system and set up titles</div>"

        End If
    End Sub
    ''' <summary>
    ''' Looks up tag fname in fdata. If it has content, appends a wrapper for fname holding the
    ''' numbered children "1" to "10", each encoded with doxmlencode. Children numbered above 10 are
    ''' ignored, and empty ones are omitted. The wrapper is written even when none of the ten
    ''' children has content.
    ''' </summary>
    Public Sub dbGetOldLangtags(ByVal fname As String, ByVal fdata As String)
        Dim fnewdata As String
        Dim fNo As Integer
        Dim fsubdata As String
        Dim fidname As String
        fnewdata = getatag(fname, fdata)
        If fnewdata <> "" = True Then
            LangXmlBuilder.Append(StringTable.GetString(33571) & fname & StringTable.GetString(26793))
            For fNo = 1 To 10
                fidname = "" & fNo
                fsubdata = getatag(fidname, fnewdata)
                If fsubdata <> "" Then
                    LangXmlBuilder.Append(vbCrLf & vbTab & vbTab & "<" & fidname & ">" & doxmlencode(fsubdata) & vbCrLf & vbTab & vbTab & "</" & fidname & StringTable.GetString(26793))
                End If
            Next
            LangXmlBuilder.Append(StringTable.GetString(33606) & fname & StringTable.GetString(26793))
        End If

    End Sub
    ''' <summary>
    ''' Starts the merge at the defaults document's top-level nodes. Each of them is handed to
    ''' dbxmlCompareLower, which compares its children, so a top-level node is never itself checked
    ''' against dbDoc1.
    ''' </summary>
    Public Sub dbxmlCompare()
        ' The compare call will recursively iterate through the child
        ' nodes and call the compareLower method to check if the lower
        ' levels of the document being compared has a match to the
        ' default nodes.
        ' Get all the nodes in the base document.
        Dim aNode As XmlNode
        ' Loop through the child nodes.
        For Each aNode In dbDoc2.ChildNodes
            dbxmlCompareLower(aNode)
        Next
    End Sub

    Public Sub dbxmlCompareLower(ByVal NodeName As XmlNode)

        ' This function performs the recursive iteration on the base
        ' document and sees if the current node needs to be written
        ' in the output file.


        ' Variable to hold a reference to the node currently being
        ' iterated.
        Dim aSubNode As XmlNode

        ' Variable to hold the comulative path from the current node
        ' till its root
        Dim aPath As String

        ' Variable to hold the node reference to the appended node.
        Dim newNode As XmlNode

        ' Get each child node and call self to recursively go through
        ' the whole tree.
        For Each aSubNode In NodeName.ChildNodes
            ' Entropy nodes are skipped at every depth, together with everything below them, so
            ' they are never copied from the defaults file. Text and other non-element nodes have
            ' no path and are skipped too; an existing element keeps its stored value.
            If aSubNode.Name = "entropy" Or aSubNode.NodeType <> XmlNodeType.Element Then
                'never add the entropy
            Else
                ' Paths are built from element names only. If the stored document already has any
                ' element on that path, every same-named sibling in the defaults is treated as
                ' present and recursed into instead of being copied.
                aPath = dbxmlCreatePath(aSubNode)
                ' Create the X path from the current node to the top
                ' of the heirarchy.
                If dbDoc1.SelectNodes(aPath).Count = 0 Then
                    ' Copy the appropriate node
                    newNode = dbDoc1.ImportNode(aSubNode, True)
                    ' Add the node to the output document.
                    Dim nn1 As XmlNode = dbDoc1.SelectSingleNode(aPath.Substring(0, aPath.LastIndexOf("/"))).AppendChild(newNode)
                    formerror = formerror & "<div>node imported - <br/>path -  " & aPath.Substring(0, aPath.LastIndexOf("/")) & "/" & newNode.Name & "</div>"
                Else
                    ' A node that was just imported brings its whole subtree, so recursion is
                    ' needed only for nodes already present.
                    dbxmlCompareLower(aSubNode)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds a name-only XPath from the document root down to Node, with no indexes or attributes.
    ''' Node must belong to a document, because the loop walks parents until it reaches the document
    ''' node.
    ''' </summary>
    Public Function dbxmlCreatePath(ByVal Node As XmlNode) As String

        ' This function takes a node, iterates through the xpath built
        ' by adding node names from the child node to root of the
        ' tree.
        Dim fconcat_str As String
        Dim aPath As String

        fconcat_str = "/" & Node.Name
        While Not (Node.ParentNode.Name = "#document")
            fconcat_str = "/" & Node.ParentNode.Name & fconcat_str
            Node = Node.ParentNode
        End While
        ' The extra slash gives a leading "//". For example, element "item" under root
        ' "directories" yields "//directories/item", and stripping the last segment gives the
        ' parent path "//directories".
        fconcat_str = "/" & fconcat_str
        aPath = fconcat_str
        Return aPath
    End Function

End Class
End Namespace
