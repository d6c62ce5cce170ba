' Reads and writes records through the class's shared data helpers, always closing one reader
' before opening the next reader, writer or statement. An order status change first reads the
' order's user id and email, then writes the new status, and passes both values on to
' linkorderdetail only when the user id is numeric. dbcleanup runs up to five independent
' maintenance sections, each switched on by its own request value, in a fixed order. Each section
' reads one number into formerror before executing its statement. The two XML routines load one
' stored XML value, re-indent it through XmlDocument, and HTML-encode it. Each of the three admin
' routines stops early in demo mode, resetting adminlevel and setting formerror.
Imports System.Web
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.IO
Imports App.Resources


Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    Sub doOrderStatusChange(ByVal sorderid As String, ByVal snewstatus As String)
        Dim olduserid As String = ""
        Dim customeremail As String = ""
        ' sorderid is appended directly to the query text, so a non-numeric id ends the call
        ' before any read or write.
        If Not IsNumeric(sorderid) Then
            Exit Sub
        End If
        OpenDataReader(StringTable.GetString(244299) & sorderid)
        ' ReadDataItem's property is fetched by name at run time and converted with CBool. When it
        ' is False, both locals stay empty strings.
        If CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)) Then
            olduserid = ReadData(StringTable.GetString(108890))
            customeremail = ReadDataN(StringTable.GetString(9839))
        End If
        ' The reader is closed here, before the writer for the same order is opened.
        CloseData()
        OpenDataWriter(StringTable.GetString(158106) & sorderid)
        ' The extra empty field is added only when the key text occurs anywhere in nosave, since
        ' InStr returns 0 when it is absent.
        If InStr(nosave, StringTable.GetString(244402)) > 0 Then
            AddData(StringTable.GetString(22226), "", StringTable.GetString(24288))
        End If
        AddData(StringTable.GetString(22274), "", StringTable.GetString(24288))
        ' Only the new status carries a value, and it goes through FormatSqlText first. The fields
        ' above are written empty.
        AddData(StringTable.GetString(108593), FormatSqlText(snewstatus), StringTable.GetString(24288))
        SaveData()
        ' If no row was read, olduserid is "" and IsNumeric("") is False, so no link is made.
        If IsNumeric(olduserid) Then
            linkorderdetail(olduserid, customeremail, sorderid)
        End If
    End Sub

    ''' <summary>
    ''' The sections are not exclusive, so one request can run several of them. formerror is only
    ''' appended to with &amp;=, so their messages pile up in order.
    ''' </summary>
    Public Sub dbcleanup()
        Dim a As Integer, iold As Integer
        Dim columnlist As Collections.ArrayList
        Dim sql As String, idatetime As String
        If demomode = StringTable.GetString(491) Then
            adminlevel = 0
            formerror = StringTable.GetString(25857)
            Exit Sub
        End If
        If getrequest(StringTable.GetString(244409)) = StringTable.GetString(244424) Then
            ' The date sequence is computed once, so the count query and the statement in this
            ' section use the same value.
            idatetime = getshortdateseq()
            If getrequest(StringTable.GetString(244431)) = StringTable.GetString(244424) Then
                formerror &= StringTable.GetString(244440)

                OpenDataReader(StringTable.GetString(244509) & idatetime & StringTable.GetString(132243))
                If CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)) Then
                    ' iold is an Integer, so the value from ReadDataN is converted implicitly
                    ' before being appended to the message.
                    iold = ReadDataN(StringTable.GetString(244797))
                    formerror &= iold & StringTable.GetString(244814)
                End If
                CloseData()
                OpenDataReader(StringTable.GetString(244909) & idatetime & StringTable.GetString(132243))
                If CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)) Then
                    iold = ReadDataN(StringTable.GetString(244797))
                    formerror &= iold & StringTable.GetString(245205)
                End If
                CloseData()
                sqlexecute(StringTable.GetString(245252) & idatetime & StringTable.GetString(132243))
            End If

            If getrequest(StringTable.GetString(245504)) = StringTable.GetString(244424) Then
                formerror &= StringTable.GetString(245513)

                OpenDataReader(StringTable.GetString(245588))
                If CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)) Then
                    iold = ReadDataN(StringTable.GetString(244797))
                    formerror &= iold & StringTable.GetString(245750)
                End If
                CloseData()

                ' All names are collected and the reader is closed before any statement runs. An
                ' empty result runs no statements.
                columnlist = New Collections.ArrayList
                OpenDataReader(StringTable.GetString(245793))
                While CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get))
                    formerror &= StringTable.GetString(245906) & ReadDataN(StringTable.GetString(114320)) & StringTable.GetString(193040)
                    columnlist.Add(ReadDataN(StringTable.GetString(8928)))
                End While
                CloseData()

                For a = 0 To columnlist.Count - 1
                    ' Two statements run for each collected name, in this order.
                    sqlexecute(StringTable.GetString(245919) & columnlist(a))
                    sqlexecute(StringTable.GetString(245976) & columnlist(a))
                Next
            End If

            If getrequest(StringTable.GetString(246053)) = StringTable.GetString(244424) Then
                formerror &= StringTable.GetString(246062)

                OpenDataReader(StringTable.GetString(246117))
                If CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)) Then
                    iold = ReadDataN(StringTable.GetString(244797))
                    formerror &= iold & StringTable.GetString(246232)
                End If
                CloseData()

                sqlexecute(StringTable.GetString(246337))
            End If

            If getrequest(StringTable.GetString(246426)) = StringTable.GetString(244424) Then
                formerror &= StringTable.GetString(246435)

                OpenDataReader(StringTable.GetString(246510))
                If CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)) Then
                    iold = ReadDataN(StringTable.GetString(244797))
                    formerror &= iold & StringTable.GetString(246666)
                End If
                CloseData()

                sqlexecute(StringTable.GetString(246765))
            End If

            If getrequest(StringTable.GetString(246951)) = StringTable.GetString(244424) Then
                ' The fragment depends on MasterFunctions.dbtype. The same sql text feeds both the
                ' count query and the executed statement, so the two always match.
                If MasterFunctions.dbtype = StringTable.GetString(21771) Then
                    sql = StringTable.GetString(246960)
                Else
                    sql = StringTable.GetString(247031)
                End If
                ' This section reuses the message strings of the previous one.
                formerror &= StringTable.GetString(246435)

                OpenDataReader(StringTable.GetString(247094) & sql)
                If CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)) Then
                    iold = ReadDataN(StringTable.GetString(244797))
                    formerror &= iold & StringTable.GetString(246666)
                End If
                CloseData()

                sqlexecute(StringTable.GetString(247264) & sql)
            End If
        End If
    End Sub

    Public Sub dbdumpsetup()
        If demomode = StringTable.GetString(491) Then
            adminlevel = 0
            formerror = StringTable.GetString(25857)
            Exit Sub
        End If
        If getrequest(StringTable.GetString(25968)) = StringTable.GetString(247464) Then
            ' A request value alone is not enough. XmlDebugSetting must also match, or adminlevel
            ' is reset and the dump is refused.
            If XmlDebugSetting <> StringTable.GetString(486) Then
                adminlevel = 0
                formerror = StringTable.GetString(247487)
                Exit Sub
            End If
            OpenDataReader(StringTable.GetString(28360))
            Dim sxml As String
            If CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)) Then
                sxml = ReadData(StringTable.GetString(1497))
            Else
                ' With no row, sxml stays empty, and LoadXml raises XmlException on an empty
                ' string.
                sxml = ""
            End If
            CloseData()
            Dim dom As XmlDocument
            dom = New XmlDocument()
            ' Clearing XmlResolver stops LoadXml from resolving external resources.
            dom.XmlResolver = Nothing
            dom.LoadXml(sxml)
            Dim sw As New StringWriter()
            Dim xtw As New XmlTextWriter(sw)
            xtw.Formatting = Formatting.Indented
            dom.WriteTo(xtw)
            ' The result goes into formerror rather than being returned. The encoded text is
            ' adjusted further by two replacements.
            formerror = HttpContext.Current.Server.HtmlEncode(sw.ToString)
            formerror = Replace(formerror, StringTable.GetString(20465), StringTable.GetString(20036))
            formerror = Replace(formerror, StringTable.GetString(6131), StringTable.GetString(20878))
        End If
    End Sub
    ''' <summary>
    ''' Demo mode returns a string from the table, while a debug-setting mismatch returns "". Both
    ''' also reset adminlevel and set formerror.
    ''' </summary>
    Public Function dbgetxmltoedit(ByVal sfield As String) As String
        If demomode = StringTable.GetString(491) Then
            adminlevel = 0
            formerror = StringTable.GetString(25857)
            Return StringTable.GetString(247651)
        End If
        If XmlDebugSetting <> StringTable.GetString(486) Then
            adminlevel = 0
            formerror = StringTable.GetString(247487)
            Return ""
        End If

        OpenDataReader(StringTable.GetString(28360))
        Dim sxml As String
        If CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)) Then
            ' The caller chooses which column of the row is read.
            sxml = ReadData(sfield)
        Else
            sxml = ""
        End If
        CloseData()
        ' A regex rewrite is applied to the raw text before parsing, so LoadXml sees the rewritten
        ' text.
        sxml = Regex.Replace(sxml, StringTable.GetString(22082), StringTable.GetString(20465))
        Dim dom As XmlDocument
        dom = New XmlDocument()
        dom.XmlResolver = Nothing
        dom.LoadXml(sxml)
        Dim sw As New StringWriter()
        Dim xtw As New XmlTextWriter(sw)
        xtw.Formatting = Formatting.Indented
        dom.WriteTo(xtw)
        Dim s As String
        s = HttpContext.Current.Server.HtmlEncode(sw.ToString)
        ' These are the same two replacements dbdumpsetup applies, so both routines produce text
        ' in the same shape.
        s = Replace(s, StringTable.GetString(20465), StringTable.GetString(20036))
        s = Replace(s, StringTable.GetString(6131), StringTable.GetString(20878))
        Return s
    End Function


End Class
End Namespace
