Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page
    Const sSQLFeed7 As String = "select cat_id,name,parentid from categories where cat_id="
    Const sSQLFeed8 As String = "parentid"
    Const cFALSE8 As String = "y"

    'common declarations

#Region " Copy Option Items "
    Sub copyoptionitems(ByVal fromoptcatid As String, ByVal tooptcatid As String)
        Dim i, m As Integer
        Dim o, oti As String
        Dim ds As DataSet
        If Not IsNumeric(fromoptcatid) Or Not IsNumeric(tooptcatid) Then
            Exit Sub
        End If
        sqlexecute("delete from options where optcategories_id=" & tooptcatid)
        oti = "select * from options where optcategories_id=" & fromoptcatid
        ds = New DataSet
        FillDataSet(ds, oti, "vettedoptionsc1")
        For m = 0 To ds.Tables(0).Rows.Count - 1
            OpenDataWriter("options")
            For i = 0 To ds.Tables(0).Columns.Count - 1
                If ds.Tables(0).Columns(i).ColumnName = "options_id" Then
                ElseIf ds.Tables(0).Columns(i).ColumnName = "optcategories_id" Then
                    Me.AddData(ds.Tables(0).Columns(i).ColumnName, tooptcatid, "Char")
                Else
                    If ds.Tables(0).Columns(i).DataType.ToString = "System.String" Then
                        Me.AddData(ds.Tables(0).Columns(i).ColumnName, ds.Tables(0).Rows(m).Item(ds.Tables(0).Columns(i).ColumnName), "Char")
                    Else
                        If IsNumeric(ds.Tables(0).Rows(m).Item(ds.Tables(0).Columns(i).ColumnName)) = True Then
                            Me.AddData(ds.Tables(0).Columns(i).ColumnName, ds.Tables(0).Rows(m).Item(ds.Tables(0).Columns(i).ColumnName), "d")
                        End If
                    End If
                End If
            Next
            Dim opi As Integer = Me.SaveData()
        Next
    End Sub
#End Region

#Region " Check for category conflict "
    Public Function checkforcategoryconflict(ByVal scatid As Integer, ByVal ssubof As Integer) As String
        Dim ccf, scof, scs, sstc As String
        Dim tscs, tcatid, tsubof As Integer
        tcatid = scatid
        tsubof = ssubof
        scof = ""
        sstc = ""
        Do Until tsubof = 0
            OpenDataReader(sSQLFeed7 & tsubof & "")
            If ReadDataItem.Read() = True Then
                tsubof = ReadDataN2(sSQLFeed8)
                sstc = sstc & ".(" & ReadDataN2("cat_id") & ".("
            Else
                tsubof = 0
            End If
            CloseData()
        Loop

        If InStr(sstc, ".(" & tcatid & ".(") > 0 Then
            scof = "y"
        End If

        If scof = "y" Then
            ccf = cFALSE8
        Else
            ccf = ""
        End If

        checkforcategoryconflict = ccf
    End Function
#End Region

#Region " Upload files "
    Function uploadfiles(ByVal strina As String, ByVal strin As String) As String
        Dim filename, filelocation As String
        Dim filechecksplit As Array
        Dim filemsg, strresult As String
        Dim fi, ct, si As Integer
        Dim file As System.Web.HttpPostedFile

        If MasterFunctions.isFeatureReady(129) = False Then
            formerror = formerror & "<BR>" & MasterFunctions.notreadymessage
            uploadfiles = ""
            Exit Function
        End If

        filename = ""
        strresult = ""
        filelocation = System.Web.HttpContext.Current.Server.MapPath("/" & strina & "/")
        Try
            For fi = 0 To System.Web.HttpContext.Current.Request.Files.Count - 1
                file = System.Web.HttpContext.Current.Request.Files(fi)
                If file Is Nothing Or file.FileName = "" Or file.ContentLength < 1 Then
                Else
                    filename = file.FileName
                    filename = System.IO.Path.GetFileName(filename)
                    If System.IO.Directory.Exists((filelocation)) = False Then
                        Dim di As System.IO.DirectoryInfo = System.IO.Directory.CreateDirectory((filelocation))
                    End If
                    'check file extension here
                    If Len(filename & "") > 3 Then
                        filemsg = "k"
                        filechecksplit = Split(strin, ",")
                        For ct = 0 To UBound(filechecksplit, 1)
                            If LCase(Microsoft.VisualBasic.Right(filename, Len(filechecksplit(ct)))) = LCase(Microsoft.VisualBasic.Right(filechecksplit(ct), Len(filechecksplit(ct)))) Then
                                filemsg = "g"
                            End If
                        Next
                        If filemsg = "g" Then
                            file.SaveAs(filelocation & filename)
                            strresult = strresult & filename & "<BR>"
                        Else
                            strresult = strresult & filename & " NOT UPLOADED -INVALID FILE TYPE"
                            formaterror = "y"
                        End If
                    End If
                End If
            Next
            If strresult = "" Then
                strresult = "NO FILE(S) UPLOADED not uploaded"
            End If
        Catch ex As Exception
            strresult = "no file, file not uploaded " & strina & " and " & ex.ToString
            formaterror = "y"
        End Try
        formerror = strresult
        uploadfiles = filename
    End Function
#End Region

#Region " Fix SQL date "
    Function fixsqldate(ByVal sdatein As String) As String
        If MasterFunctions.dbtype = "sqlserver" Or MasterFunctions.dbtype = "mysql" Then
            fixsqldate = "'" & sdatein & "'"
        Else
            fixsqldate = "#" & sdatein & "#"
        End If
    End Function
#End Region

#Region " Affiliate Reports "
    Function bindaffiliatereport(ByVal fstartdate As String, ByVal fenddate As String, ByVal faffiliate As String) As DataView
        fstartdate = savedate(fstartdate)
        fenddate = savedate(fenddate)
        If IsDate(fstartdate) = False Or IsDate(fenddate) = False Then
            formerror = "Invalid date entered for start or end date, please try again."
            bindaffiliatereport = Nothing
            Exit Function
        End If

        Dim asite, sSQLfrom As String
        If faffiliate & "" = "" Then
            sSQLfrom = "orders where affiliateid<>0 and orderdate between " & fixsqldate(fstartdate) & " and " & fixsqldate(fenddate)
        Else
            sSQLfrom = "orders where affiliateid<>0 and UPPER(affiliateid)='" & FormatSqlText(faffiliate) & "' and orderdate between " & fixsqldate(fstartdate) & " and " & fixsqldate(fenddate)
        End If

        Dim ds As DataSet
        Dim sSQLOrders As String

        asite = ""
        ds = New DataSet
        sSQLOrders = "select * from " & sSQLfrom & App.Resources.StringTable.GetString(210950)
        FillDataSet(ds, sSQLOrders, "orders")
        Dim dc As DataColumn
        dc = New DataColumn("rowcommission", System.Type.GetType("System.String"))
        ds.Tables(0).Columns.Add(dc)
        dc = New DataColumn("siteregisteredto", System.Type.GetType("System.String"))
        ds.Tables(0).Columns.Add(dc)
        dc = New DataColumn("affiliatepercentageamount", System.Type.GetType("System.Double"))
        ds.Tables(0).Columns.Add(dc)
        dc = New DataColumn("totalearnings", System.Type.GetType("System.String"))
        ds.Tables(0).Columns.Add(dc)
        dc = New DataColumn("totalsold", System.Type.GetType("System.String"))
        ds.Tables(0).Columns.Add(dc)
        dc = New DataColumn("orderdate2", System.Type.GetType("System.String"))
        ds.Tables(0).Columns.Add(dc)
        Dim im As Integer
        Dim totalsold, totalearnings, rowcommission, tempcommamount, temppercent As Double
        Dim ordertotal, ordershipping, orderdeductions As Double
        Dim tpc As Integer = ds.Tables(0).Rows.Count
        totalsold = 0
        totalearnings = 0
        For im = 0 To tpc - 1
            If checkNull(ds.Tables(0).Rows(im)("affiliateid")) = "" Then
                temppercent = 0
            Else
                OpenDataReader("select affiliateemail, affiliatepercentageamount from affiliates where UPPER(affiliateid)='" & FormatSqlText(checkNull(ds.Tables(0).Rows(im)("affiliateid"))) & "'")
                If ReadDataItem.Read = True Then
                    temppercent = ReadDataN2("affiliatepercentageamount")
                    asite = ReadData("affiliateemail")
                Else
                    temppercent = 0
                    asite = ""
                End If
                CloseData()
            End If
            ds.Tables(0).Rows(im)("siteregisteredto") = dohtmlencode(asite)
            ds.Tables(0).Rows(im)("affiliatepercentageamount") = temppercent
            ds.Tables(0).Rows(im)("orderdate2") = showdate(CallByName(ds.Tables(0).Rows(im)("orderdate"), App.Resources.StringTable.GetString(211476), CallType.Get))
            ordertotal = checkNullN(ds.Tables(0).Rows(im)("total"))
            tempcommamount = 0
            orderdeductions = 0
            rowcommission = 0
            ordershipping = checkNullN(ds.Tables(0).Rows(im)("shippingcost"))
            orderdeductions = ordershipping
            tempcommamount = ordertotal - orderdeductions
            rowcommission = Math.Round((tempcommamount * (temppercent * 0.01)), 2)
            ds.Tables(0).Rows(im)("totalearnings") = showcurr(rowcommission)
            ds.Tables(0).Rows(im)("totalsold") = showcurr(tempcommamount)
            totalsold = totalsold + tempcommamount
            totalearnings = totalearnings + rowcommission
        Next
        sfoot3 = showcurr(totalsold)
        sfoot5 = showcurr(totalearnings)
        Dim DV As New DataView(ds.Tables("orders"))
        bindaffiliatereport = DV
    End Function
#End Region

End Class
End Namespace
