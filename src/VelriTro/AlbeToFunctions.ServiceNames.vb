' Builds the list of service entries for a named group and turns it into editable table data, a
' name lookup by code, and an HTML listing of import files. getservicesarr fills the shared
' servicearr field. bindservicestoedit and getservicenamefromcode both call it first and then read
' that field, so each call discards whatever list the previous call left there. bindservicestoedit
' also pairs each entry with a node in the setup XML, which it opens before its loop and closes
' after it. getImportFilelist does not touch servicearr and only reads a folder on disk.
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Web
Imports System.Data
Imports System.Data.OleDb
Imports System.Xml
Imports System.Text
Imports System.Guid
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Replaces servicearr with the entries for one group. "main" passes every If below, so it gets
    ''' all four groups in the order printing, special, fancy, large; any other unmatched name
    ''' leaves an empty list.
    ''' </summary>
    Public Sub getservicesarr(ByVal sname As String)
        ' A fresh ArrayList is created on each call, so entries never pile up across calls on the
        ' same page instance.
        servicearr = New ArrayList
        If sname = "printing" Or sname = "main" Then
            ' Callers split each entry on commas and read field 0 as the name and field 1 as the
            ' code, so every entry here and from StringTable needs at least two comma-separated
            ' fields.
            servicearr.Add("printblack,Black_printing_per_page,pg")
            servicearr.Add("printcolor,Color_printing_per_page,pg")
            servicearr.Add("EmailPrintinghour,Printing_for_email_per_hour,hr")
            servicearr.Add("EmailPrintingpage,Printing_for_email_per_page,pg")
            servicearr.Add("EmailHiPrint1hour,Hi-Def_Printing_for_email_per_hour,hr")
            servicearr.Add("EmailHiPrint1page,Hi-Def_Printing_for_email_per_page,pg")
            servicearr.Add("EmailHiPrint2hour,Posters_for_email_per_hour_18_x_12,hr")
            servicearr.Add("EmailHiPrint2page,Posters_for_email_per_pagere_18_x_12,pg")
            servicearr.Add("EmailHiPrint3hour,Posters_for_email_per_hour_24_x_18,hr")
            servicearr.Add("EmailHiPrint3page,Posters_for_email_per_page_24_x_18,pg")
            servicearr.Add("EmailHiPrint4hour,Posters_for_email_per_hour_36_x_24,hr")
            servicearr.Add("EmailHiPrint4page,Posters_for_email_per_page_36_x_24,pg")
        End If
        If sname = "special" Or sname = "main" Then
            ' Entries for the remaining groups come from StringTable rather than literals, but
            ' they are consumed in the same split-by-comma way as the printing entries.
            servicearr.Add(StringTable.GetString(173524))
            servicearr.Add(StringTable.GetString(173595))
            servicearr.Add(StringTable.GetString(173698))
            servicearr.Add(StringTable.GetString(173803))
            servicearr.Add(StringTable.GetString(173941))
            servicearr.Add(StringTable.GetString(174052))
            servicearr.Add(StringTable.GetString(174196))
            servicearr.Add(StringTable.GetString(174319))
            servicearr.Add(StringTable.GetString(174475))
            servicearr.Add(StringTable.GetString(174600))
            servicearr.Add(StringTable.GetString(174758))
            servicearr.Add(StringTable.GetString(174813))
            servicearr.Add(StringTable.GetString(174910))
            servicearr.Add(StringTable.GetString(175009))
            servicearr.Add(StringTable.GetString(175106))
            servicearr.Add(StringTable.GetString(175201))
            servicearr.Add(StringTable.GetString(175308))
            servicearr.Add(StringTable.GetString(175417))
            servicearr.Add(StringTable.GetString(175532))
            servicearr.Add(StringTable.GetString(175639))
            servicearr.Add(StringTable.GetString(175748))
            servicearr.Add(StringTable.GetString(175811))
            servicearr.Add(StringTable.GetString(175868))
            servicearr.Add(StringTable.GetString(175905))
            servicearr.Add(StringTable.GetString(175946))
            servicearr.Add(StringTable.GetString(176007))
            servicearr.Add(StringTable.GetString(176094))
            servicearr.Add(StringTable.GetString(176215))
            servicearr.Add(StringTable.GetString(176286))
            servicearr.Add(StringTable.GetString(176399))
            servicearr.Add(StringTable.GetString(176512))
            servicearr.Add(StringTable.GetString(176625))
            servicearr.Add(StringTable.GetString(176748))
            servicearr.Add(StringTable.GetString(176888))
            servicearr.Add(StringTable.GetString(176943))
            servicearr.Add(StringTable.GetString(177044))
            servicearr.Add(StringTable.GetString(177139))
            servicearr.Add(StringTable.GetString(177230))
            servicearr.Add(StringTable.GetString(177353))
            servicearr.Add(StringTable.GetString(177448))
            servicearr.Add(StringTable.GetString(177578))
            servicearr.Add(StringTable.GetString(177703))
            servicearr.Add(StringTable.GetString(177790))
            servicearr.Add(StringTable.GetString(177899))
            servicearr.Add(StringTable.GetString(178008))
        End If
        If sname = "fancy" Or sname = "main" Then
            servicearr.Add(StringTable.GetString(178073))
            servicearr.Add(StringTable.GetString(178136))
            servicearr.Add(StringTable.GetString(178211))
            servicearr.Add(StringTable.GetString(178302))
            servicearr.Add(StringTable.GetString(178365))
            servicearr.Add(StringTable.GetString(178452))
            servicearr.Add(StringTable.GetString(178545))
            servicearr.Add(StringTable.GetString(178644))
            servicearr.Add(StringTable.GetString(178743))
            servicearr.Add(StringTable.GetString(178854))
            servicearr.Add(StringTable.GetString(178957))
            servicearr.Add(StringTable.GetString(179072))
        End If
        If sname = "large" Or sname = "main" Then
            servicearr.Add(StringTable.GetString(179240))
            servicearr.Add(StringTable.GetString(179321))
            servicearr.Add(StringTable.GetString(179404))
            servicearr.Add(StringTable.GetString(179489))
            servicearr.Add(StringTable.GetString(179580))
            servicearr.Add(StringTable.GetString(179643))
            servicearr.Add(StringTable.GetString(179728))
            servicearr.Add(StringTable.GetString(179819))
            servicearr.Add(StringTable.GetString(179876))
            servicearr.Add(StringTable.GetString(179927))
            servicearr.Add(StringTable.GetString(179994))
            servicearr.Add(StringTable.GetString(180053))
            servicearr.Add(StringTable.GetString(180114))
            servicearr.Add(StringTable.GetString(180189))
            servicearr.Add(StringTable.GetString(180262))
            servicearr.Add(StringTable.GetString(180325))
            servicearr.Add(StringTable.GetString(180392))
            servicearr.Add(StringTable.GetString(180471))
            servicearr.Add(StringTable.GetString(180536))
            servicearr.Add(StringTable.GetString(180607))
            servicearr.Add(StringTable.GetString(180660))
            servicearr.Add(StringTable.GetString(180701))
            servicearr.Add(StringTable.GetString(180772))
            servicearr.Add(StringTable.GetString(180833))
            servicearr.Add(StringTable.GetString(180898))
            servicearr.Add(StringTable.GetString(180951))
            servicearr.Add(StringTable.GetString(181008))
            servicearr.Add(StringTable.GetString(181059))
            servicearr.Add(StringTable.GetString(181128))
            servicearr.Add(StringTable.GetString(181197))
            servicearr.Add(StringTable.GetString(181274))
            servicearr.Add(StringTable.GetString(181345))
            servicearr.Add(StringTable.GetString(181420))
            servicearr.Add(StringTable.GetString(181465))
            servicearr.Add(StringTable.GetString(181524))
            servicearr.Add(StringTable.GetString(181587))
            servicearr.Add(StringTable.GetString(181646))
            servicearr.Add(StringTable.GetString(181723))
            servicearr.Add(StringTable.GetString(181794))
            servicearr.Add(StringTable.GetString(181869))
            servicearr.Add(StringTable.GetString(181932))
            servicearr.Add(StringTable.GetString(181979))
            servicearr.Add(StringTable.GetString(182070))
            servicearr.Add(StringTable.GetString(182143))
            servicearr.Add(StringTable.GetString(182224))
            servicearr.Add(StringTable.GetString(182293))
            servicearr.Add(StringTable.GetString(182362))
            servicearr.Add(StringTable.GetString(182425))
            servicearr.Add(StringTable.GetString(182500))
            servicearr.Add(StringTable.GetString(182581))
            servicearr.Add(StringTable.GetString(182664))
            servicearr.Add(StringTable.GetString(182747))
            servicearr.Add(StringTable.GetString(182824))
        End If
    End Sub

    ''' <summary>
    ''' Returns one row per entry in the group, filling product, description, price and unit from
    ''' the setup XML node for that service. An empty group name returns Nothing before any XML is
    ''' opened.
    ''' </summary>
    Public Function bindservicestoedit(ByVal sname As String) As System.Data.DataView
        If sname = "" Then
            Return Nothing
        End If
        Dim blab As Integer

        ' Declare variables.
        Dim objdatatab As System.Data.DataTable = New System.Data.DataTable("servicetable")
        Dim objheader As System.Data.DataColumn
        Dim objRow As System.Data.DataRow
        ' This must run before the loop because the loop reads servicearr, which this call
        ' rebuilds for sname.
        getservicesarr(sname)


        ' All six columns are strings, so the price is stored as read and is not parsed as a
        ' number here.
        objheader = New DataColumn("servicecode", Type.GetType("System.String"))
        objdatatab.Columns.Add(objheader)
        objheader = New DataColumn("servicename", Type.GetType("System.String"))
        objdatatab.Columns.Add(objheader)
        objheader = New DataColumn("serProd", Type.GetType("System.String"))
        objdatatab.Columns.Add(objheader)
        objheader = New DataColumn("serDesc", Type.GetType("System.String"))
        objdatatab.Columns.Add(objheader)
        objheader = New DataColumn("serPrice", Type.GetType("System.String"))
        objdatatab.Columns.Add(objheader)
        objheader = New DataColumn("serUnit", Type.GetType("System.String"))
        objdatatab.Columns.Add(objheader)

        ' Opened once for the whole loop and closed by CloseData after it, and each iteration only
        ' moves to a different node.
        OpenSetupDataReader("setupxml", "selection")

        For blab = 0 To servicearr.Count - 1
            Dim arr1 As System.Array
            Dim serN, serv As String
            ' For the literal entry "printblack,Black_printing_per_page,pg", arr1(0) is
            ' "printblack" and arr1(1) is "Black_printing_per_page".
            arr1 = Split(servicearr.Item(blab), ",")
            serN = arr1(0)
            serv = arr1(1)
            objRow = objdatatab.NewRow()
            ' Selects the node whose name attribute is the lower-cased group, a comma, and the
            ' code. With sname "printing" and the entry above, the path is
            ' selection[@name='printing,Black_printing_per_page'].
            ChangeSetupDataReaderNode("selection[@name='" & LCase(sname) & "," & serv & "']")

            ' The code field goes to servicecode and the name field goes to servicename, the same
            ' pairing that getservicenamefromcode relies on.
            objRow("servicecode") = serv
            objRow("servicename") = serN

            ' An empty serProd falls back to the entry's name, so the product column is never left
            ' blank for a row.
            If ReadData("serProd") = "" Then objRow("serProd") = serN Else objRow("serProd") = ReadData("serProd")
            objRow("serDesc") = ReadDataC("serDesc")
            objRow("serPrice") = ReadDataC("serPrice")
            ' An empty serUnit becomes "pg". A non-empty one stores the StringTable entry, not the
            ' text that was read.
            If ReadData("serUnit") = "" Then objRow("serUnit") = "pg" Else objRow("serUnit") = StringTable.GetString(183011)
            objdatatab.Rows.Add(objRow)
        Next

        CloseData()

        ' DefaultView has no sort or filter set, so rows appear in servicearr order until a caller
        ' sets Sort or RowFilter.
        Dim objdataview As DataView = objdatatab.DefaultView
        Return objdataview
    End Function

    ''' <summary>
    ''' Maps a service code back to its name by scanning every group via "main". An empty code
    ''' returns "" without building the list.
    ''' </summary>
    Public Function getservicenamefromcode(ByVal scode As String) As String
        If scode = "" Then
            Return ""
        End If
        Dim blab As Integer
        Dim ss As String
        Call getservicesarr("main")
        ' Returned when no entry's code field matches.
        ss = "NO SERVICE"
        ' The loop does not stop at the first match, so if two entries share a code, the name from
        ' the later one wins. For "Black_printing_per_page" the result is "printblack".
        For blab = 0 To servicearr.Count - 1
            Dim arr1 As System.Array
            arr1 = Split(servicearr.Item(blab), ",")
            If scode = arr1(1) Then
                ss = arr1(0)
            End If
        Next
        Return ss
    End Function

    ''' <summary>
    ''' Returns one HTML table row per file in the ImportWord folder and leaves it to the caller to
    ''' wrap the rows in a table. An empty folder gives an empty string.
    ''' </summary>
    Public Function getImportFilelist() As String
        Dim strFileDir As String = "..\ImportWord\"
        Dim strFileName As String
        ' MapPath resolves the relative folder against the current request's path, so this needs a
        ' live HttpContext.
        Dim strFullFileDir As String = System.Web.HttpContext.Current.Server.MapPath(strFileDir)
        ' GetFiles lists files only, not subfolders, with full paths, and throws if the mapped
        ' folder does not exist.
        Dim ltFiles As String() = System.IO.Directory.GetFiles(strFullFileDir)
        Dim sb As New System.Text.StringBuilder(2048)
        Dim intGV_index As Integer = 0
        Dim ShortC As String
        intGV_index = 0
        For Each strFileName In ltFiles
            intGV_index += 1
            ' Only the bare file name is shown, so the server path does not reach the markup.
            ShortC = System.IO.Path.GetFileName(strFileName)
            sb.Append("<tr><td>")
            sb.Append(ShortC)
            sb.Append("</td></tr>")
        Next

        Return sb.ToString()
    End Function

End Class
End Namespace
