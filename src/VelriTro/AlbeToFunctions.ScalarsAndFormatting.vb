' Formats and fetches data for the shop pages. The query helpers send a SQL string to the ODBC,
' OLE DB or SQL Server variant, chosen by MasterFunctions.dbstringtype, over the matching shared
' connection. The display helpers turn stored numbers and dates into text. When SkipNumberFormat
' is "1" most of them build the text by hand from shop fields such as cursep1, curdec1 and
' dateplaces1; otherwise they use the VB culture formatting functions. savedate works in the other
' direction, reordering a typed date into the stored order, and VerifyShopAccess redirects or ends
' the request according to shopflow.
Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Closes the shared reader, then disposes the shared command; both are opened elsewhere.
    ''' </summary>
    Public Sub CloseData_SQL()
        ReadDataItem.Close()
        rscom3.Dispose()
    End Sub


    ''' <summary>
    ''' setPDshopculture runs before the query. If dbstringtype matches none of the three names, the
    ''' empty DataView made here comes back with no table behind it.
    ''' </summary>
    Public Function bindthissql(ByVal fsql As String) As System.Data.DataView
        setPDshopculture()
        Dim d2 As New DataSet
        Dim dv2 As New DataView
        If MasterFunctions.dbstringtype = "ODBC" Then
            dv2 = bindthissql_ODBC(d2, fsql)
        ElseIf MasterFunctions.dbstringtype = "OLEDB" Then
            dv2 = bindthissql_OLEDB(d2, fsql)
        ElseIf MasterFunctions.dbstringtype = "SQLSERVER" Then
            dv2 = bindthissql_SQL(d2, fsql)
        End If
        Return dv2
    End Function
    ''' <summary>
    ''' The adapter opens and closes dbconn itself when it is closed, and Fill adds the rows as a
    ''' "results" table in the caller's DataSet, which the returned view wraps.
    ''' </summary>
    Public Function bindthissql_ODBC(ByVal fds As DataSet, ByVal fsql As String) As System.Data.DataView
        Dim myadapter2 As New Odbc.OdbcDataAdapter(fsql, MasterFunctions.dbconn)
        Dim rowsaffected2 As Integer
        rowsaffected2 = myadapter2.Fill(fds, "results")
        Dim dv2 As New DataView(fds.Tables("results"))
        Return dv2
    End Function
    ''' <summary>
    ''' Same steps as the ODBC path, over dbconn2.
    ''' </summary>
    Public Function bindthissql_OLEDB(ByVal fds As DataSet, ByVal fsql As String) As System.Data.DataView
        Dim myadapter2 As New OleDb.OleDbDataAdapter(fsql, MasterFunctions.dbconn2)
        myadapter2.Fill(fds, "results")
        Dim dv2 As New DataView(fds.Tables("results"))
        Return dv2
    End Function
    ''' <summary>
    ''' Same steps as the ODBC path, over dbconn3.
    ''' </summary>
    Public Function bindthissql_SQL(ByVal fds As DataSet, ByVal fsql As String) As System.Data.DataView
        Dim myadapter2 As New SqlClient.SqlDataAdapter(fsql, MasterFunctions.dbconn3)
        Dim rowsaffected2 As Integer
        rowsaffected2 = myadapter2.Fill(fds, "results")
        Dim dv2 As New DataView(fds.Tables("results"))
        Return dv2
    End Function


    ''' <summary>
    ''' Returns the first column of the first row as an Integer; a dbstringtype that matches none of
    ''' the three names leaves the default 0.
    ''' </summary>
    Public Function getScalar(ByVal ssql As String) As Integer
        Dim rtn As Integer
        If MasterFunctions.dbstringtype = "ODBC" Then
            rtn = getScalar_ODBC(ssql)
        ElseIf MasterFunctions.dbstringtype = "OLEDB" Then
            rtn = getScalar_OLEDB(ssql)
        ElseIf MasterFunctions.dbstringtype = "SQLSERVER" Then
            rtn = getScalar_SQL(ssql)
        End If
        Return rtn
    End Function


    ''' <summary>
    ''' Unlike Fill, ExecuteScalar does not open the connection, so dbconn must already be open.
    ''' CInt turns a query with no rows (Nothing) into 0, but a DBNull value throws
    ''' InvalidCastException and a value outside Integer range throws OverflowException.
    ''' </summary>
    Public Function getScalar_ODBC(ByVal ssql As String) As Integer
        Dim cmdd2 As New System.Data.Odbc.OdbcCommand(ssql, MasterFunctions.dbconn)
        Dim lidd As Integer = CInt(cmdd2.ExecuteScalar())
        Return lidd
    End Function
    ''' <summary>
    ''' Same rules over dbconn2.
    ''' </summary>
    Public Function getScalar_OLEDB(ByVal ssql As String) As Integer
        Dim cmdd2 As New System.Data.OleDb.OleDbCommand(ssql, MasterFunctions.dbconn2)
        Dim lidd As Integer = CInt(cmdd2.ExecuteScalar())
        Return lidd
    End Function
    ''' <summary>
    ''' Same rules over dbconn3.
    ''' </summary>
    Public Function getScalar_SQL(ByVal ssql As String) As Integer
        Dim cmdd2 As New SqlClient.SqlCommand(ssql, MasterFunctions.dbconn3)
        Dim lidd As Integer = CInt(cmdd2.ExecuteScalar())
        Return lidd
    End Function

    ''' <summary>
    ''' shopflow 2 sends visitors who are not signed in to _secureBaseUrl with "?cp5=". shopflow 3
    ''' closes the shop.
    ''' </summary>
    Public Sub VerifyShopAccess()
        If shopflow = 2 Then
            If isSignedIn() = "no" Then pdRedirect(_secureBaseUrl & "?cp5=")
        End If
        If shopflow = 3 Then
            ' The "pdv1" setup value is written inside a style element and becomes the whole
            ' response.
            OpenSetupDataReader("datemask1", "datemask2")
            Dim testv As String = ReadData("pdv1")
            CloseData()
            Dim htmlc As String
            htmlc = "<STYLE TYPE=""text/css"">" & testv & "</style>"
            System.Web.HttpContext.Current.Response.Write(htmlc)
            ' MasterFunctions is unloaded and no-cache headers are set before Response.End, which
            ' stops the request so no later page code runs.
            MasterFunctions.UnLoadPDMaster()
            System.Web.HttpContext.Current.Response.Expires = 60
            System.Web.HttpContext.Current.Response.AddHeader("pragma", "no-cache")
            System.Web.HttpContext.Current.Response.AddHeader("cache-control", "no-cache, must-revalidate")
            System.Web.HttpContext.Current.Response.CacheControl = "no-cache"
            System.Web.HttpContext.Current.Response.End()
        End If

    End Sub
    ''' <summary>
    ''' Builds a small form. The hidden onl4 carries _secureBaseUrl, the hidden onr2 starts empty,
    ''' and the text box onr1 is prefilled with the HTML-encoded cp2 cookie.
    ''' </summary>
    Public Function quickaddform() As String
        Dim oString As New Text.StringBuilder
        Dim rtnstring As String
        oString.Append("<form name=""quickadd"" method=""post"">")
        oString.Append("<input type=""hidden"" name=""onl4"" value=""" & _secureBaseUrl & """ />")
        oString.Append("<input type=""hidden"" name=""onr2"" value="""" />")
        oString.Append("")
        oString.Append("")
        ' Enter is swallowed so the box cannot submit the form; any edit sets onr2 to 1, so a post
        ' carries 1 there only after the value changed.
        oString.Append("<input type=""text"" onkeypress=""if (event.keyCode=='13') { return false;}"" size=""10"" style=""font-family:Arial;font-size:10px;background:#FFFFFF;color:#000000;"" name=""onr1"" value=""" & dohtmlencode(getcookie("cp2")) & """ onchange=""quickadd.onr2.value=1;"" maxlength=""30"" />")
        oString.Append("</form>")
        oString.Append("<script language=""javascript"">")
        oString.Append("function openalert(myURL,mywidth,myheight) { if (document.addEventListener) { window.open(myURL, ""alert123"", ""width="" + mywidth + "",height="" + myheight + "",menubar=no,status=no,resizable=no,toolbar=no,location=no"").focus(); }")
        oString.Append("else { window.open(myURL, ""alert123"", ""width="" + mywidth + "",height="" + myheight + "",menubar=no,status=no,resizable=no,toolbar=no,location=no"").focus(); } }")
        oString.Append("</script>")
        rtnstring = oString.ToString()
        ' The builder is cleared only after its text has been copied to rtnstring.
        oString.Length = 0
        quickaddform = rtnstring
    End Function

    ''' <summary>
    ''' Empty or Nothing input gives "". When SkipNumberFormat is not "1", the current culture's
    ''' short date is used.
    ''' </summary>
    Public Function showdate(ByVal strin) As String
        Dim eachplace As Array
        If strin & "" = "" Then
            showdate = ""
        ElseIf SkipNumberFormat <> "1" Then
            showdate = FormatDateTime(CDate(strin), DateFormat.ShortDate)
        Else
            Dim indate As Date
            indate = Convert.ToDateTime(strin)
            ' dateplaces1 lists the order as letters split by "|". Month, day and year are added
            ' as plain numbers with no zero padding, and datesep1 follows only the first two
            ' positions. For example, "d|m|y" with "." gives day.month.year.
            eachplace = Split(dateplaces1, "|")
            Dim dout1 As String = ""
            Dim kc As Integer
            For kc = 0 To UBound(eachplace)
                If eachplace(kc) = "m" Then dout1 &= indate.Month
                If eachplace(kc) = "d" Then dout1 &= indate.Day
                If eachplace(kc) = "y" Then dout1 &= indate.Year
                If kc < 2 Then dout1 &= datesep1
            Next
            showdate = dout1
        End If
    End Function

    Public Function showtime(ByVal strin) As String
        ' The test is the reverse of the other helpers: with SkipNumberFormat "1" the time is
        ' dropped, otherwise the culture's short time is shown.
        If SkipNumberFormat = "1" Then
            showtime = ""
        ElseIf strin & "" = "" Then
            showtime = ""
        Else
            Dim adate As Date = Convert.ToDateTime(strin)
            showtime = adate.ToShortTimeString()
        End If
    End Function

Public Function savedate(ByVal strin As String) As String
        ' When SkipNumberFormat is not "1", non-"en" databases get the text back unchanged. "en"
        ' databases overwrite the shared fields dateplaces2 and datesep2 with "m|d|y" and "/",
        ' which also holds for later calls.
        If SkipNumberFormat <> "1" And MasterFunctions.dbtype <> "en" Then
            savedate = strin
            Exit Function
        End If
        If SkipNumberFormat <> "1" And MasterFunctions.dbtype = "en" Then
            dateplaces2 = "m|d|y"
            datesep2 = "/"
        End If
        Dim dateout2 As String
        ' Input is split on datesep1 and read in dateplaces1 order; output follows dateplaces2,
        ' joined by datesep2. Both place lists need at least three entries.
        Dim dstarr As Array = Split(strin, datesep1)
        Dim destarr As Array = Split(dateplaces1, "|")
        Dim soarr As Array = Split(dateplaces2, "|")
        Dim thech As String
        Dim iif As Integer
        Dim btom As Integer
        dateout2 = ""
        ' Any input that does not split into exactly three parts returns "0".
        If UBound(dstarr) <> 2 Then
            savedate = "0"
            Exit Function
        End If
        ' For each output position, the inner loop appends the input part with the same letter;
        ' non-numeric parts become "0". For example, "dd.mm.yyyy" with dateplaces1 "d|m|y",
        ' datesep1 "." and the "en" setting becomes "mm/dd/yyyy".
        For btom = 0 To UBound(dstarr)
            thech = soarr(btom)
            For iif = 0 To UBound(dstarr)
                If Not IsNumeric(dstarr(iif)) Then dstarr(iif) = "0"
                If thech = destarr(iif) Then
                    If btom < 2 Then dateout2 &= dstarr(iif) & datesep2
                    If btom >= 2 Then dateout2 &= dstarr(iif)
                End If
            Next
        Next
        savedate = dateout2
    End Function

    Public Function showcurr(ByVal numin As String) As String
        ' The culture path applies no currrate.
        If SkipNumberFormat <> "1" Then
            showcurr = FormatCurrency(checkNullN(numin), 2)
            Exit Function
        End If
        Dim intpartlen, useamt, numlen As Integer
        ' The amount is multiplied by currrate and rounded to two decimals without grouping, so
        ' 1234.5 at rate 1 becomes "1234.50".
        numin = FormatNumber(checkNullN(numin) * currrate, 2, , , TriState.False)
        ' A minus sign is taken off first, so it is not grouped as a digit and "-0.5" keeps it.
        Dim numsign As String = ""
        If Left(numin, 1) = "-" Then numsign = "-" : numin = Mid(numin, 2)
        ' intpartlen counts the integer digits (4 here) and numlen counts the whole text (7). CInt
        ' limits the integer part to the Integer range.
        intpartlen = Len(Fix(numin) & "")
        numlen = Len(numin & "")
        Dim numintd As Integer = CInt(Fix(numin) & "")
        Dim numtoout As String = ""
        ' Digits are taken right to left: "4", "34", "234", then cursep1 goes in front ",234",
        ' then "1,234"; the last pass adds nothing. A separator comes before every third digit
        ' only when more digits follow, so "123" gets none.
        For useamt = 0 To intpartlen
            numtoout = Right(Left(numintd, intpartlen - useamt), 1) & numtoout
            If useamt = 2 Or useamt = 5 Or useamt = 8 Or useamt = 11 Then
                If useamt < intpartlen - 1 Then
                    numtoout = cursep1 & numtoout
                End If
            End If
        Next
        Dim cfin As String
        ' Everything after the single separator character is the fraction ("50" here) and is
        ' joined with curdec1; a whole number gets "00".
        If numlen > intpartlen Then
            cfin = numtoout & curdec1 & Right(numin, numlen - intpartlen - 1)
        Else
            cfin = numtoout & curdec1 & "00"
        End If
        ' A one-digit fraction is padded with "0".
        If Left(Right(cfin, 2), 1) = curdec1 Then cfin &= "0"
        showcurr = cursym1 & numsign & cfin & cursym2
    End Function

    ''' <summary>
    ''' Works like showcurr, but without currrate and with the primarycur fields.
    ''' </summary>
    Public Function showPrimarycurr(ByVal numin As String) As String
        If SkipNumberFormat <> "1" Then
            showPrimarycurr = FormatCurrency(checkNullN(numin), 2)
            Exit Function
        End If
        Dim intpartlen, useamt, numlen As Integer
        numin = FormatNumber(checkNullN(numin), 2, , , TriState.False)
        ' A minus sign is taken off first, so it is not grouped as a digit and "-0.5" keeps it.
        Dim numsign As String = ""
        If Left(numin, 1) = "-" Then numsign = "-" : numin = Mid(numin, 2)
        intpartlen = Len(Fix(numin) & "")
        numlen = Len(numin & "")
        Dim numintd As Integer = CInt(Fix(numin) & "")
        Dim numtoout As String = ""
        For useamt = 0 To intpartlen
            numtoout = Right(Left(numintd, intpartlen - useamt), 1) & numtoout
            If useamt = 2 Or useamt = 5 Or useamt = 8 Or useamt = 11 Then
                If useamt < intpartlen - 1 Then
                    numtoout = primarycursep1 & numtoout
                End If
            End If
        Next
        Dim cfin As String
        If numlen > intpartlen Then
            cfin = numtoout & primarycurdec1 & Right(numin, numlen - intpartlen - 1)
        Else
            cfin = numtoout & primarycurdec1 & "00"
        End If
        If Left(Right(cfin, 2), 1) = primarycurdec1 Then cfin &= "0"
        showPrimarycurr = primarycursym1 & numsign & cfin & primarycursym2
    End Function
    ''' <summary>
    ''' The culture path gives two decimals without grouping. The custom path groups the digits but
    ''' uses numin as given, with no checkNullN and no rounding, so "1234.567" keeps three fraction
    ''' digits and non-numeric text makes Fix throw.
    ''' </summary>
    Public Function showNumC(ByVal numin As String) As String
        If SkipNumberFormat <> "1" Then
            showNumC = FormatNumber(checkNullN(numin), 2, , , TriState.False)
            Exit Function
        End If
        Dim intpartlen, useamt, numlen As Integer
        ' A minus sign is taken off first, so it is not grouped as a digit and "-0.5" keeps it.
        Dim numsign As String = ""
        If Left(numin, 1) = "-" Then numsign = "-" : numin = Mid(numin, 2)
        intpartlen = Len(Fix(numin) & "")
        numlen = Len(numin & "")
        Dim numintd As Integer = CInt(Fix(numin) & "")
        Dim numtoout As String = ""
        For useamt = 0 To intpartlen
            numtoout = Right(Left(numintd, intpartlen - useamt), 1) & numtoout
            If useamt = 2 Or useamt = 5 Or useamt = 8 Or useamt = 11 Then
                If useamt < intpartlen - 1 Then
                    numtoout = cursep1 & numtoout
                End If
            End If
        Next
        Dim cfin As String
        If numlen > intpartlen Then
            cfin = numtoout & curdec1 & Right(numin, numlen - intpartlen - 1)
        Else
            cfin = numtoout & curdec1 & "00"
        End If
        If Left(Right(cfin, 2), 1) = curdec1 Then cfin &= "0"
        ' The sign taken off above goes back in front of the grouped digits.
        cfin = numsign & cfin
        showNumC = cfin
    End Function
    ''' <summary>
    ''' The culture path returns the input untouched. The custom path only swaps the decimal
    ''' separator for numdec1, with no grouping or rounding: "12.5" gives "12", numdec1, "5".
    ''' </summary>
    Public Function shownum(ByVal numin As String) As String
        If SkipNumberFormat <> "1" Then
            shownum = numin
            Exit Function
        End If
        ' A minus sign is taken off first, so "-0.5" keeps it.
        Dim numsign As String = ""
        If Left(numin, 1) = "-" Then numsign = "-" : numin = Mid(numin, 2)
        Dim intpartlen As Integer = Len(Fix(numin) & "")
        Dim numlen As Integer = Len(numin & "")
        If numlen > intpartlen Then
            shownum = numsign & Left(numin, intpartlen) & numdec1 & Right(numin, numlen - intpartlen - 1)
        Else
            shownum = numsign & numin
        End If
    End Function

    ''' <summary>
    ''' The culture path gives two decimals with culture grouping. The custom path adds no grouping:
    ''' a whole number gets numdec1 and "00", and "7.5" becomes "7", numdec1, "50".
    ''' </summary>
    Public Function shownumD(ByVal numin As String) As String
        If SkipNumberFormat <> "1" Then
            shownumD = FormatNumber(checkNullN(numin), 2)
            Exit Function
        End If
        ' A minus sign is taken off first, so "-0.5" keeps it.
        Dim numsign As String = ""
        If Left(numin, 1) = "-" Then numsign = "-" : numin = Mid(numin, 2)
        Dim intpartlen As Integer = Len(Fix(numin) & "")
        Dim numlen As Integer = Len(numin & "")
        If numlen > intpartlen Then
            shownumD = numsign & Left(numin, intpartlen) & numdec1 & Right(numin, numlen - intpartlen - 1)
        Else
            shownumD = numsign & numin & numdec1 & "00"
        End If
        ' Only a single fraction digit is padded; longer fractions are kept as they are.
        If Left(Right(shownumD, 2), 1) = numdec1 Then shownumD &= "0"
    End Function


End Class
End Namespace
