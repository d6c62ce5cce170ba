' Builds CSS text from stored setup data for a named template. getcss chooses a selector prefix
' from the template name and fetches that template's XML through the setup reader. It then emits
' one rule per child element of the XML root, and getcssdetail fills each rule body. getcss closes
' its reader before that loop, and each getcssdetail call opens and closes its own reader, keyed
' by template and element name.
Imports System.web
Imports System.Data.OleDb
Imports System.Xml
Imports System.Xml.XPath
Imports System.Data.SqlClient
Imports System.io
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions
Inherits System.Web.UI.Page


    ''' <summary>
    ''' The prefix is "level1" for "site template", "level2" for "bodypagetemplates", and empty
    ''' otherwise. It is joined directly to each element name, so prefix "level1" and child "body"
    ''' give "level1body{...}".
    ''' </summary>
    Function getcss(ByVal fnode As String) As String
        Dim xml, fname, allnodes, level As String
        Dim thexml As XmlDocument = New XmlDocument
        Dim anode As XmlNode
        Dim x
        allnodes = ""
        Dim xmlnodes As XmlNodeList
        If fnode = "site template" Then
            level = "level1"
        ElseIf fnode = "bodypagetemplates" Then
            level = "level2"
        Else
            level = ""
        End If
        ' This sentinel stays in place if no setup node yields a value, and the check after the
        ' loop compares against it.
        xml = "<setup>no xml</setup>"
        OpenSetupDataReader("xmlsetup", "select * from setup")
        ' Each node is tried in turn. A failing reflective call is silently ignored, and each
        ' success overwrites xml, so the last node that answers wins.
        For Each x In setupxmlNodes
            Try
                xml = StringTable.GetString(21716) & CallByName(CallByName(x, StringTable.GetString(31978), CallType.Method, fnode), StringTable.GetString(76101), CallType.Get) & StringTable.GetString(21729)
            Catch
            End Try
        Next
        CloseData()
        If xml = "<setup>no xml</setup>" Then
            getcss = "xml button has not been created for css file: " & fnode & StringTable.GetString(76131)
            Exit Function
        End If
        ' LoadXml throws if the fetched text is not well-formed XML, and nothing here catches it.
        thexml.LoadXml(xml)
        xmlnodes = thexml.DocumentElement.childnodes
        For Each anode In xmlnodes
            fname = anode.Name & ""
            allnodes = allnodes & level & fname & "{" & getcssdetail(fname, fnode) & "}"
        Next
        getcss = allnodes
    End Function


    ''' <summary>
    ''' Returns only the declarations for one element, without braces, because getcss adds the
    ''' selector and braces.
    ''' </summary>
    Function getcssdetail(ByVal fname As String, ByVal fnode As String) As String
        Dim temp, temp2, cssdetail As String
        Dim data, simplevalue, extra, extracolor
        cssdetail = ""
        data = ""
        ' Single quotes in both names are doubled so the values stay inside quoted SQL literals.
        OpenSetupDataReader("xmlsetup", StringTable.GetString(76148) & Replace(fnode, "'", "''") & StringTable.GetString(2142) & Replace(fname, "'", "''"))
        ' The stored xmlparent value chooses which of the three blocks below contributes. Any
        ' other value adds nothing from them.
        temp = ReadData("xmlparent")
        If temp = StringTable.GetString(29362) Then
            temp2 = StringTable.GetString(76186)
            temp2 &= StringTable.GetString(76806)
            temp2 &= StringTable.GetString(77018)
            ' Both placeholders in the assembled template are replaced with stored colour values,
            ' each normalised by fixcolor.
            temp2 = Replace(temp2, StringTable.GetString(77242), fixcolor(ReadData(StringTable.GetString(77263))))
            temp2 = Replace(temp2, StringTable.GetString(77280), fixcolor(ReadData(StringTable.GetString(77301))))
            cssdetail &= temp2
        End If
        If temp = StringTable.GetString(29365) Then
            simplevalue = ReadData(StringTable.GetString(77322))
            ' simplevalue is appended verbatim when it contains the marker text. The equality
            ' checks that follow can still add their fixed fragments.
            If InStr(simplevalue, StringTable.GetString(77329)) > 0 Then
                cssdetail = cssdetail & StringTable.GetString(77338) & simplevalue & StringTable.GetString(77393)
            End If
            If simplevalue = StringTable.GetString(77516) Then
                cssdetail &= StringTable.GetString(77535)
            End If
            If simplevalue = StringTable.GetString(77749) Then
                cssdetail &= StringTable.GetString(77774)
            End If
            If simplevalue = StringTable.GetString(78000) Then
                cssdetail &= StringTable.GetString(78021)
            End If
            If simplevalue = StringTable.GetString(78269) Then
                cssdetail &= StringTable.GetString(78292)
            End If
        End If
        If temp = StringTable.GetString(25529) Then
            ' This block is written only when its first field is non-empty. The other two fields
            ' are inserted exactly as read.
            If ReadData(StringTable.GetString(78534)) <> "" Then
                cssdetail = cssdetail & StringTable.GetString(78545) & ReadData(StringTable.GetString(78534)) & StringTable.GetString(78612) & ReadData(StringTable.GetString(78659)) & StringTable.GetString(78670) & ReadData(StringTable.GetString(78717)) & StringTable.GetString(24849)
            End If
        End If
        extra = ReadData(StringTable.GetString(78728))
        extracolor = ReadData(StringTable.GetString(78735))
        ' The colour declaration needs a non-empty extracolor and an extra value other than the
        ' one excluded here. The checks below then append fixed text for each matching extra
        ' value.
        If extracolor <> "" And extra <> StringTable.GetString(9299) Then
            cssdetail = cssdetail & StringTable.GetString(78750) & fixcolor(extracolor) & StringTable.GetString(78779)
        End If
        If extra = StringTable.GetString(78862) Then
            cssdetail &= StringTable.GetString(78865)
        End If
        If extra = StringTable.GetString(78906) Then
            cssdetail &= StringTable.GetString(78911)
        End If
        If extra = StringTable.GetString(8238) Then
            cssdetail &= StringTable.GetString(79032)
        End If
        If extra = StringTable.GetString(24857) Then
            cssdetail &= StringTable.GetString(79166)
        End If
        If extra = StringTable.GetString(79207) Then
            cssdetail &= StringTable.GetString(79212)
        End If
        If extra = StringTable.GetString(79333) Then
            cssdetail &= StringTable.GetString(79338)
        End If
        If extra = StringTable.GetString(79472) Then
            cssdetail &= StringTable.GetString(79475)
        End If
        If extra = StringTable.GetString(79516) Then
            cssdetail &= StringTable.GetString(79521)
        End If
        If extra = StringTable.GetString(79642) Then
            cssdetail &= StringTable.GetString(79647)
        End If
        ' Closes the reader opened at the top before returning the collected declarations.
        CloseData()
        Return cssdetail
    End Function
End Class
End Namespace
