Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports VelriTro
Imports System.configuration

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page
    Function Getcategorytree(ByVal ptype As String) As DataView
        Dim tempsql1 As String = "SELECT * from pdcategory WHERE IncludeCategory='Y' AND Scope='storewide' AND Parent=0 ORDER BY ORDERNO " & SortOrder
        dscat = New DataSet
        FillDataSet(dscat, tempsql1, "tempdstbl")
        Dim dtcatColumn As New DataColumn("catsort", Type.GetType("System.String"))
        dscat.Tables(0).Columns.Add(dtcatColumn)
        Dim i As Integer
        dtcat = New DataTable("tempdtcat")
        Dim dtcatcol As New DataColumn("catname", Type.GetType("System.String"))
        dtcat.Columns.Add(dtcatcol)
        dtcatcol = New DataColumn("categoryid", Type.GetType("System.Int32"))
        dtcat.Columns.Add(dtcatcol)
        dtcatcol = New DataColumn("catsort", Type.GetType("System.String"))
        dtcat.Columns.Add(dtcatcol)
        dtcatcol = New DataColumn("menuname", Type.GetType("System.String"))
        dtcat.Columns.Add(dtcatcol)
        dtcatcol = New DataColumn("link", Type.GetType("System.String"))
        dtcat.Columns.Add(dtcatcol)
        dtcatcol = New DataColumn("itemcount", Type.GetType("System.Int32"))
        dtcat.Columns.Add(dtcatcol)
        If ptype = "nolink" Then
            Dim dtrow As DataRow = dtcat.NewRow
            dtrow.Item("catname") = ""
            dtrow.Item("categoryid") = 0
            dtrow.Item("catsort") = "."
            dtrow.Item("menuname") = "."
            dtrow.Item("link") = ""
            dtcat.Rows.Add(dtrow)
        End If
        For i = 0 To dscat.Tables(0).Rows.Count - 1

            If Trim(dscat.Tables(0).Rows(i)("menuname") & "") = "" Then
                dscat.Tables(0).Rows(i)("menuname") = "none"
            End If
            If checkNullN(dscat.Tables(0).Rows(i)("parent")) = 0 Then
                Dim dtrow As DataRow = dtcat.NewRow
                Dim x1 As String = checkNull(dscat.Tables(0).Rows(i)("searchfield")), y1 As String
                If x1 = "notfound" Then
                    y1 = "*"
                Else
                    y1 = ""
                End If
                dtrow.Item("catname") = "<a href=""pdcategory.aspx?cid=" & dscat.Tables(0).Rows(i)("categoryid") & Chr(34) & ">" & dohtmlencode(dscat.Tables(0).Rows(i)("menuname")) & "</a>" & y1
                dtrow.Item("categoryid") = dscat.Tables(0).Rows(i)("categoryid")
                dtrow.Item("catsort") = "" & dscat.Tables(0).Rows(i)("menuname")
                dtrow.Item("menuname") = "" & dohtmlencode(dscat.Tables(0).Rows(i)("menuname"))
                dtrow.Item("link") = ""
                dtcat.Rows.Add(dtrow)
                getsubs(dscat.Tables(0).Rows(i)("categoryid"), 0)
            End If
        Next
        If ptype = "counts" Then
            Dim sql1 As String
            For i = 0 To dtcat.Rows.Count - 1
                sql1 = "select count(*) from pdorderitems where categoryid=" & checkNullN(dtcat.Rows(i)("categoryid"))
                dtcat.Rows(i)("itemcount") = getScalar(sql1)
            Next
        End If

        Getcategorytree = dtcat.DefaultView
    End Function
    Sub getsubs(ByVal tempid As Integer, ByVal nodot1 As Integer)
        Dim i As Integer
        For i = 0 To dscat.Tables(0).Rows.Count - 1
            If checkNullN(dscat.Tables(0).Rows(i)("parent")) = tempid Then
                Dim dtrow As DataRow = dtcat.NewRow
                Dim x1 As String = checkNull(dscat.Tables(0).Rows(i)("searchfield")), y1 As String
                If x1 = "notfound" Then
                    y1 = "*"
                Else
                    y1 = ""
                End If
                dtrow.Item("catname") = "<a href=""pdcategory.aspx?cid=" & dscat.Tables(0).Rows(i)("categoryid") & Chr(34) & ">" & dohtmlencode(dscat.Tables(0).Rows(i)("menuname")) & "</a>" & y1
                dtrow.Item("categoryid") = dscat.Tables(0).Rows(i)("categoryid")
                Dim thedots As String = ""
                Dim j As Integer
                For j = 1 To nodot1 + 1
                    thedots = thedots & "."
                Next
                dtrow.Item("link") = thedots
                dtrow.Item("catsort") = thedots & dscat.Tables(0).Rows(i)("menuname")
                dtrow.Item("menuname") = dohtmlencode(dscat.Tables(0).Rows(i)("menuname"))
                dtcat.Rows.Add(dtrow)
                getsubs2(dscat.Tables(0).Rows(i)("categoryid"), nodot1 + 1)
            End If
        Next
    End Sub
    Sub getsubs2(ByVal tempidb As Integer, ByVal nodot2 As Integer)
        Dim i As Integer
        For i = 0 To dscat.Tables(0).Rows.Count - 1
            If checkNullN(dscat.Tables(0).Rows(i)("parent")) = tempidb Then
                Dim dtrow As DataRow = dtcat.NewRow
                Dim x1 As String = checkNull(dscat.Tables(0).Rows(i)("searchfield")), y1 As String
                If x1 = "notfound" Then
                    y1 = "*"
                Else
                    y1 = ""
                End If
                dtrow.Item("catname") = "<a href=""pdcategory.aspx?cid=" & dscat.Tables(0).Rows(i)("categoryid") & Chr(34) & ">" & dohtmlencode(dscat.Tables(0).Rows(i)("menuname")) & "</a>" & y1
                dtrow.Item("categoryid") = dscat.Tables(0).Rows(i)("categoryid")
                Dim thedots As String = ""
                Dim j As Integer
                For j = 1 To nodot2 + 1
                    thedots = thedots & "."
                Next
                dtrow.Item("link") = thedots
                dtrow.Item("catsort") = thedots & dscat.Tables(0).Rows(i)("menuname")
                dtrow.Item("menuname") = dohtmlencode(dscat.Tables(0).Rows(i)("menuname"))
                dtcat.Rows.Add(dtrow)
                getsubs(dscat.Tables(0).Rows(i)("categoryid"), nodot2 + 1)
            End If
        Next
    End Sub
    Function bindpddata(ByVal sSqlin As String) As DataView
        Dim mypdds As New DataSet
        FillDataSet(mypdds, sSqlin, "pdpddata")
        Dim dtview1 As New DataView(mypdds.Tables("pdpddata"))
        bindpddata = dtview1
    End Function
    Function getpdadmintop(ByVal shelp As String) As String
        Dim s As String = ""
        s = s & "</font><table width=""100%"" border=""0"" cellspacing=""0"" cellpadding=""10""><b>"
        s = s & "<tr bgcolor=""#003333""><td bgcolor=""#003333""><font size=""3"" face=""Verdana, Arial, Helvetica, sans-serif"" color=""#CCCCCC""><b> "
        s = s & "<a href=""pddefault.aspx""><font color=""#ffffff"">Control Panel home</font></a> | <a href=""pdlogin.aspx""><font color=""#ffffff"">Logout</font></a></b></font></td><td align=""right""><a href=""pdhelp.aspx""><b><u>Help</u></b></a>&nbsp;&nbsp;&nbsp;</td></tr>"
        s = s & "<tr><td><table width=""100%"" border=""0"" cellspacing=""0"" cellpadding=""10"" height=""17""><tr><td bgcolor=""#CCCCCC""> "
        s = s & "<TABLE WIDTH=""100%"" BORDER=""0"" CELLSPACING=""0"" CELLPADDING=""0""><tr><td><font face=""Verdana, Arial, Helvetica, sans-serif"" size=""2""> "
        s = s & "</font></td></tr></TABLE></td></tr></table></td></tr></table>"
        getpdadmintop = s
    End Function
    Function getCurrentMinutes() As Integer
        Dim today As DateTime = DateTime.Now
        Dim ftime As Double
        ftime = CInt(today.DayOfYear.ToString) * 1440
        ftime = ftime + (today.Hour * 60)
        ftime = ftime + CInt(today.Minute.ToString)
        getCurrentMinutes = ftime
    End Function
    Function verifyadmin() As Boolean
        Dim fusername As String = getrequest("fusername"), fpassword As String = getrequest("fpassword")
        Dim errmsg As String
        Try
            sqlexecutenotry("SELECT adminuserid from adminusers where password is not null")
        Catch ex As Exception
            System.Web.HttpContext.Current.Server.ClearError()
            adminlevel = 1 : firstlogin = "yes" : Return True
        End Try
        OpenDataReader("select adminuserid from adminusers where username='master'")
        If ReadDataItem.Read Then
            'had already entered password for master
        Else
            CloseData() : adminlevel = 1 : firstlogin = "yes" : Return True
        End If
        CloseData()
        Dim adminuserkey As String = getcookie(pdcPDLog)
        If IsNumeric(adminuserkey) Then
            OpenDataReader(pdcSQLReadAdminUserID & FormatSqlText(adminuserkey) & "'")
            If ReadDataItem.Read Then
                CloseData() : adminlevel = 1 : Return True
            Else
                CloseData()
            End If
        End If
        If fusername = "" Or fpassword = "" Then
            formerror = "To complete the request, you must specify a valid 'User Name' and 'Password'." : Return False
        ElseIf checkchr(fusername, "") <> "" Then
            formerror = "The User Name you provided were not correctly formated. The field may contain any number or letter a-z, A-Z, 0-9, and the underscore _ character only." : Return False
        Else
            errmsg = ""
            OpenDataReader("select adminuserid from adminusers where username='" & FormatSqlText(fusername) & "'")
            If ReadDataItem.Read Then
                adminuserid = ReadDataN("adminuserid") : errmsg = ""
            Else
                errmsg = "notfound"
            End If : CloseData()
            If errmsg = "" Then
                If passwordverified("adminusers", adminuserid, fpassword) = False Then
                    errmsg = "notfound"
                End If
            End If
            If errmsg = "notfound" Then
                formerror = "There is no username in our Admin Database matching the combination that you entered in the form. Please re-enter your name and password exactly as they were provided for you by email."
                Return False
            Else
                adminuser = fusername : Return True
            End If
        End If
    End Function
End Class
End Namespace
