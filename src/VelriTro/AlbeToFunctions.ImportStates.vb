' Seeds or refreshes the shop's region table from two hard-coded lists of "NAME,CODE" pairs: one
' of countries and one of U.S. states and territories. importstates first counts placeholder rows
' coded 'XX' in _shop_country and _shop_state. Then, depending on imptype, it either empties and
' repopulates _shop_country through the OpenDataWriter, AddData, SaveData sequence, or rewrites
' the noID column of existing rows by shortcode. Outcomes and refusals are reported by appending
' text to formerror rather than through a return value.
Imports System
Imports System.Web
Imports System.Web.Mail
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Web.UI.WebControls
Imports System.Collections
Imports System.Data.SqlClient
Imports System.Math
Imports System.Security.Cryptography
Imports System.Web.UI



Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page


#Region "States"

    ''' <summary>
    ''' imptype is compared against numbers, so "0" rebuilds the table and "1" only updates noID.
    ''' Any other numeric value runs neither branch but still performs the two count queries.
    ''' </summary>
    Sub importstates(ByVal imptype As String)
        ' In demo mode nothing is read or written; only the message is appended.
        If demomode = "YES" Then
            formerror = formerror + "not available in demomode"
            Exit Sub
        End If

        ' Each entry is split on the comma into name and code, so a name containing a comma would
        ' push part of itself into the code field.
        Dim countries As New ArrayList
        countries.Add("IRELAND,IE")
        countries.Add("THE NETHERLANDS,NL")
        countries.Add("GERMANY,DE")
        Dim cy_US As Integer = countries.Add("UNITED STATES,US")
        Dim cy_GB As Integer = countries.Add("GREAT BRITAIN,GB")
        countries.Add("FRANCE,FR")
        Dim cy_CA As Integer = countries.Add("CANADA,CA")
        Dim cy_IT As Integer = countries.Add("ITALY,IT")
        Dim cy_ES As Integer = countries.Add("SPAIN,ES")
        countries.Add("NORWAY,NO")
        countries.Add("POLAND,PL")
        countries.Add("TURKEY,TR")
        countries.Add("AUSTRALIA,AU")

        ' The state entries are written into the same _shop_country table as the countries. The
        ' two lists differ only in which placeholder count each stores in noID.
        Dim states As New ArrayList
        states.Add("ALABAMA,AL")
        states.Add("ALASKA,AK")
        Dim st_AZ As Integer = states.Add("ARIZONA,AZ")
        Dim st_AR As Integer = states.Add("ARKANSAS,AR")
        Dim st_CA As Integer = states.Add("CALIFORNIA,CA")
        Dim st_CO As Integer = states.Add("COLORADO,CO")
        Dim st_CT As Integer = states.Add("CONNECTICUT,CT")
        Dim st_DE As Integer = states.Add("DELAWARE,DE")
        Dim st_DC As Integer = states.Add("DISTRICT OF COLUMBIA,DC")
        Dim st_FL As Integer = states.Add("FLORIDA,FL")
        Dim st_GA As Integer = states.Add("GEORGIA,GA")
        states.Add("HAWAII,HI")
        Dim st_ID As Integer = states.Add("IDAHO,ID")
        states.Add("ILLINOIS,IL")
        Dim st_IN As Integer = states.Add("INDIANA,IN")
        Dim st_IA As Integer = states.Add("IOWA,IA")
        Dim st_KS As Integer = states.Add("KANSAS,KS")
        Dim st_KY As Integer = states.Add("KENTUCKY,KY")
        Dim st_LA As Integer = states.Add("LOUISIANA,LA")
        states.Add("MAINE,ME")
        Dim st_MD As Integer = states.Add("MARYLAND,MD")
        Dim st_MA As Integer = states.Add("MASSACHUSETTS,MA")
        Dim st_MI As Integer = states.Add("MICHIGAN,MI")
        Dim st_MN As Integer = states.Add("MINNESOTA,MN")
        Dim st_MS As Integer = states.Add("MISSISSIPPI,MS")
        Dim st_MO As Integer = states.Add("MISSOURI,MO")
        Dim st_MT As Integer = states.Add("MONTANA,MT")
        Dim st_NE As Integer = states.Add("NEBRASKA,NE")
        Dim st_NV As Integer = states.Add("NEVADA,NV")
        Dim st_NH As Integer = states.Add("NEW HAMPSHIRE,NH")
        Dim st_NJ As Integer = states.Add("NEW JERSEY,NJ")
        Dim st_NM As Integer = states.Add("NEW MEXICO,NM")
        Dim st_NY As Integer = states.Add("NEW YORK,NY")
        Dim st_NC As Integer = states.Add("NORTH CAROLINA,NC")
        Dim st_ND As Integer = states.Add("NORTH DAKOTA,ND")
        Dim st_OH As Integer = states.Add("OHIO,OH")
        Dim st_OK As Integer = states.Add("OKLAHOMA,OK")
        Dim st_OR As Integer = states.Add("OREGON,OR")
        Dim st_PA As Integer = states.Add("PENNSYLVANIA,PA")
        states.Add("PUERTO RICO,PR")
        Dim st_RI As Integer = states.Add("RHODE ISLAND,RI")
        Dim st_SC As Integer = states.Add("SOUTH CAROLINA,SC")
        Dim st_SD As Integer = states.Add("SOUTH DAKOTA,SD")
        Dim st_TN As Integer = states.Add("TENNESSEE,TN")
        Dim st_TX As Integer = states.Add("TEXAS,TX")
        Dim st_UT As Integer = states.Add("UTAH,UT")
        Dim st_VT As Integer = states.Add("VERMONT,VT")
        Dim st_VA As Integer = states.Add("VIRGINIA,VA")
        Dim st_WA As Integer = states.Add("WASHINGTON,WA")
        states.Add("WEST VIRGINIA,WV")
        Dim st_WI As Integer = states.Add("WISCONSIN,WI")
        states.Add("WYOMING,WY")

        Dim c As Integer

        ' This count is taken before the delete below, so in mode 0 it reflects the table as it
        ' was before being emptied. If no row matches, C1 is 0.
        OpenDataReader("select count(id) as C1 from _shop_country where code='XX'")
        Dim c_noID As Integer
        If ReadDataItem.Read Then
            c_noID = ReadDataN("C1")
        End If
        CloseData()

        ' Same count against _shop_state, which this method only reads and never writes.
        OpenDataReader("select count(id) as C1 from _shop_state where code='XX'")
        Dim s_noID As Integer
        If ReadDataItem.Read Then
            s_noID = ReadDataN("C1")
        End If
        CloseData()

        If imptype = 0 Then
            ' Every existing row is removed first, so the inserts that follow define the table's
            ' entire content afterwards.
            sqlexecute("delete from _shop_country")

            ' For example, "TEXAS,TX" splits into lx(0)="TEXAS" and lx(1)="TX", giving a row with
            ' shortcode TX, name TEXAS, sort 0, and noID equal to the _shop_country placeholder
            ' count.
            For c = 0 To states.Count - 1
                Dim lx() As String = Split(states(c), ",")
                Dim s As String = lx(1)
                Dim x As String = lx(0)

                ' A writer is opened fresh for each row, its fields are added, and SaveData is
                ' called before the next OpenDataWriter.
                OpenDataWriter("_shop_country")

                AddData("shortcode", s, "str")
                AddData("name", x, "str")
                AddData("sort", 0, "n")
                AddData("noID", c_noID, "n")

                Dim a As String = SaveData()
            Next c

            For c = 0 To countries.Count - 1
                Dim lx() As String = Split(countries(c), ",")
                Dim s As String = lx(1)
                Dim x As String = lx(0)

                OpenDataWriter("_shop_country")

                AddData("shortcode", s, "str")
                AddData("name", x, "str")
                AddData("sort", 0, "n")
                ' Country rows take the _shop_state placeholder count as noID, the mirror image of
                ' the state rows above.
                AddData("noID", s_noID, "n")

                Dim a As String = SaveData()
            Next c
            formerror = formerror + "import completed, take a look in the countries list"
        End If

        If imptype = 1 Then
            For c = 0 To states.Count - 1
                Dim lx() As String = Split(states(c), ",")
                Dim s As String = lx(1)
                Dim x As String = lx(0)
                ' Single quotes are doubled so the code forms a valid SQL string literal. Because
                ' matching is by shortcode, a code shared by a state and a country, such as CA for
                ' California and Canada, ends up with the value from whichever loop runs last,
                ' here the country one.
                sqlexecute("update _shop_country set noID = " & c_noID & " where shortcode = '" & Replace(s, "'", "''") & "'")
            Next c

            For c = 0 To countries.Count - 1
                Dim lx() As String = Split(countries(c), ",")
                Dim s As String = lx(1)
                Dim x As String = lx(0)
                sqlexecute("update _shop_country set noID = " & s_noID & " where shortcode = '" & Replace(s, "'", "''") & "'")
            Next c

            ' This applies to every row, listed or not: any noID of 2, including one just set from
            ' a count of 2, becomes 1.
            sqlexecute("update _shop_country set noID = 1 where noID = 2")
            formerror = formerror + "start amounts, update to original values"
        End If

    End Sub


#End Region

End Class
End Namespace
