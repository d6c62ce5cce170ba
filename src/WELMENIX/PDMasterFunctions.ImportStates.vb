' Seeds and updates the country and US state lookup tables from built-in "Name; Code" lists.
' Before choosing a mode, it looks up the id of country code US and state code AL, using 0 when no
' row exists. Mode 0 runs a stored statement, then inserts every country and every state with
' display order 0 and those ids in the tax column. Mode 1 inserts nothing and instead sets tax on
' existing rows whose code matches a list entry, then runs another stored statement. Each read is
' closed before the next one opens, and every outcome is reported by appending to formerror.
Imports System
Imports System.Collections
Imports System.Drawing.Imaging
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.HttpServerUtility
Imports System.Web.mail
Imports System.Configuration
Imports Microsoft.VisualBasic
Imports Decrypt
Imports App.Resources

Namespace WELMENIX
Partial Public Class PDMasterFunctions
	Inherits System.Web.UI.Page
'DEPENDENCY: system.configuration

    Sub importstates(ByVal imptype As String)
        ' The demo check returns before any database work and appends its message rather than
        ' replacing earlier ones.
        If demomode = "YES" Then
            formerror &= "This function is unavailable in Demo mode."
            Exit Sub
        End If

        'items to import
        Dim i, id1, item1 As Integer
        ' Every entry, including the two string-table ones below, must contain the exact separator
        ' "; ", because a later Split reads element 1 and an entry without it has no second
        ' element.
        Dim stateitms = New ArrayList
        ' ArrayList.Add returns the zero-based index of the new item, so id1 is 0 and item1 is 1.
        id1 = stateitms.Add("Alabama; AL")
        item1 = stateitms.Add("Alaska; AK")
        stateitms.Add("American Samoa; AS")
        stateitms.Add("Arizona; AZ")
        stateitms.Add("Arkansas; AR") '5
        stateitms.Add("California; CA")
        stateitms.Add("Colorado; CO")
        stateitms.Add("Connecticut; CT")
        stateitms.Add("Delaware; DE")
        stateitms.Add("District of Columbia; DC") '10
        stateitms.Add("Florida; FL")
        stateitms.Add(StringTable.GetString(34120))
        stateitms.Add(StringTable.GetString(34137))

        ' Codes repeat across the two lists; for example, "AL" is Albania here and Alabama in the
        ' state list. Matching by code stays correct only because each list is written to its own
        ' table.
        Dim countries = New ArrayList
        countries.Add("Afghanistan; AF")
        countries.Add("Aland Islands; AX")
        countries.Add("Albania; AL")
        countries.Add("Algeria; DZ")
        countries.Add("American Samoa; AS") '5
        countries.Add("Andorra; AD")
        countries.Add("Angola; AO")
        countries.Add("Anguilla; AI")
        countries.Add("Antarctica; AQ")
        countries.Add("Antigua and Barbuda; AG")
        countries.Add("Argentina; AR")
        countries.Add("Armenia; AM")
        countries.Add("Aruba; AW")
        countries.Add("Australia; AU")
        countries.Add("Austria; AT")
        countries.Add("Azerbaijan; AZ")
        countries.Add("Bahamas; BS")
        countries.Add("Bahrain; BH")
        countries.Add("Bangladesh; BD")
        countries.Add("Barbados; BB") '20
        countries.Add("Belarus; BY")
        countries.Add("Belgium; BE")
        countries.Add("Belize; BZ")
        countries.Add("Benin; BJ")
        countries.Add("Bermuda; BM")
        countries.Add("Bhutan; BT")
        countries.Add("Bolivia; BO")
        countries.Add("Bosnia and Herzegovina; BA")
        countries.Add("Botswana; BW")
        countries.Add("Bouvet Island; BV") '30
        countries.Add("Brazil; BR")
        countries.Add("British Indian Ocean Territory; IO")
        countries.Add("Brunei Darussalam; BN")
        countries.Add("Bulgaria; BG")
        countries.Add("Burkina Faso; BF") '35
        countries.Add("Burundi; BI")
        countries.Add("Cambodia; KH")
        countries.Add("Cameroon; CM")
        countries.Add("Canada; CA")
        countries.Add("Cape Verde; CV") '40
        countries.Add("Cayman Islands; KY")
        countries.Add("Central African Republic; CF")
        countries.Add("Chad; TD")
        countries.Add("Chile; CL")
        countries.Add("China; CN") '45
        countries.Add("Christmas Island; CX")
        countries.Add("Cocos (Keeling) Islands; CC")
        countries.Add("Colombia; CO")
        countries.Add("Comoros; KM")
        countries.Add("Congo, Democratic Republic of the; CD") '50
        countries.Add("Congo, Republic of; CG")
        countries.Add("Cook Islands; CK")

        Dim cntrid, stateid As Integer
        Dim itmarr As Array
        Dim itmname, itmcode As String

        'get countryid if exists
        OpenDataReader("select id from country where code='US'") 'set this to your countryid
        ' The member named by the string-table entry is read from ReadDataItem by late binding,
        ' and a true result means the query returned a row.
        If CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
            cntrid = ReadDataN("id")
        Else
            cntrid = 0
        End If
        CloseData()

        'get defualt stateid if exists
        OpenDataReader("select id from state where code='AL'") 'set this to your stateid
        If CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
            stateid = ReadDataN("id")
        Else
            stateid = 0
        End If
        CloseData()

        ' imptype is compared numerically, so "0" selects insert mode, "1" selects update mode,
        ' and any other number does nothing.
        If imptype = 0 Then
            ' A stored statement from the string table runs once before the inserts begin.
            sqlexecute(StringTable.GetString(35590))
            For i = 0 To countries.Count - 1
                itmarr = Split(countries(i), "; ")
                itmname = itmarr(0)
                itmcode = itmarr(1)
                ' Each row gets its own writer, fields and save, so every list entry becomes one
                ' inserted row.
                OpenDataWriter("country")
                AddData("name", itmname, StringTable.GetString(24288))
                AddData("code", itmcode, StringTable.GetString(24288))
                AddData("display_order", 0, StringTable.GetString(2182))
                ' Every new country takes the US id found earlier; for example, if US had id 5,
                ' each inserted country gets tax 5. If no US row existed, the value is 0.
                AddData("tax", cntrid, StringTable.GetString(2182))
                SaveData()
            Next
            For i = 0 To stateitms.Count - 1
                itmarr = Split(stateitms(i), "; ")
                itmname = itmarr(0)
                itmcode = itmarr(1)
                OpenDataWriter("state")
                AddData("name", itmname, StringTable.GetString(24288))
                AddData("code", itmcode, StringTable.GetString(24288))
                AddData("display_order", 0, StringTable.GetString(2182))
                ' States follow the same pattern, using the AL state id looked up earlier.
                AddData("tax", stateid, StringTable.GetString(2182))
                Dim savenew As String = SaveData()
            Next
            formerror &= "<br />countries imported."
        End If
        If imptype = 1 Then
            ' Update mode changes only rows already present, and a code with no matching row
            ' changes nothing.
            For i = 0 To countries.Count - 1
                itmarr = Split(countries(i), "; ")
                itmname = itmarr(0)
                itmcode = itmarr(1)
                ' The UPDATE hits every row with this code.
                sqlexecute("update country set tax=" & cntrid & " where code='" & itmcode & "'")
            Next
            For i = 0 To stateitms.Count - 1
                itmarr = Split(stateitms(i), "; ")
                itmname = itmarr(0)
                itmcode = itmarr(1)
                sqlexecute("update state set tax=" & stateid & " where code='" & itmcode & "'")
            Next
            ' A second stored statement runs after all the per-code updates.
            sqlexecute(StringTable.GetString(35866))
            formerror &= "<br />Any 0% or null tax has been set to US/Alabama."
        End If

    End Sub


End Class
End Namespace
