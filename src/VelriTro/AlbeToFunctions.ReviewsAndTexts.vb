' Builds HTML fragments for a page: an item's reviews rendered from a template, text looked up in
' language nodes, encoded output written to the response, and section headings. getItemReviews
' chooses a query by a config setting and the reviewapp value, then opens a data reader. For each
' row it fills a fresh copy of the template, and after closing the reader it appends a button. The
' language lookups open a node, read a tag and close the node, and getsystext runs inside the
' review loop while the reader is still open.
Imports System.Web.HttpContext
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports System.Text
Imports System.Text.UTF8Encoding
Imports System.Web.UI.Page
Imports App.Resources


Namespace VelriTro
Partial Public Class AlbeToFunctions
Inherits System.Web.UI.Page
    Function getItemReviews(ByVal sitemid As String) As String
        Dim reviewref, reviews, sreviewfile As String
        Dim nc As System.Text.StringBuilder
        Dim ncount As Integer
        ' A non-numeric id returns an empty string before any query is built, because sitemid is
        ' concatenated into the query text.
        If Not IsNumeric(sitemid) Then Return ""
        ' When the setting matches, a query without the item id is used, and the loop later fills
        ' placeholders with fixed strings instead of row values.
        If getWebConfigSetting(StringTable.GetString(469)) = StringTable.GetString(486) Then
            If reviewapp = StringTable.GetString(1408) Then
                sreviewfile = StringTable.GetString(87945)
            Else
                sreviewfile = StringTable.GetString(88507)
            End If
        Else
            If reviewapp = StringTable.GetString(1408) Then
                sreviewfile = StringTable.GetString(89113) & sitemid & StringTable.GetString(89623)
            Else
                sreviewfile = StringTable.GetString(89674) & sitemid & StringTable.GetString(89623)
            End If
        End If
        'Lets show any reviews here.
        reviews = makeurlsrelative(LoadTemplateFile(StringTable.GetString(90228)))
        nc = New System.Text.StringBuilder()
        nc.Append("")
        ncount = 0
        OpenDataReader(sreviewfile)
        ' The row-advance member of ReadDataItem is read late-bound through CallByName, and each
        ' True result handles one row.
        While CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get))
            ncount = ncount + 1
            ' Each row starts from the unmodified template, so replacements made for earlier rows
            ' never carry over.
            reviewref = reviews
            If getWebConfigSetting(StringTable.GetString(469)) = StringTable.GetString(486) Then
                reviewref = Replace(reviewref, StringTable.GetString(90263), StringTable.GetString(90282) & pdimgurl & StringTable.GetString(90321))
                reviewref = Replace(reviewref, StringTable.GetString(68136), dohtmlencode(StringTable.GetString(90356)))
                reviewref = Replace(reviewref, StringTable.GetString(90453), dohtmlencode(StringTable.GetString(90478)))
                reviewref = Replace(reviewref, StringTable.GetString(90856), dohtmlencode(StringTable.GetString(90873)))
                reviewref = Replace(reviewref, StringTable.GetString(90904), "")
                reviewref = Replace(reviewref, StringTable.GetString(90923), "")
            Else
                reviewref = Replace(reviewref, StringTable.GetString(90263), StringTable.GetString(90282) & pdimgurl & StringTable.GetString(90946) & ReadDataN(StringTable.GetString(90967)) & StringTable.GetString(90980))
                reviewref = Replace(reviewref, StringTable.GetString(68136), dohtmlencode(ReadData(StringTable.GetString(90993))))
                reviewref = Replace(reviewref, StringTable.GetString(90453), dohtmlencode(ReadData(StringTable.GetString(91010))))
                ' A zero in this numeric column fills three placeholders from row columns; any
                ' other value puts language text in the first and blanks the other two.
                If ReadDataN(StringTable.GetString(91033)) = 0 Then
                    reviewref = Replace(reviewref, StringTable.GetString(90856), dohtmlencode(ReadData(StringTable.GetString(91052))))
                    reviewref = Replace(reviewref, StringTable.GetString(90904), dohtmlencode(ReadData(StringTable.GetString(22618))))
                    reviewref = Replace(reviewref, StringTable.GetString(90923), dohtmlencode(ReadData(StringTable.GetString(22652))))
                Else
                    reviewref = Replace(reviewref, StringTable.GetString(90856), getsystext(StringTable.GetString(91069)))
                    reviewref = Replace(reviewref, StringTable.GetString(90904), "")
                    reviewref = Replace(reviewref, StringTable.GetString(90923), "")
                End If

            End If
            ' The date placeholder is filled in both branches, using the row's date column
            ' formatted by showdate and HTML-encoded.
            reviewref = Replace(reviewref, StringTable.GetString(91082), dohtmlencode(showdate(ReadData(StringTable.GetString(91111)))))
            nc.Append(reviewref)
            nc.Append("")
        End While
        CloseData()
        ' With no rows, error text plus one button is appended; otherwise a different button is
        ' appended, and both link to _baseUrl with sitemid appended.
        If ncount = 0 Then
            nc.Append(StringTable.GetString(91132) & geterrtext(StringTable.GetString(91179)) & StringTable.GetString(91190))
            nc.Append(getButton(StringTable.GetString(91229), "", _baseUrl & StringTable.GetString(91244) & sitemid, ""))
        Else
            nc.Append(getButton(StringTable.GetString(91295), "", _baseUrl & StringTable.GetString(91310) & sitemid, ""))
        End If
        getItemReviews = nc.ToString
        ' The builder is emptied only after its text has been copied into the return value, so the
        ' result is unaffected.
        nc.Length = 0
    End Function
    ''' <summary>
    ''' Returns the text between the first opening tag and the next closing tag, or an empty string
    ''' when the opening tag is absent.
    ''' </summary>
    Function getatag(ByVal stag As String, ByVal sdata As String) As String
        Dim i As Integer
        Dim i2, opentag, closetag As String
        If sdata = "" Or IsDBNull(sdata) Then
            getatag = ""
            Exit Function
        End If
        opentag = StringTable.GetString(22148) & stag & StringTable.GetString(22151)
        closetag = StringTable.GetString(42956) & stag & StringTable.GetString(22151)
        If InStr(sdata, opentag) = 0 Then
            getatag = ""
            Exit Function
        End If
        ' Example: an opening tag 5 characters long found at position 3 gives i = 8, so i2 becomes
        ' sdata from its eighth character onward.
        i = InStr(sdata, opentag) + Len(opentag)
        i2 = Right(sdata, Len(sdata) - (i - 1))
        i = InStr(i2, closetag)
        ' With no closing tag, InStr gives 0 and Math.Max turns it into 0, so an empty string is
        ' returned.
        getatag = Left(i2, Math.Max(i - 1, 0))
    End Function
    Function getsystext(ByVal vfield As String) As String
        Dim sXMLDoc As String
        sXMLDoc = openlangnode(StringTable.GetString(25205) & vfield)
        ' A failed node lookup yields an empty string, and closelangnode runs in both branches.
        If sXMLDoc = False Then
            getsystext = ""
        Else
            getsystext = Readlangtag(StringTable.GetString(25222))
        End If
        closelangnode()
    End Function
    Function geterrtext(ByVal vfield As String) As String
        Dim sXMLDoc As String
        sXMLDoc = openlangnode(StringTable.GetString(25227) & vfield)
        If sXMLDoc = False Then
            geterrtext = ""
        Else
            ' Like getsystext but under a different node prefix, with one replacement applied to
            ' the tag text.
            geterrtext = Replace(Readlangtag(StringTable.GetString(25222)), StringTable.GetString(6131), StringTable.GetString(20878))
        End If
        closelangnode()
    End Function
    Function pdcrypt(ByRef thestr As Object) As String
        pdcrypt = MasterFunctions.pdcrypt(thestr)
    End Function
    Sub Write(ByVal restrin As String)
        Dim restri As String
        ' Null input is passed through checkNull first, then HTML-encoded; the two replacements
        ' run after encoding, so whatever they insert is not escaped before the wrapped result
        ' goes to the current response.
        restri = System.Web.HttpContext.Current.Server.HtmlEncode(checkNull(restrin))
        restri = Replace(restri, StringTable.GetString(6131), StringTable.GetString(20878))
        restri = Replace(restri, StringTable.GetString(20891), StringTable.GetString(20894))
        System.Web.HttpContext.Current.Response.Write(StringTable.GetString(20913) & restri & StringTable.GetString(20978))
    End Sub
    Public Function getHeading(ByVal strina As String, ByVal strinb As String) As String
        getHeading = getpdHeading(strina, "", "", StringTable.GetString(29365))
    End Function
    Public Function startSection(ByVal strina As String) As String
        ' Differs from getHeading only in the fixed third argument passed to getpdHeading.
        startSection = getpdHeading(strina, "", StringTable.GetString(91357), StringTable.GetString(29365))
    End Function
    Public Function endSection() As String
        ' Always returns the same fixed string from the table.
        Dim pstring As String = StringTable.GetString(91374)
        endSection = pstring
    End Function
End Class
End Namespace
