' Builds lookup lists and checks text for the page's forms. Most list methods run a fixed SQL
' query through FillDataSet into a named DataSet table, add one or two placeholder rows, and
' return that table's DefaultView for binding. Some add the placeholder only when the query
' returns nothing, while others always add it. Of the two validators, one returns a Boolean, and
' the other normalizes a URL slug and reports problems through the shared formerror field instead
' of rejecting the input. The month and year lists are built in memory with no database call.
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Data.SqlClient
Imports System.Text
Imports System.Math
Imports System.Net.Mail
Imports App.Resources


Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns False if any listed character or fragment appears anywhere in the input, or if the
    ''' last character is a double quote, and True otherwise. The tt flag only moves from 0 to 1, so
    ''' the order of the checks never changes the result, and an empty string passes.
    ''' </summary>
    Public Function checkxmlnodename(ByVal strin As String) As Boolean
        Dim tt As Integer
        tt = 0
        ' Chr codes 32, 39, 34, 13 and 10 are space, single quote, double quote, carriage return
        ' and line feed.
        If InStr(strin, chr(32)) > 0 Then
            tt = 1
        End If
        If InStr(strin, chr(39)) > 0 Then
            tt = 1
        End If
        If InStr(strin, chr(34)) > 0 Then
            tt = 1
        End If
        If InStr(strin, chr(13)) > 0 Then
            tt = 1
        End If
        If InStr(strin, chr(10)) > 0 Then
            tt = 1
        End If
        ' Attribute-like fragments are matched as plain substrings, so a name that merely contains
        ' "id=" also fails.
        If InStr(strin, "class=") > 0 Then
            tt = 1
        End If
        If InStr(strin, "id=") > 0 Then
            tt = 1
        End If
        If InStr(strin, "xmlns=") > 0 Then
            tt = 1
        End If
        ' Three more forbidden fragments come from the resource string table rather than literals.
        If InStr(strin, StringTable.GetString(22148)) > 0 Then
            tt = 1
        End If
        If InStr(strin, StringTable.GetString(22151)) > 0 Then
            tt = 1
        End If
        If InStr(strin, StringTable.GetString(20468)) > 0 Then
            tt = 1
        End If
        If Right(strin, 1) = """" Then
            tt = 1
        End If
        If tt = 1 Then
            checkxmlnodename = False
        Else
            checkxmlnodename = True
        End If
    End Function


    ''' <summary>
    ''' Normalizes a slug and flags disallowed characters without stripping them, returning the
    ''' cleaned string either way, so callers must check formerror. Example: "My%20Page-" becomes
    ''' "my%20page-", then "my-page-", then "my-page".
    ''' </summary>
    Public Function checkmetaurl(ByVal strin As String) As String
        Dim cookiefound As Integer = 0
        ' Appending "" turns a Nothing argument into an empty string before LCase runs.
        strin = LCase(strin & "")
        strin = Replace(strin, "%20", "-")
        ' Only one leading and one trailing dash are removed, so "--a" keeps one dash.
        If Left(strin, 1) = "-" Then
            strin = Right(strin, Len(strin) - 1)
        End If
        If Right(strin, 1) = "-" Then
            strin = Left(strin, Len(strin) - 1)
        End If
        Dim y As Integer
        ' Together the loops leave exactly these characters allowed: "-" (45), "/" (47), digits
        ' (48 to 57), "_" (95) and lowercase letters (97 to 122). Uppercase letters fall inside 58
        ' to 94, but LCase has already lowered them.
        For y = 0 To 44
            If InStr(strin, Chr(y)) > 0 Then
                cookiefound = 1
            End If
        Next
        For y = 46 To 46
            If InStr(strin, Chr(y)) > 0 Then
                cookiefound = 1
            End If
        Next
        For y = 58 To 94
            If InStr(strin, Chr(y)) > 0 Then
                cookiefound = 1
            End If
        Next
        For y = 96 To 96
            If InStr(strin, Chr(y)) > 0 Then
                cookiefound = 1
            End If
        Next
        For y = 123 To 255
            If InStr(strin, Chr(y)) > 0 Then
                cookiefound = 1
            End If
        Next
        ' The message overwrites any earlier formerror text rather than appending to it.
        If cookiefound = 1 Then
            formerror = "<li>No spaces or special characters other than '-' are allowed in the file name.</li>"
        End If
        checkmetaurl = strin
    End Function


    ''' <summary>
    ''' With autostlist 0 the argument is ignored and all states are listed. Otherwise only the
    ''' distinct shipping states of the order whose number is strin are returned, with the state
    ''' value used as both code and text.
    ''' </summary>
    Public Function getstatelist(ByVal strin As String) As DataView
        Dim str As String
        If autostlist = 0 Then
            str = "select statecode CODE, stateDesc DESCRIPTION from states ORDER BY DESCRIPTION ASC"
        Else
            str = "SELECT distinct oStreetState As CODE, oStreetState As DESCRIPTION FROM dbo.pcOrders INNER JOIN Customers ON dbo.pcOrders.idcustomer = dbo.Customers.idCustomer WHERE (pcOrders.pcOrd_OrderNumber = '" & FormatSqlText(strin) & "') ORDER BY oStreetState ASC"
        End If
        Dim ds As New DataSet
        FillDataSet(ds, str, "statelist")
        'If no states
        If checkNull(ds.Tables("statelist").Rows.Count) = 0 Then
            Dim dr As DataRow = ds.Tables("statelist").NewRow
            dr("DESCRIPTION") = ""
            dr("CODE") = ""
            ds.Tables("statelist").Rows.Add(dr)
        End If
        Return ds.Tables("statelist").DefaultView
    End Function


    Public Function getcountrylist() As DataView
        Dim str As String = "select countryName DESCRIPTION, countryLCID CODE from countries ORDER BY DESCRIPTION ASC"
        Dim ds As New DataSet
        FillDataSet(ds, str, "countrylist")
        'If no countries
        If checkNull(ds.Tables("countrylist").Rows.Count) = 0 Then
            Dim dr As DataRow = ds.Tables("countrylist").NewRow
            dr("DESCRIPTION") = ""
            dr("CODE") = 0
            ds.Tables("countrylist").Rows.Add(dr)
        End If
        Return ds.Tables("countrylist").DefaultView
    End Function

    ''' <summary>
    ''' Unlike getstatelist, this method always appends the blank row and leaves its CODE null.
    ''' Because no Sort is set on the view, that row comes after the ordered states.
    ''' </summary>
    Public Function getstates() As DataView
        Dim str As String = "select statecode CODE, stateDesc DESCRIPTION from states ORDER BY stateDesc"
        Dim ds As New DataSet
        FillDataSet(ds, str, "statelist")
        Dim dr As DataRow
        dr = ds.Tables("statelist").NewRow
        dr("DESCRIPTION") = ""
        ds.Tables("statelist").Rows.Add(dr)
        Return ds.Tables("statelist").DefaultView
    End Function

    Public Function getcountries() As DataView
        Dim str As String = "SELECT cr.idCountryRate AS CODE, c.countryName AS DESCRIPTION, c.countryLCID, c.countryCode FROM pcCountriesRates AS cr INNER JOIN countries AS c ON cr.pcCountries_idCountry = c.idcountry ORDER BY DESCRIPTION"
        Dim ds As New DataSet
        FillDataSet(ds, str, "countrylist")
        ' Two blank-description rows with codes 0 and -1 are always added. Sorting the view by
        ' DESCRIPTION then places both empty names ahead of every non-empty country name.
        Dim dr As DataRow = ds.Tables("countrylist").NewRow
        dr("DESCRIPTION") = ""
        dr("CODE") = 0
        ds.Tables("countrylist").Rows.Add(dr)

        dr = ds.Tables("countrylist").NewRow
        dr("DESCRIPTION") = ""
        dr("CODE") = -1
        ds.Tables("countrylist").Rows.Add(dr)

        Dim oDataView As DataView = ds.Tables("countrylist").DefaultView
        oDataView.Sort = "DESCRIPTION"
        Return oDataView
    End Function

    Public Function geteditshippingcountries() As DataView
        Dim str As String = "SELECT cr.idZoneCode AS CODE, z.Description AS DESCRIPTION, z.ZoneCode FROM pcCountriesRates AS cr INNER JOIN pcZones AS z ON cr.idZoneCode = z.ZoneCode ORDER BY DESCRIPTION"
        Dim ds As New DataSet
        FillDataSet(ds, str, "countrylist")
        ' The extra rows carry descriptions "1" and "2", codes "" and "ALL", and zone codes 10 and
        ' 9. After the view is sorted by DESCRIPTION, they sit wherever "1" and "2" fall among the
        ' zone descriptions by string comparison.
        Dim dr As DataRow = ds.Tables("countrylist").NewRow
        dr("DESCRIPTION") = "1"
        dr("CODE") = ""
        dr("ZoneCode") = 10
        ds.Tables("countrylist").Rows.Add(dr)

        dr = ds.Tables("countrylist").NewRow
        dr("DESCRIPTION") = "2"
        dr("CODE") = "ALL"
        dr("ZoneCode") = 9
        ds.Tables("countrylist").Rows.Add(dr)

        Dim oDataView As DataView = ds.Tables("countrylist").DefaultView
        oDataView.Sort = "DESCRIPTION"
        Return oDataView

    End Function

    Public Function getcustompages() As DataView
        ' SELECT * means Custompages must supply PageComments and PageDesc columns, or the
        ' assignments below throw.
        Dim str As String = "SELECT * FROM Custompages ORDER BY PageDesc"
        Dim ds As New DataSet
        FillDataSet(ds, str, "custompages")
        Dim dr As DataRow
        dr = ds.Tables("custompages").NewRow
        dr("PageComments") = ""
        ' PageDesc receives 0 while PageComments gets an empty string, and the row is appended
        ' after the ordered pages.
        dr("PageDesc") = 0
        ds.Tables("custompages").Rows.Add(dr)
        Return ds.Tables("custompages").DefaultView
    End Function

    Public Function getitems() As DataView
        ' There is no ORDER BY, so the placeholder with VALUE 0 follows the products in whatever
        ' order the database returns them.
        Dim str As String = "select idproduct VALUE,description DESCRIPTION from products"
        Dim ds As New DataSet
        FillDataSet(ds, str, "product")
        Dim dr As DataRow
        dr = ds.Tables("product").NewRow
        dr("DESCRIPTION") = ""
        dr("VALUE") = 0
        ds.Tables("product").Rows.Add(dr)
        Return ds.Tables("product").DefaultView
    End Function

    Public Function getcarriernames() As DataView
        ' SELECT * relies on ShipmentCodes having DESCRIPTION and CODE columns for the placeholder
        ' assignments.
        Dim str As String = "SELECT * FROM ShipmentCodes ORDER BY CODE"
        Dim ds As New DataSet
        FillDataSet(ds, str, "carriernames")
        Dim dr As DataRow
        dr = ds.Tables("carriernames").NewRow
        dr("DESCRIPTION") = ""
        dr("CODE") = 0
        ds.Tables("carriernames").Rows.Add(dr)
        Return ds.Tables("carriernames").DefaultView

    End Function

    Public Function getcctypes() As DataView
        ' The placeholder sets OrderByNum to 0 instead of a code column, and the query has no
        ' ORDER BY, so rows keep database order with the blank row last.
        Dim str As String = "SELECT * FROM CreditCardCode"
        Dim ds As New DataSet
        FillDataSet(ds, str, "cctypes")
        Dim dr As DataRow
        dr = ds.Tables("cctypes").NewRow
        dr("DESCRIPTION") = ""
        dr("OrderByNum") = 0
        ds.Tables("cctypes").Rows.Add(dr)
        Return ds.Tables("cctypes").DefaultView

    End Function


    Public Function getstatuscodes() As DataView
        ' Only statuses with pcStatus_DefaultCurrent = 1 are listed, and the blank row leaves CODE
        ' null.
        Dim str As String = "SELECT pcStatus_ID AS CODE, pcStatus_Name AS DESCRIPTION FROM pcStatusCodes WHERE pcStatus_DefaultCurrent=1"
        Dim ds As New DataSet
        FillDataSet(ds, str, "statuscodes")
        Dim dr As DataRow
        dr = ds.Tables("statuscodes").NewRow
        dr("DESCRIPTION") = ""
        ds.Tables("statuscodes").Rows.Add(dr)
        Return ds.Tables("statuscodes").DefaultView

    End Function

    Public Function getallstatuscodes() As DataView
        ' The status name serves as both value and text, so the blank row sets CODE to "" and
        ' leaves DESCRIPTION null.
        Dim str As String = "SELECT pcStatus_Name AS CODE, pcStatus_Name AS DESCRIPTION FROM pcStatusCodes"
        Dim ds As New DataSet
        FillDataSet(ds, str, "statuscodes")
        Dim dr As DataRow
        dr = ds.Tables("statuscodes").NewRow
        dr("CODE") = ""
        ds.Tables("statuscodes").Rows.Add(dr)
        Return ds.Tables("statuscodes").DefaultView
    End Function


    Public Function getaffiliates() As DataView
        ' ORDER BY 1 sorts by the first selected column, the affiliate ID, which also serves as
        ' the display text.
        Dim str As String = "SELECT pcAffiliates_ID, pcAffiliates_ID As DESCRIPTION FROM pcAffiliates ORDER BY 1"
        Dim ds As New DataSet
        FillDataSet(ds, str, "affiliates")
        Dim dr As DataRow
        dr = ds.Tables("affiliates").NewRow
        dr("pcAffiliates_ID") = ""
        dr("DESCRIPTION") = ""
        ds.Tables("affiliates").Rows.Add(dr)
        Return ds.Tables("affiliates").DefaultView

    End Function

    Public Function getgiftcertamounts() As DataView
        Dim str As String = "select * from pcGcAmounts order by pcGCA_Amount"
        Dim ds As New DataSet
        FillDataSet(ds, str, "gcamt")
        ' Instead of a placeholder, this method adds two string columns and fills them per row
        ' from pcGCA_Amount after checkNullN. DESCRIPTION uses showcurr for display, and CODE uses
        ' showNumC for the submitted value.
        Dim newcol As DataColumn
        newcol = New DataColumn("DESCRIPTION", System.Type.GetType("System.String"))
        ds.Tables(0).Columns.Add(newcol)

        newcol = New DataColumn("CODE", System.Type.GetType("System.String"))
        ds.Tables(0).Columns.Add(newcol)
        Dim rCnt As Integer = ds.Tables(0).Rows.Count
        Dim i As Integer
        For i = 0 To rCnt - 1
            ds.Tables(0).Rows(i)("DESCRIPTION") = showcurr(checkNullN(ds.Tables(0).Rows(i)("pcGCA_Amount")))
            ds.Tables(0).Rows(i)("CODE") = showNumC(checkNullN(ds.Tables(0).Rows(i)("pcGCA_Amount")))
        Next i
        Return ds.Tables("gcamt").DefaultView
    End Function

    ''' <summary>
    ''' Returns the twelve month numbers as zero-padded two-character strings, "01" through "12",
    ''' rather than integers.
    ''' </summary>
    Public Function getmonths() As ArrayList
        Dim myList As New ArrayList

        Dim tmp As String = "01"
        myList.Add(tmp)

        tmp = "02"
        myList.Add(tmp)

        tmp = "03"
        myList.Add(tmp)

        tmp = "04"
        myList.Add(tmp)

        tmp = "05"
        myList.Add(tmp)

        tmp = "06"
        myList.Add(tmp)

        tmp = "07"
        myList.Add(tmp)

        tmp = "08"
        myList.Add(tmp)

        tmp = "09"
        myList.Add(tmp)

        tmp = "10"
        myList.Add(tmp)

        tmp = "11"
        myList.Add(tmp)

        tmp = "12"
        myList.Add(tmp)

        Return myList
    End Function

    Public Function getyears() As ArrayList
        Dim myList As New ArrayList
        Dim i As Integer
        ' The inclusive loop yields 16 integers: for a current year Y, the list runs from Y
        ' through Y+15.
        For i = Year(Date.Today) To Year(Date.Today) + 15
            myList.Add(i)
        Next i

        ' TrimToSize drops unused capacity, so the list's capacity equals its 16 entries.
        myList.TrimToSize()
        Return myList
    End Function


End Class
End Namespace
