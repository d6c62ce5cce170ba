' Supports a catalog page with two jobs: building the category list for data binding, and checking
' customer input. bindlistcats loads categories and subcategories into a two-table DataSet, fills
' added HTML columns row by row, links the tables with a relation, and sets the shared hassubcats
' field. checkForm validates one value and appends any message to the shared formerror field, so
' callers run it once per field and then read formerror. checkchr runs a similar character test
' but returns its message rather than storing it. Literal text throughout comes from StringTable
' lookups by number.
Imports System.Data.SqlClient
Imports System.Math
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports App.Resources

Namespace VelriTro

    Partial Public Class AlbeToFunctions
        Inherits System.Web.UI.Page

        'For the category list
        Public Function bindlistcats() As DataView

            Dim returnurl, cativ As String, catnm As DataColumn, myds As DataSet, dv As DataView, rid As DataRelation
            ' CategoryId and SortOrder are concatenated directly into both SQL strings, so the two
            ' statements share the same category and ordering.
            Dim catsql As String = StringTable.GetString(152870) & CategoryId & StringTable.GetString(151583) & SortOrder
            Dim subcatsql As String = StringTable.GetString(153016) & CategoryId & StringTable.GetString(151865) & SortOrder
            Dim catrows, subcatrows, i As Integer
            myds = New DataSet
            ' The two table names given here must match the names used when the relation and view
            ' are built at the end, because those steps look tables up by name while the loops use
            ' indexes 0 and 1.
            FillDataSet2(myds, catsql, StringTable.GetString(151409), subcatsql, StringTable.GetString(152011))
            ' This computed column on the category table and the one added to the subcategory
            ' table become the parent and child keys of the relation.
            catnm = New DataColumn(StringTable.GetString(137946), System.Type.GetType(StringTable.GetString(119087)))
            catnm.Expression = StringTable.GetString(8928)
            myds.Tables(0).Columns.Add(catnm)
            ' Three empty columns are added to each table so the loops below can store prebuilt
            ' markup and encoded text for the bound controls.
            catnm = New DataColumn(StringTable.GetString(132749), System.Type.GetType(StringTable.GetString(21615)))
            myds.Tables(0).Columns.Add(catnm)
            catnm = New DataColumn(StringTable.GetString(153176), System.Type.GetType(StringTable.GetString(21615)))
            myds.Tables(0).Columns.Add(catnm)
            catnm = New DataColumn(StringTable.GetString(132585), System.Type.GetType(StringTable.GetString(21615)))
            myds.Tables(0).Columns.Add(catnm)
            catnm = New DataColumn(StringTable.GetString(152026), System.Type.GetType(StringTable.GetString(119087)))
            catnm.Expression = StringTable.GetString(30104)
            myds.Tables(1).Columns.Add(catnm)
            catnm = New DataColumn(StringTable.GetString(132749), System.Type.GetType(StringTable.GetString(21615)))
            myds.Tables(1).Columns.Add(catnm)
            catnm = New DataColumn(StringTable.GetString(153176), System.Type.GetType(StringTable.GetString(21615)))
            myds.Tables(1).Columns.Add(catnm)
            catnm = New DataColumn(StringTable.GetString(132585), System.Type.GetType(StringTable.GetString(21615)))
            myds.Tables(1).Columns.Add(catnm)
            ' Row counts are taken once, after both tables are filled and before any row is
            ' changed.
            catrows = myds.Tables(0).Rows.Count
            subcatrows = myds.Tables(1).Rows.Count
            Dim catimgsize As String = getcatimgsizehtmlS()
            For i = 0 To catrows - 1
                returnurl = getcategoryurl(checkNullN(myds.Tables(0).Rows(i)(StringTable.GetString(8928))), checkNull(myds.Tables(0).Rows(i)(StringTable.GetString(22694))), checkNull(myds.Tables(0).Rows(i)(StringTable.GetString(107272))))
                myds.Tables(0).Rows(i)(StringTable.GetString(132749)) = StringTable.GetString(63479) & returnurl & StringTable.GetString(6448) & dohtmlencode(myds.Tables(0).Rows(i)(StringTable.GetString(22694))) & StringTable.GetString(63308)
                myds.Tables(0).Rows(i)(StringTable.GetString(153176)) = dohtmlencode(myds.Tables(0).Rows(i)(StringTable.GetString(29781)))
                cativ = ""
                ' The image column is filled only when the row has an image value, so rows without
                ' one keep a null there and the bound template must allow that.
                If checkNull(myds.Tables(0).Rows(i)(StringTable.GetString(31207))) <> "" Then
                    myds.Tables(0).Rows(i)(StringTable.GetString(132585)) = StringTable.GetString(63479) & returnurl & StringTable.GetString(6448) & StringTable.GetString(132602) & pdimagesurl & myds.Tables(0).Rows(i)(StringTable.GetString(31207)) & StringTable.GetString(24837) & catimgsize & StringTable.GetString(132677) & dohtmlencode(myds.Tables(0).Rows(i)(StringTable.GetString(22694))) & StringTable.GetString(96699)
                End If
            Next
            ' Cleared before the loop and set inside it, so hassubcats ends non-empty exactly when
            ' the subcategory table has at least one row.
            hassubcats = ""
            ' Same row processing as the category loop, applied to the subcategory table.
            For i = 0 To subcatrows - 1
                returnurl = getcategoryurl(checkNullN(myds.Tables(1).Rows(i)(StringTable.GetString(8928))), checkNull(myds.Tables(1).Rows(i)(StringTable.GetString(22694))), checkNull(myds.Tables(1).Rows(i)(StringTable.GetString(107272))))
                myds.Tables(1).Rows(i)(StringTable.GetString(132749)) = StringTable.GetString(63479) & returnurl & StringTable.GetString(6448) & dohtmlencode(myds.Tables(1).Rows(i)(StringTable.GetString(22694))) & StringTable.GetString(63308)
                myds.Tables(1).Rows(i)(StringTable.GetString(153176)) = dohtmlencode(myds.Tables(1).Rows(i)(StringTable.GetString(29781)))
                cativ = ""
                If checkNull(myds.Tables(1).Rows(i)(StringTable.GetString(31207))) <> "" Then
                    myds.Tables(1).Rows(i)(StringTable.GetString(132585)) = StringTable.GetString(63479) & returnurl & StringTable.GetString(6448) & StringTable.GetString(132602) & pdimagesurl & myds.Tables(1).Rows(i)(StringTable.GetString(31207)) & StringTable.GetString(24837) & catimgsize & StringTable.GetString(132677) & dohtmlencode(myds.Tables(1).Rows(i)(StringTable.GetString(22694))) & StringTable.GetString(96699)
                End If
                hassubcats = StringTable.GetString(1408)
            Next
            ' Passing False creates no constraints, so subcategory rows whose key matches no
            ' category do not throw; they are simply unreachable through the relation.
            rid = New DataRelation(StringTable.GetString(153211), myds.Tables(StringTable.GetString(151409)).Columns(StringTable.GetString(137946)), myds.Tables(StringTable.GetString(152011)).Columns(StringTable.GetString(152026)), False)
            myds.Relations.Add(rid)
            ' The view covers only the category table; subcategories are reached from each
            ' category row through the relation.
            dv = New DataView(myds.Tables(StringTable.GetString(151409)))
            Return dv
        End Function

        Public Function pcase(ByVal strin As String) As String
            ' Mid and InStr are 1-based, so the scan starts at position 1.
            Dim startpos As Integer = 1, endpos As Integer, retstr As String = ""
            ' The separator search uses CompareMethod.Text, so it ignores case.
            While (InStr(startpos, strin, StringTable.GetString(20465), CompareMethod.Text) <> 0)
                endpos = InStr(startpos, strin, StringTable.GetString(20465), CompareMethod.Text)
                retstr += UCase(Mid(strin, startpos, 1))
                ' With startpos 1 and a separator at 4, this takes characters 2 to 4, so the
                ' separator is kept and lowercased, and the next segment starts at 5.
                retstr += LCase(Mid(strin, startpos + 1, endpos - startpos))
                startpos = endpos + 1
            End While
            ' The last segment after the final separator, or the whole string if none was found,
            ' gets the same first-upper, rest-lower treatment.
            retstr += UCase(Mid(strin, startpos, 1))
            retstr += LCase(Mid(strin, startpos + 1))
            pcase = retstr
        End Function

        Public Sub checkForm(ByVal finput As String, ByVal fname As String, ByVal ftype As String, ByVal fmin As Integer, ByVal fmax As Integer)
            ' Called before any check, so its effect is in place for the numeric, currency and
            ' date tests below.
            setPDshopculture()
            '----------------------------------------------------------------------------------------------
            'This subroutine verifies the input provided by the customer is in the correct
            'format and is a valid input.
            'Incoming	- finput:	the variable requiring verification
            '		- fname:	the name of the variable
            '		- ftype:	the variable type
            '		- fmin:		the minimum length of the input string
            '		- fmax:		the maximum length of the input string
            'Outgoing	- no value returned
            'change 	- formerror: the string that holds the errors
            '----------------------------------------------------------------------------------------------
            Dim errstr As String = "", xz As Integer, badinput() As String
            ' Each message comes from geterrtext, and the fixed text on the next line is used when
            ' that lookup returns an empty string.
            Dim numerrorstring As String = geterrtext(StringTable.GetString(24860))
            If numerrorstring = "" Then numerrorstring = StringTable.GetString(24871)
            Dim dateerrorstring As String = geterrtext(StringTable.GetString(24908))
            If dateerrorstring = "" Then dateerrorstring = StringTable.GetString(24919)
            Dim mailerrorstring As String = geterrtext(StringTable.GetString(24952))
            If mailerrorstring = "" Then mailerrorstring = StringTable.GetString(24963)
            Dim shorterrorstring As String = geterrtext(StringTable.GetString(25010))
            If shorterrorstring = "" Then shorterrorstring = StringTable.GetString(25021)
            Dim longerrorstring As String = geterrtext(StringTable.GetString(25078))
            If longerrorstring = "" Then longerrorstring = StringTable.GetString(25089)
            Dim badinputerrorstring As String = geterrtext(StringTable.GetString(25116))
            If badinputerrorstring = "" Then badinputerrorstring = StringTable.GetString(25127)
            ' The value must pass IsNumeric after SaveNum converts it; the currency branch does
            ' the same with savecurr, and the date branch uses IsDate after savedate.
            If ftype = StringTable.GetString(2182) Then
                'Check if the input is a number
                If Not IsNumeric(SaveNum(finput)) Then
                    errstr = StringTable.GetString(24324) & fname & StringTable.GetString(25186) & numerrorstring
                End If
            End If
            If ftype = StringTable.GetString(21642) Then
                'Check if the input is a number
                If Not IsNumeric(savecurr(finput)) Then
                    errstr = StringTable.GetString(24324) & fname & StringTable.GetString(25186) & numerrorstring
                End If
            End If
            If ftype = StringTable.GetString(7285) Then
                'Check if the input is a date
                If Not IsDate(savedate(finput)) Then
                    errstr = StringTable.GetString(24324) & fname & StringTable.GetString(25186) & dateerrorstring
                End If
            End If
            ' An empty value skips this check completely; only fmin can reject an empty field.
            If ftype = StringTable.GetString(25191) And Len(finput) > 0 Then
                Dim notbaddom As Integer = 1
                'Check if the input is an email address
                If Len(finput) < 6 Or InStr(finput, StringTable.GetString(24763)) = 0 Or InStr(Trim(finput), StringTable.GetString(20465)) > 0 Then
                    notbaddom = 0
                ElseIf Not (InStr(StrReverse(finput), StringTable.GetString(9823)) = 3) And Not (InStr(StrReverse(finput), StringTable.GetString(9823)) = 4) And Not (InStr(StrReverse(finput), StringTable.GetString(9823)) = 5) Then
                    notbaddom = 0
                End If
                If notbaddom = 0 Then
                    errstr = StringTable.GetString(24324) & fname & StringTable.GetString(25186) & mailerrorstring
                End If
            End If
            ' Each later check overwrites errstr, so when several checks fail only the last one's
            ' message reaches formerror.
            If Len(finput) < fmin Then
                errstr = StringTable.GetString(24324) & fname & StringTable.GetString(25186) & shorterrorstring
            End If
            ' An fmax of zero disables the maximum length check.
            If Len(finput) > fmax And fmax <> 0 Then
                errstr = StringTable.GetString(24324) & fname & StringTable.GetString(25186) & longerrorstring
            End If
            ' Index 0 is unused; the loop reads entries 1 and 2.
            ReDim badinput(2)
            badinput(1) = StringTable.GetString(22148)
            badinput(2) = StringTable.GetString(22151)
            For xz = 1 To UBound(badinput)
                ' The input is lowercased first, so these two substrings match in any letter case.
                If InStr(LCase(finput), badinput(xz)) > 0 Then
                    errstr = StringTable.GetString(24324) & fname & StringTable.GetString(25186) & badinputerrorstring
                End If
            Next
            ' Appends, never resets; callers must clear formerror before a new batch of checks.
            formerror += errstr
        End Sub

        Public Function checkchr(ByVal strin As String, ByVal fchrname As String) As String
            Dim chrcheck As Integer = 0, checkchrstr As String
            ' Each test uses CompareMethod.Binary, so matching is case-sensitive, and any single
            ' match sets the flag.
            If InStr(strin, StringTable.GetString(24837), CompareMethod.Binary) > 0 Then chrcheck = 1
            If InStr(strin, StringTable.GetString(24840), CompareMethod.Binary) > 0 Then chrcheck = 1
            If InStr(strin, StringTable.GetString(24843), CompareMethod.Binary) > 0 Then chrcheck = 1
            If InStr(strin, StringTable.GetString(24349), CompareMethod.Binary) > 0 Then chrcheck = 1
            If InStr(strin, StringTable.GetString(24846), CompareMethod.Binary) > 0 Then chrcheck = 1
            If InStr(strin, StringTable.GetString(24408), CompareMethod.Binary) > 0 Then chrcheck = 1
            If InStr(strin, Chr(132), CompareMethod.Binary) > 0 Then chrcheck = 1
            If InStr(strin, Chr(147), CompareMethod.Binary) > 0 Then chrcheck = 1
            If InStr(strin, Chr(148), CompareMethod.Binary) > 0 Then chrcheck = 1
            If InStr(strin, StringTable.GetString(9685), CompareMethod.Binary) > 0 Then chrcheck = 1
            If InStr(strin, StringTable.GetString(24849), CompareMethod.Binary) > 0 Then chrcheck = 1
            ' These two strings are the same entries checkForm rejects, but here they are matched
            ' without lowercasing the input.
            If InStr(strin, StringTable.GetString(22148), CompareMethod.Binary) > 0 Then chrcheck = 1
            If InStr(strin, StringTable.GetString(22151), CompareMethod.Binary) > 0 Then chrcheck = 1
            If InStr(strin, StringTable.GetString(20468), CompareMethod.Binary) > 0 Then chrcheck = 1
            If chrcheck = 1 Then
                ' Unlike checkForm, this message has no fallback text when geterrtext returns an
                ' empty string.
                checkchrstr = StringTable.GetString(24324) & fchrname & StringTable.GetString(25186) & geterrtext(StringTable.GetString(25116))
            Else
                checkchrstr = ""
            End If
            ' Returns an empty string when nothing matched; formerror is not touched, so the
            ' caller decides where the message goes.
            checkchr = checkchrstr
        End Function


    End Class

End Namespace
