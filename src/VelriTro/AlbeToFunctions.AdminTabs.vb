' Builds admin tab markup from rows kept in the admintabdata field and writes it straight to the
' current response. createadmintoptab and createadmintab add rows to that field, so they must run
' before writeadmintoptabs or writeadmintabs read it. All four methods use the same row and field
' separators. Each writer fills a template for one row by appending it and then replacing
' placeholder tokens. Both writers share the adminnxtpgtrx flag, so the block it guards is written
' only while the flag is not 1.
Imports System.Text
Imports System.Web
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each row must have three fields (tab, value, link), or reading trow(2) throws. A two-field
    ''' row from createadmintab therefore fails here. An empty admintabdata also fails, because
    ''' Split of an empty string gives one empty row.
    ''' </summary>
    Public Sub writeadmintoptabs()
        Dim admintabs As Array
        Dim strquery As String
        ' The & "" turns a Nothing value into an empty string before LCase runs.
        Dim strurl As String = LCase(HttpContext.Current.Request.ServerVariables(StringTable.GetString(498)) & "")
        Dim tcol As Array
        Dim intA As Integer
        Dim strout As String
        Dim trow As Array
        Dim strlink, strtab, strcur As String
        ' Keeps only the last segment after the separator. For example, a value with three
        ' segments keeps only the third.
        If InStr(strurl, StringTable.GetString(2142)) Then
            tcol = Split(strurl, StringTable.GetString(2142))
            strurl = tcol(UBound(tcol))
        End If
        strquery = HttpContext.Current.Request.ServerVariables(StringTable.GetString(248325)) & ""
        ' The joiner and query are appended only when the query is not empty, so no joiner is left
        ' at the end.
        If strquery <> "" Then
            strurl = strurl & StringTable.GetString(66880) & strquery
        End If
        admintabs = Split(admintabdata, StringTable.GetString(248350))
        With New StringBuilder
            .Append(StringTable.GetString(248361))
            ' Writes the guarded block once and then sets the flag to 1. Later calls to either
            ' writer skip it until something resets the flag.
            If Not adminnxtpgtrx = 1 Then
                .Append(StringTable.GetString(248416))
                adminnxtpgtrx = 1
            End If
            .Append(StringTable.GetString(248562))
            .Append(StringTable.GetString(248704))
            For intA = 0 To UBound(admintabs)
                trow = Split(admintabs(intA), StringTable.GetString(248717))
                strcur = trow(1)
                strtab = trow(0)
                strlink = trow(2)
                ' Wraps field 1 around this row's link: prefix, link, middle, field 1, suffix. The
                ' result replaces the second placeholder below.
                strcur = StringTable.GetString(248724) & strlink & StringTable.GetString(134398) & strcur & StringTable.GetString(75715)
                .Append(StringTable.GetString(248773) & strlink & StringTable.GetString(248790))
                .Append(StringTable.GetString(248773) & strlink & StringTable.GetString(249006))
                .Append(StringTable.GetString(248773) & strlink & StringTable.GetString(249172))
                .Append(StringTable.GetString(249414))
                ' Replace works on the whole builder. Earlier rows' placeholders are already
                ' filled, so in practice only the chunks just appended change. This is why each
                ' row must be appended and then replaced in that order.
                .Replace(StringTable.GetString(90856), strtab)
                .Replace(StringTable.GetString(249509), strcur)
                ' Only the first row gets this value for the third placeholder. Every later row
                ' gets the other value.
                If intA = 0 Then
                    .Replace(StringTable.GetString(249524), StringTable.GetString(249543))
                Else
                    .Replace(StringTable.GetString(249524), StringTable.GetString(249584))
                End If
            Next
            .Append(StringTable.GetString(249627))
            .Append(StringTable.GetString(249642))
            .Append(StringTable.GetString(249663))
            .Append(StringTable.GetString(249768))
            .Append(StringTable.GetString(249642))
            .Append(StringTable.GetString(66193))
            .Append(StringTable.GetString(249843))
            ' This block uses only the first row's link field.
            trow = Split(admintabs(0), StringTable.GetString(248717))
            strlink = trow(2)
            .Append(StringTable.GetString(249904) & strlink & StringTable.GetString(249971))
            .Append(StringTable.GetString(249904) & strlink & StringTable.GetString(250026))
            .Append(StringTable.GetString(249904) & strlink & StringTable.GetString(250111))
            .Append(StringTable.GetString(249904) & strlink & StringTable.GetString(250204))
            .Append(StringTable.GetString(249904) & strlink & StringTable.GetString(250289))
            .Append(StringTable.GetString(249904) & strlink & StringTable.GetString(250382))
            .Append(StringTable.GetString(249904) & strlink & StringTable.GetString(250467))
            .Append(StringTable.GetString(62829))
            .Append(StringTable.GetString(250560))
            ' Second pass over all rows, writing seven link chunks per row.
            For intA = 0 To UBound(admintabs)
                trow = Split(admintabs(intA), StringTable.GetString(248717))
                strlink = trow(2)
                .Append(StringTable.GetString(249904) & strlink & StringTable.GetString(250635))
                .Append(StringTable.GetString(249904) & strlink & StringTable.GetString(250688))
                .Append(StringTable.GetString(249904) & strlink & StringTable.GetString(250775))
                .Append(StringTable.GetString(249904) & strlink & StringTable.GetString(250870))
                .Append(StringTable.GetString(249904) & strlink & StringTable.GetString(250957))
                .Append(StringTable.GetString(249904) & strlink & StringTable.GetString(251052))
                .Append(StringTable.GetString(249904) & strlink & StringTable.GetString(251139))
            Next
            .Append(StringTable.GetString(251234))
            .Append(StringTable.GetString(251269))
            .Append(StringTable.GetString(251318))
            .Append(StringTable.GetString(251367))
            .Append(StringTable.GetString(251416))
            .Append(StringTable.GetString(251537))
            .Append(StringTable.GetString(251689))
            .Append(StringTable.GetString(251849))
            .Append(StringTable.GetString(252001))
            .Append(StringTable.GetString(252161))
            .Append(StringTable.GetString(252313))
            .Append(StringTable.GetString(252473))
            .Append(StringTable.GetString(252526))
            .Append(StringTable.GetString(252605))
            .Append(StringTable.GetString(252616))
            .Append(StringTable.GetString(62829))
            .Append(StringTable.GetString(66747))
            .Append(StringTable.GetString(5944))
            strout = .ToString
            ' Clears the builder once its text has been copied to strout.
            .Length = 0
        End With
        HttpContext.Current.Response.Write(strout)
    End Sub

    ''' <summary>
    ''' Reads only fields 0 and 1, so rows from either create method work. An empty admintabdata
    ''' still yields one empty row, and reading trow(1) then throws.
    ''' </summary>
    Public Sub writeadmintabs()
        Dim admintabs As Array
        Dim strquery As String
        Dim strurl As String = LCase(HttpContext.Current.Request.ServerVariables(StringTable.GetString(498)) & "")
        Dim tcol As Array
        Dim intA As Integer
        Dim strout As String
        Dim trow As Array
        Dim strsel, curlook As Integer
        Dim strtab, strcur As String
        If InStr(strurl, StringTable.GetString(2142)) Then
            tcol = Split(strurl, StringTable.GetString(2142))
            strurl = tcol(UBound(tcol))
        End If
        strquery = HttpContext.Current.Request.ServerVariables(StringTable.GetString(248325)) & ""
        If strquery <> "" Then
            strurl = strurl & StringTable.GetString(66880) & strquery
        End If
        admintabs = Split(admintabdata, StringTable.GetString(248350))
        With New StringBuilder
            .Append(StringTable.GetString(248361))
            If Not adminnxtpgtrx = 1 Then
                .Append(StringTable.GetString(248416))
                adminnxtpgtrx = 1
            End If

            For intA = 0 To UBound(admintabs)
                trow = Split(admintabs(intA), StringTable.GetString(248717))
                strcur = trow(1)
                strtab = trow(0)
                ' Checks the first five characters against the token. The Replace then removes
                ' every occurrence of the token, not just the leading one.
                If Left(strcur, 5) = StringTable.GetString(252649) Then
                    strsel = 1
                    strcur = Replace(strcur, StringTable.GetString(252649), "")
                Else
                    strsel = 0
                End If
                ' Marks the row whose value occurs in the normalized URL. With an empty value,
                ' InStr returns 1 whenever strurl is not empty, so that row also counts as
                ' current.
                If InStr(strurl, strcur) > 0 Then
                    curlook = 1
                Else
                    curlook = 0
                End If
                ' A value that contains the fixed token, equals it, or is empty becomes that
                ' token. Otherwise the value is wrapped, unless demomode matches or the row
                ' carried the leading token.
                If InStr(strcur, StringTable.GetString(70538)) > 0 Then
                    strcur = StringTable.GetString(70538)
                ElseIf strcur = StringTable.GetString(70538) Or strcur = "" Then
                    strcur = StringTable.GetString(70538)
                Else
                    If demomode = StringTable.GetString(491) Or strsel = 1 Then
                    Else
                        strcur = StringTable.GetString(252660) & strcur & StringTable.GetString(75715)
                    End If
                End If
                ' For the current row the value becomes the token, whatever the branches above
                ' chose.
                If curlook = 1 Then
                    strcur = StringTable.GetString(70538)
                End If
                .Append(StringTable.GetString(252713))
                .Replace(StringTable.GetString(90856), strtab)
                .Replace(StringTable.GetString(249509), strcur)
                ' The current row and all other rows get different values for the third
                ' placeholder.
                If curlook = 1 Then
                    .Replace(StringTable.GetString(249524), StringTable.GetString(252822))
                Else
                    .Replace(StringTable.GetString(249524), StringTable.GetString(252857))
                End If
            Next
            .Append(StringTable.GetString(252894))
            .Append(StringTable.GetString(5944))
            strout = .ToString
            .Length = 0
        End With
        HttpContext.Current.Response.Write(strout)
    End Sub

    ''' <summary>
    ''' Adds a three-field row for writeadmintoptabs.
    ''' </summary>
    Public Sub createadmintoptab(ByVal strina As String, ByVal strinb As String, ByVal strinc As String)
        ' A field separator in the data means at least one row already exists, so the new row is
        ' appended after a row separator. Otherwise the field is overwritten, which drops any text
        ' it held without a field separator.
        If InStr(admintabdata, StringTable.GetString(248717)) > 0 Then
            admintabdata = admintabdata & StringTable.GetString(248350) & strina & StringTable.GetString(248717) & strinb & StringTable.GetString(248717) & strinc
        Else
            admintabdata = strina & StringTable.GetString(248717) & strinb & StringTable.GetString(248717) & strinc
        End If
    End Sub

    ''' <summary>
    ''' Same as createadmintoptab but adds a two-field row. Such a row works with writeadmintabs but
    ''' makes writeadmintoptabs throw.
    ''' </summary>
    Public Sub createadmintab(ByVal strina As String, ByVal strinb As String)
        If InStr(admintabdata, StringTable.GetString(248717)) > 0 Then
            admintabdata = admintabdata & StringTable.GetString(248350) & strina & StringTable.GetString(248717) & strinb
        Else
            admintabdata = strina & StringTable.GetString(248717) & strinb
        End If
    End Sub
End Class
End Namespace
