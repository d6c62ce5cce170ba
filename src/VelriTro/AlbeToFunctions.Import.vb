' Reads an Excel workbook kept under the site's /userinfo/ folder through the ACE OLE DB provider.
' It can either list the workbook's tables as sheet fragments or import a chosen worksheet's rows
' into the products table. Both paths resolve the requested file with importFilePath, which
' confines it to that folder, and build the connection with importConnectionString. performImport
' maps form-supplied column indexes onto product fields and matches existing products by name to
' choose between update and insert. It reports each row's outcome through formerror.
Imports System.Web
Imports System.Text

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns one &lt;sheet id='...'/&gt; fragment per table the provider reports; on any failure
    ''' the message goes to formerror and whatever was already appended is still returned.
    ''' </summary>
    Function getImportSheet() As String
        Dim importsheet As String = getrequest("importsheet")
        Dim pfname As String = importFilePath(importsheet)
        Dim sbdata As New StringBuilder(2048)

        sbdata.Append("")

        Dim constr As String = importConnectionString(pfname)
        Dim objcon As New OleDb.OleDbConnection
        Dim drrowx As DataRow
        Try
            objcon.ConnectionString = constr
            objcon.Open()
            ' Passing Nothing as the restriction array asks for every table the provider exposes
            ' for the workbook, not a filtered subset.
            Dim dt As DataTable = objcon.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, Nothing)
            For Each drrowx In dt.Rows
                sbdata.Append("<sheet id='")
                sbdata.Append(drrowx.Item("TABLE_NAME"))
                sbdata.Append("'/>")
            Next
        Catch ex As Exception
            formerror = ex.Message
        Finally
            ' Runs even when Open failed, so the connection is released on every path.
            objcon.Close()
            objcon.Dispose()
        End Try

        Dim fdata As String
        fdata = sbdata.ToString()
        Return fdata
    End Function
    ''' <summary>
    ''' Walks every worksheet row, validating mapped columns into the shared data writer and saving
    ''' only rows whose formerror stays empty; demo mode stops before any file is opened.
    ''' </summary>
    Sub performImport()
        If demomode = "YES" Then
            formerror = "Import disabled in demo mode."
            Exit Sub
        End If

        Dim newid As Integer
        Dim xx As Integer
        Dim x As Integer
        Dim rowok As Integer
        Dim currentproduct As String
        Dim pfname As String
        Dim targetsheet As String

        Dim sqlstring As String
        Dim srcsheet As String = getrequest("importsheet")
        Dim catcolx As String = getrequest("categoryshops.catid")

        targetsheet = getrequest("targetsheet")
        Dim prodshipping As String = getrequest("prodshippingx")
        Dim pubbarcodef As String = getrequest("pubbarcodefx")
        Dim prodtaxable As String = getrequest("prodtaxablex")
        Dim prodsearchable As String = getrequest("prodsearchablex")

        pfname = importFilePath(srcsheet)
        sqlstring = importConnectionString(pfname)
        ' load product records into DataSet:
        Dim ds As New DataSet()
        ' Removing "]" keeps the sheet name from closing the bracketed identifier early, and "$"
        ' is appended because the Excel provider addresses worksheets as Name$; for example
        ' "Products" becomes select * from [Products$].
        Dim da As New OleDb.OleDbDataAdapter("select * from [" & Replace(targetsheet & "", "]", "") & "$]", sqlstring)
        da.Fill(ds, "DataSource")
        ' iterate over DataSet, inserting records into table:
        Dim counter As Integer
        Dim prods As New System.Text.StringBuilder

        currentproduct = ""

        For counter = 0 To ds.Tables(0).Rows.Count - 1
            ' Cleared per row so one row's validation message cannot block the next row.
            formerror = ""
            ' rowok is 1 for a matched product, 0 for a new one, and stays 2 when no name lookup
            ' ran, in which case neither OpenDataWriter branch below runs for this row.
            rowok = 2
            xx = 0
            ' Each mapped field arrives as the zero-based worksheet column index, with a negative
            ' value meaning unmapped; a non-numeric value makes Convert.ToInt32 throw.
            x = Convert.ToInt32(getrequest("prodname"))
            If x >= 0 Then
                ' Appending "" turns a DBNull cell into an empty string; when the name column is
                ' unmapped, currentproduct keeps the previous row's value.
                currentproduct = ds.Tables(0).Rows(counter).Item(x) & ""
            End If

            If x >= 0 And currentproduct <> "" Then
                ' The product name is the only match key, so two products sharing a name resolve
                ' to whichever id the reader returns first.
                OpenDataReader("Select id FROM products WHERE prodname= '" & FormatSqlText(currentproduct) & "'")
                If ReadDataItem.Read() Then
                    rowok = 1
                    xx = ReadDataN("id")
                Else
                    rowok = 0
                End If
                CloseData()
            End If
            If rowok = 1 Then
                OpenDataWriter("products where id = " & xx)
            ElseIf rowok = 0 Then
                OpenDataWriter("products")
            End If

            x = Convert.ToInt32(getrequest("prodname"))
            If x >= 0 Then
                AddFormData("prodname", ds.Tables(0).Rows(counter).Item(x), "Required field, cannot be blank", "Y", 1, 50)
            Else
                ' Without a name column every row fails, since formerror is no longer empty at the
                ' save check.
                formerror = "prodname column not found"
            End If

            x = Convert.ToInt32(getrequest("proddetails"))
            If x >= 0 Then
                AddFormData("proddetails", ds.Tables(0).Rows(counter).Item(x), "Product Description, cannot be blank", "Y", 1, 255)
            ElseIf rowok = 0 Then
                formerror = "proddetails column not found for new record"
            End If

            x = Convert.ToInt32(getrequest("baseprice"))
            If x >= 0 Then
                AddFormData("baseprice", ds.Tables(0).Rows(counter).Item(x), "Base Price, required entry, must be 0 or higher", "N", 1, 50)
            ElseIf rowok = 0 Then
                ' New records get zero prices when the price columns are unmapped, while updates
                ' keep their existing prices.
                AddData("baseprice", 0, "N")
            End If
            x = Convert.ToInt32(getrequest("showprice"))
            If x >= 0 Then
                AddFormData("showprice", ds.Tables(0).Rows(counter).Item(x), "Show Price, required entry, must be 0 or higher", "N", 1, 50)
            ElseIf rowok = 0 Then
                AddData("showprice", 0, "N")
            End If

            ' These four flags come from the form, not the sheet, and are written on every row,
            ' insert or update; any value other than exactly "Yes" stores "No".
            If prodtaxable = "Yes" Then
                AddData("prodtaxable", "Yes", "Y")
            Else
                AddData("prodtaxable", "No", "Y")
            End If
            If prodshipping = "Yes" Then
                AddData("prodshipping", "Yes", "Y")
            Else
                AddData("prodshipping", "No", "Y")
            End If
            If pubbarcodef = "Yes" Then
                AddData("pubbarcodef", "Yes", "Y")
            Else
                AddData("pubbarcodef", "No", "Y")
            End If
            If prodsearchable = "Yes" Then
                AddData("prodsearchable", "Yes", "Y")
            Else
                AddData("prodsearchable", "No", "Y")
            End If

            If rowok = 0 Then
                ' Only new records get the default category 0 and search1 of 1.
                AddData("category", 0, "N")
                AddData("search1", 1, "N")
            End If
            x = Convert.ToInt32(getrequest("discpric"))
            If x >= 0 Then
                AddFormData("discpric", ds.Tables(0).Rows(counter).Item(x), "Discount Price", "N", 1, 50)
            ElseIf rowok = 0 Then
                AddData("discpric", 0, "N")
            End If

            x = Convert.ToInt32(getrequest("costpric"))
            If x >= 0 Then
                AddFormData("costpric", ds.Tables(0).Rows(counter).Item(x), "Cost Price", "N", 1, 50)
            ElseIf rowok = 0 Then
                AddData("costpric", 0, "N")
            End If

            x = Convert.ToInt32(getrequest("tweight"))
            If x >= 0 Then
                AddFormData("tweight", ds.Tables(0).Rows(counter).Item(x), "Weight", "Y", 0, 255)
            End If

            x = Convert.ToInt32(getrequest("tsize"))
            If x >= 0 Then
                AddFormData("tsize", ds.Tables(0).Rows(counter).Item(x), "Size", "Y", 0, 255)
            End If

            x = Convert.ToInt32(getrequest("prodextra2"))
            If x >= 0 Then
                AddFormData("prodextra2", ds.Tables(0).Rows(counter).Item(x), "Extra Field 1", "Y", 0, 255)
            End If

            x = Convert.ToInt32(getrequest("SortOrderG"))
            If x >= 0 Then
                AddData("SortOrderG", ds.Tables(0).Rows(counter).Item(x), "Y")
            End If

            x = Convert.ToInt32(getrequest("psearch1"))
            If x >= 0 Then
                AddFormData("psearch1", ds.Tables(0).Rows(counter).Item(x), "Search Category 1", "Y", 0, 50)
            End If

            x = Convert.ToInt32(getrequest("psearch2"))
            If x >= 0 Then
                AddFormData("psearch2", ds.Tables(0).Rows(counter).Item(x), "Search Category 2", "Y", 0, 50)
            End If

            x = Convert.ToInt32(getrequest("psearch3"))
            If x >= 0 Then
                AddFormData("psearch3", ds.Tables(0).Rows(counter).Item(x), "Search Category 3", "Y", 0, 50)
            End If

            If formerror = "" Then
                ' For an insert SaveData yields the new id; for an update the report shows the
                ' matched id xx instead.
                newid = CInt(SaveData())
                If rowok = 0 Then
                    prods.Append("<i>Record " & (counter + 1) & " for " & currentproduct & " has been added with ID: " & newid & "</i><br/>")
                Else
                    prods.Append("<i>Record " & (counter + 1) & " for " & currentproduct & " has been updated with ID: " & xx & "</i><br/>")
                End If

                ' The category link is added only for newly inserted rows, and only when the
                ' chosen category is numeric and not the "-1" no-category choice.
                If IsNumeric(catcolx) And catcolx <> "-1" And rowok = 0 Then
                    OpenDataWriter("categoryshops")
                    AddData("catid", catcolx, "N")
                    AddData("shopid", newid, "N")
                    SaveData()
                End If
            Else
                prods.Append("<i>Row " & (counter + 1) & " will not Import " & formerror & "</i><br/>")
            End If
        Next
        ' Replaces formerror with the accumulated HTML report, so the caller sees a per-row
        ' summary rather than the last row's error.
        formerror = prods.ToString()
        prods.Length = 0
    End Sub
    ''' <summary>
    ''' Resolves a requested file name against /userinfo/ and throws ArgumentException for anything
    ''' that lands outside it.
    ''' </summary>
    Private Function importFilePath(ByVal sheetname As String) As String
        Dim basedir As String = System.IO.Path.GetFullPath(HttpContext.Current.Server.MapPath("/userinfo/"))
        ' The trailing separator stops a sibling folder such as "userinfo2" from passing the
        ' prefix test below.
        If Not basedir.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            basedir &= System.IO.Path.DirectorySeparatorChar
        End If
        ' Leading slashes are trimmed so Combine does not treat the name as rooted, and
        ' GetFullPath collapses ".." segments; "../web.config" resolves to the parent folder,
        ' fails StartsWith and throws.
        Dim fullpath As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(basedir, (sheetname & "").TrimStart("/"c, "\"c)))
        If Not fullpath.StartsWith(basedir, StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Invalid import file.")
        End If
        Return fullpath
    End Function
    ''' <summary>
    ''' Building through OleDbConnectionStringBuilder quotes the file path, so characters like ";"
    ''' in it cannot add extra connection keywords.
    ''' </summary>
    Private Function importConnectionString(ByVal filepath As String) As String
        Dim csb As New OleDb.OleDbConnectionStringBuilder()
        csb.Provider = "Microsoft.ACE.OLEDB.12.0"
        csb.DataSource = filepath
        csb.Item("Extended Properties") = "Excel 8.0"
        csb.PersistSecurityInfo = False
        Return csb.ConnectionString
    End Function
    Function fixDelim(ByVal itext) As String
        If IsDBNull(itext) OrElse itext = "" Then
            Return ("")
        Else
            If Len(itext) > 0 Or itext <> "" Then
                itext = Replace(itext, authdelim, "x!@x")
            End If
            Return (itext)
        End If
    End Function
    Function xdelim(ByVal strin) As String
        ' Appending "" turns Nothing into an empty string before the comparison; every
        ' pubdelimchar is then removed.
        strin &= ""
        If strin <> "" Then
            xdelim = Replace(strin, pubdelimchar, "")
        Else
            xdelim = strin
        End If
    End Function


End Class
End Namespace
