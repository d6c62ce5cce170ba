' Builds in-memory DataTables and hands back their default DataViews, ready for binding.
' bindLangXmlToEdit reads one section of the language settings XML file and turns each entry into
' a row with its key, its current text, an optional description and a link to an edit popup. It
' uses the page's adminxmldoc and adminxmlNodes fields, and calls openlangnode before the rows are
' built and closelangnode after them. getlayoutoptions fills a fixed list of label and value pairs
' for a layout column without touching any shared state.
Imports System.IO
Imports System.Xml
Imports System.Data.SqlClient
Imports App.Resources


Namespace VelriTro
    Partial Public Class AlbeToFunctions
        Inherits System.Web.UI.Page

        ''' <summary>
        ''' Returns a sorted view of one language section's entries, or Nothing when sname is empty,
        ''' the section is missing or sname is not one of the four names handled below.
        ''' </summary>
        Function bindLangXmlToEdit(ByVal sname As String, ByVal sorderby As String) As System.Data.DataView

            ' The empty-name check comes before any file is opened, so nothing is loaded for an
            ' empty name.
            If sname = "" Then
                bindLangXmlToEdit = Nothing
                Exit Function
            End If

            Dim songtbl As System.Data.DataTable
            songtbl = New DataTable(StringTable.GetString(119048))

            Dim col As DataColumn
            Dim textbox_text1 As String
            Dim Key As String
            Dim value1 As String
            Dim descrp As String
            Dim row As DataRow


            col = New DataColumn("Key", Type.GetType("System.String"))
            songtbl.Columns.Add(col)
            col = New DataColumn("Value", Type.GetType("System.String"))
            songtbl.Columns.Add(col)
            col = New DataColumn("Description", Type.GetType("System.String"))
            songtbl.Columns.Add(col)
            col = New DataColumn("KeyDesc", Type.GetType("System.String"))
            songtbl.Columns.Add(col)

            ' openlangnode runs before the loop and closelangnode after it, so they surround every
            ' Readlangtag lookup done for the rows.
            Dim bResult As Boolean = openlangnode(sname)

            'loads components file
            adminxmldoc = New xmldocument
            ' With no resolver set, Load fetches no external DTDs or entities; the path is mapped
            ' from the site root, not from the page's folder.
            adminxmldoc.XmlResolver = Nothing
            adminxmldoc.Load(System.Web.HttpContext.Current.Server.MapPath("/albeto6values/Langsetting.xml"))
            Dim tbluse As String
            Dim dvsongs As DataView
            Dim oitem As Object

            Dim textbox_textsave1 As String
            Dim xmltag, tag_description, tag_KeyDesc As String


            ' Wraps the section's inner XML in one root element, so a section with several
            ' top-level entries still parses as a document. If components/sname does not exist,
            ' SelectSingleNode returns Nothing and the function returns Nothing. sname becomes an XPath
            ' step, so it must be a valid element name.
            Dim snode As XmlNode = adminxmldoc.SelectSingleNode("components/" + sname)
            If snode Is Nothing Then
                bindLangXmlToEdit = Nothing
                Exit Function
            End If
            Dim sdoc As String = "<displaylang>" + snode.InnerXml + "</displaylang>"
            adminxmlNodes = Nothing
            ' Replacing the field's document with the wrapped fragment limits the later
            ' GetElementsByTagName search to this one section.
            adminxmldoc = New XmlDocument

            adminxmldoc.LoadXml(sdoc)
            adminxmlNodes = adminxmldoc.SelectNodes("//displaylang")


            ' sname picks tbluse, the element name whose entries become rows, and xmltag, which
            ' goes into the edit link as file. Any other name returns Nothing even though the file
            ' has already been loaded.
            If sname = "dashboard" Then
                tbluse = "word"
                xmltag = StringTable.GetString(247779)
            ElseIf sname = "admin_header" Then
                tbluse = "desc"
                xmltag = StringTable.GetString(247800)
            ElseIf sname = "admin_header2" Then
                tbluse = "desc"
                xmltag = StringTable.GetString(247823)
            ElseIf sname = "shopping_cart" Then
                tbluse = StringTable.GetString(91451)
                xmltag = StringTable.GetString(247861)
            Else
                bindLangXmlToEdit = Nothing
                Exit Function
            End If


            ' "Key" picks one sort expression, while "Value", an empty string and any other input
            ' share the second. Whatever the looked-up expression is, it must name columns of
            ' songtbl, or setting Sort later throws.
            If sorderby = "Key" Then
                sorderby = StringTable.GetString(247884)
                textbox_textsave1 = 1
            ElseIf sorderby = "Value" Then
                sorderby = StringTable.GetString(247901)
                textbox_textsave1 = 2
            Else
                sorderby = StringTable.GetString(247901)
                textbox_textsave1 = 2
            End If


            ' GetElementsByTagName matches at any depth, so each element named tbluse, even one
            ' nested inside another, adds its own row.
            For Each oitem In adminxmldoc.GetElementsByTagName(tbluse)

                ' The key and value come from late-bound property reads; appending "" turns a
                ' Nothing result into an empty string.
                Key = CallByName(CallByName(oitem, StringTable.GetString(247918), CallType.Get), StringTable.GetString(183683), CallType.Get) & ""
                value1 = CallByName(oitem, StringTable.GetString(247939), CallType.Get) & ""

                ' If any step of this three-level late-bound chain throws, for example because an
                ' earlier step returned Nothing, the row still gets an empty string instead of
                ' failing.
                Try
                    tag_KeyDesc = CallByName(CallByName(CallByName(oitem, StringTable.GetString(247958), CallType.Get), StringTable.GetString(247979), CallType.Get, StringTable.GetString(248000)), StringTable.GetString(20480), CallType.Get) & ""
                Catch
                    tag_KeyDesc = ""
                End Try

                ' Like the value above, the description is wrapped between two looked-up strings,
                ' but it falls back to a plain empty string when the chain fails.
                Try
                    tag_description = StringTable.GetString(24846) & CallByName(CallByName(CallByName(oitem, StringTable.GetString(247958), CallType.Get), StringTable.GetString(31978), CallType.Get, "Description"), StringTable.GetString(248007), CallType.Get) & StringTable.GetString(24408)
                Catch
                    tag_description = ""
                End Try

                ' The lookup path joins the key and the element name, so key "title" in the
                ' admin_header section becomes "title/desc".
                textbox_text1 = Readlangtag(Key & "/" & tbluse) & ""



                ' The net effect is that value1 always ends up equal to the Readlangtag result.
                ' For example, XML text "Hi" with a lookup result "Hello" shows "Hello", and an
                ' empty lookup shows an empty value.
                If textbox_text1 <> value1 Then
                    value1 = textbox_text1
                End If

                ' The KeyDesc column receives this anchor markup rather than tag_KeyDesc. Key and
                ' xmltag go into the query string exactly as read.
                descrp = "<a href=""javascript:void(0);popupWindow = window.open('LanguageEdit.aspx?op=edit&file=" & xmltag & "&key=" & Key & "','popupWindow','width=400,height=800,left=0,top=300, scrollbars,resizable')"">Edit</a>"

                row = songtbl.NewRow()
                row("Key") = Key
                row("Value") = value1
                row("Description") = tag_description
                row("KeyDesc") = descrp
                songtbl.Rows.Add(row)

            Next


            adminxmlNodes = Nothing
            closelangnode()

            ' The default view works over songtbl itself, so setting Sort only orders the view and
            ' leaves the table's row order unchanged.
            dvsongs = songtbl.DefaultView


            dvsongs.Sort = sorderby

            bindLangXmlToEdit = dvsongs


        End Function

        ''' <summary>
        ''' Returns an unsorted view of label and value pairs. Each value is fcolumn followed by a
        ''' looked-up suffix, so the same list can serve any column name.
        ''' </summary>
        Public Function getlayoutoptions(ByVal fpage As String, ByVal fcolumn As String) As DataView

            Dim songtbl As System.Data.DataTable
            songtbl = New DataTable("pagelistlayoutcolumn")
            Dim col As System.Data.DataColumn
            Dim row As System.Data.DataRow
            col = New DataColumn(StringTable.GetString(22694), Type.GetType("System.String"))
            songtbl.Columns.Add(col)
            col = New DataColumn("fvalue", Type.GetType("System.String"))
            songtbl.Columns.Add(col)

            ' The first row has an empty label and fcolumn alone as its value; appending "" turns
            ' a Nothing fcolumn into an empty string.
            row = songtbl.NewRow()
            row(StringTable.GetString(22694)) = ""
            row("fvalue") = fcolumn & ""
            songtbl.Rows.Add(row)

            row = songtbl.NewRow()
            row(StringTable.GetString(22694)) = StringTable.GetString(30733)
            row("fvalue") = fcolumn & StringTable.GetString(26062)
            songtbl.Rows.Add(row)

            row = songtbl.NewRow()
            row(StringTable.GetString(22694)) = StringTable.GetString(248056)
            row("fvalue") = fcolumn & StringTable.GetString(95778)
            songtbl.Rows.Add(row)

            ' Only the exact string "normalpage" adds these four rows, which gives 19 rows in
            ' total instead of 15.
            If fpage = "normalpage" Then
                row = songtbl.NewRow()
                row(StringTable.GetString(22694)) = StringTable.GetString(248079)
                row("fvalue") = fcolumn & StringTable.GetString(95756)
                songtbl.Rows.Add(row)

                row = songtbl.NewRow()
                row(StringTable.GetString(22694)) = StringTable.GetString(248112)
                row("fvalue") = fcolumn & StringTable.GetString(91399)
                songtbl.Rows.Add(row)

                row = songtbl.NewRow()
                row(StringTable.GetString(22694)) = StringTable.GetString(248137)
                row("fvalue") = fcolumn & StringTable.GetString(95711)
                songtbl.Rows.Add(row)

                row = songtbl.NewRow()
                row(StringTable.GetString(22694)) = StringTable.GetString(248164)
                row("fvalue") = fcolumn & StringTable.GetString(78862)
                songtbl.Rows.Add(row)
            End If


            ' These twelve rows are added for every page type and appear after any normalpage
            ' rows, since the view keeps insertion order.
            row = songtbl.NewRow()
            row(StringTable.GetString(22694)) = StringTable.GetString(248199)
            row("fvalue") = fcolumn & StringTable.GetString(24288)
            songtbl.Rows.Add(row)

            row = songtbl.NewRow()
            row(StringTable.GetString(22694)) = StringTable.GetString(248224)
            row("fvalue") = fcolumn & StringTable.GetString(29373)
            songtbl.Rows.Add(row)

            row = songtbl.NewRow()
            row(StringTable.GetString(22694)) = StringTable.GetString(248253)
            row("fvalue") = fcolumn & StringTable.GetString(21642)
            songtbl.Rows.Add(row)

            row = songtbl.NewRow()
            row(StringTable.GetString(22694)) = StringTable.GetString(248260)
            row("fvalue") = fcolumn & StringTable.GetString(7285)
            songtbl.Rows.Add(row)

            row = songtbl.NewRow()
            row(StringTable.GetString(22694)) = StringTable.GetString(248267)
            row("fvalue") = fcolumn & StringTable.GetString(25191)
            songtbl.Rows.Add(row)

            row = songtbl.NewRow()
            row(StringTable.GetString(22694)) = StringTable.GetString(248274)
            row("fvalue") = fcolumn & StringTable.GetString(29404)
            songtbl.Rows.Add(row)

            row = songtbl.NewRow()
            row(StringTable.GetString(22694)) = StringTable.GetString(248281)
            row("fvalue") = fcolumn & StringTable.GetString(29412)
            songtbl.Rows.Add(row)

            row = songtbl.NewRow()
            row(StringTable.GetString(22694)) = StringTable.GetString(248288)
            row("fvalue") = fcolumn & StringTable.GetString(29420)
            songtbl.Rows.Add(row)

            row = songtbl.NewRow()
            row(StringTable.GetString(22694)) = StringTable.GetString(248295)
            row("fvalue") = fcolumn & StringTable.GetString(95852)
            songtbl.Rows.Add(row)

            row = songtbl.NewRow()
            row(StringTable.GetString(22694)) = StringTable.GetString(248302)
            row("fvalue") = fcolumn & StringTable.GetString(95866)
            songtbl.Rows.Add(row)

            row = songtbl.NewRow()
            row(StringTable.GetString(22694)) = StringTable.GetString(248309)
            row("fvalue") = fcolumn & StringTable.GetString(79472)
            songtbl.Rows.Add(row)

            row = songtbl.NewRow()
            row(StringTable.GetString(22694)) = StringTable.GetString(248316)
            row("fvalue") = fcolumn & StringTable.GetString(24857)
            songtbl.Rows.Add(row)

            Dim dvsongs As DataView
            ' No sort is set, so consumers see the rows in the order they were added above.
            dvsongs = songtbl.DefaultView
            getlayoutoptions = dvsongs

        End Function

    End Class
End Namespace
