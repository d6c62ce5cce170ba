' Checks and resets the site's database setup state, and edits outgoing page HTML.
' PDMasterFunctions.dorecryptcleanup reads the recrypt and test flags from the setup table,
' reports their previous values in formerror, then clears them. testdb checks the connection,
' write access, a legacy table and the schema described in Resources/dbschema.xml, and builds a
' status code string as it goes. Both methods share page state such as formerror, dbtype,
' dbtestcodes and the open reader. PDResponseFilter wraps the response stream and inserts given
' markup into the HTML as it is written.
Imports WELMENIX
Imports PayPal.Payments.Common.Utility
Imports PayPal.Payments.DataObjects
Imports PayPal.Payments.Transactions
Imports System.Data.SqlClient
Imports System.IO.File
Imports System.Security
Imports System.Security.Cryptography
Imports System.Web
Imports System.Web.Caching
Imports System.Web.HttpUtility
Imports System.Web.Mail
Imports System.Web.UI.WebControls.ListItem
Imports System.Web.UI.WebControls.Table


Namespace WELMENIX
Partial Public Class PDMasterFunctions : Inherits System.Web.UI.Page


  ''' <summary>
  ''' Reads the current flag values, stores a readable summary of them in formerror, then writes
  ''' zero or empty values back so the recrypt and test state starts clean.
  ''' </summary>
  Public Sub dorecryptcleanup()
    Dim enabled As Integer
    Dim recryptmode As Integer
    Dim adminlogin As Integer
    Dim testcodes As Integer
    Dim recryptstep As Integer
    Dim authnetloginid As String
    Dim saveresult As String
    OpenSetupDataReader("setuptable", "*")
    enabled = ReadDataN("recryptenabled")
    recryptmode = ReadDataN("recryptmode")
    adminlogin = ReadDataN("adminlogin")
    testcodes = ReadDataN("dbtestcodes")
    recryptstep = ReadDataN("recryptstep")
    authnetloginid = ReadData("authnetloginid")
    ' The reader is closed before the writer is opened on the same table, so the read and the
    ' write use separate passes over the setup row.
    CloseData()
    formerror = ""
    formerror = formerror & "enabled=" & enabled & "<br>"
    formerror = formerror & "recryptstep=" & recryptstep & "<br>"
    formerror = formerror & "recryptmode=" & recryptmode & "<br>"
    formerror = formerror & "adminlogin=" & adminlogin & "<br>"
    formerror = formerror & "dbtestcodes=" & testcodes & "<br>"
    formerror = formerror & ""
    ' Resets the login id to empty and each numeric flag to 0, whatever values were read above.
    OpenSetupDataWriter("setuptable", "*")
    AddData("authnetloginid", "", "text")
    AddData("recryptenabled", 0, "number")
    AddData("recryptmode", 0, "number")
    AddData("adminlogin", 0, "number")
    AddData("dbtestcodes", 0, "number")
    AddData("recryptstep", 0, "number")
    saveresult = SaveData()
  End Sub


  ''' <summary>
  ''' Returns a string of two-letter status codes that grows as each check runs. For example, a
  ''' working database with no legacy table gives "xxyyyyok". It returns an empty string in demo
  ''' mode.
  ''' </summary>
  Public Function testdb() As String
    Dim success As String
    Dim dbok As String
    Dim dbdataok As String
    Dim setuptable As String
    Dim dbaccounttype As String
    Dim dataerror As String
    ' Demo mode stops here before any database access, and it also drops adminlevel to 0.
    If demomode = "YES" Then
      adminlevel = 0
      formerror = "You cannot save changes while in demo mode"
      Return ""
    End If
    dbok = ""
    dbdataok = ""
    dbaccounttype = ""
    Dim legacytable As String = ""
    ' Every run starts the code string with "xx", so checks that fail early still leave a
    ' non-empty result.
    dbtestcodes = "xx"
    dataerror = ""
    'Set SQL
    If dbtype = "sqlserver" Then
      setuptable = "pdsetuptable"
    ElseIf dbtype = "sqloledb" Then
      setuptable = "pdsetuptable"
    Else
      setuptable = "setuptable"
    End If
    'Test database connection
    Try
      OpenDataReadernotry("Select * from " & setuptable)
      dbok = "Y"
      dbtestcodes = dbtestcodes & "yy"

    Catch ex As Exception
      dbok = "N"
      dbtestcodes = dbtestcodes & "n1"
      formerror = formerror & "The database connection settings on your web server are not correct.<br>" & ex.Message
      ' Clearing the server error lets the page keep going after a failed check, so the remaining
      ' checks still run and report their own codes.
      HttpContext.Current.Server.ClearError()

    End Try
    'Set PD version for database schema functions
    pdver = 0
    If dbok = "Y" Then
      ' A connection that opens but returns no setup row is reported as a driver problem, with
      ' code "n3".
      If ReadDataItem.Read Then
        Dim dbschemaver As Integer
        Dim dbtypever As Integer
        dbschemaver = ReadDataNnotry("dbschemaver")
        dbtypever = ReadDataNnotry("accounttype")
        CloseData()
        Try
          ' Writes the values it just read back into the table unchanged. This checks write access
          ' and that both columns exist, without changing any data.
          sqlexecutenotry("UPDATE " & setuptable & " SET dbschemaver=" & FormatSqlText(dbschemaver) & ", accounttype=" & dbtypever)
          dbdataok = "Y"
          dbtestcodes = dbtestcodes & "yy"
        Catch ex As Exception
          dbdataok = "N"
          dbtestcodes = dbtestcodes & "n2"
          formerror = formerror & "The database schema version or database type data not available;<br>"
          formerror = formerror & ex.Message
          HttpContext.Current.Server.ClearError()

        End Try
      Else
        CloseData()
        dbtestcodes = dbtestcodes & "n3"
        formerror = "The required database driver is not available on your web server. "
      End If
    End If
    'Test sql database connection with a query
    Try
      ' The value of success decides whether "ok" is appended at the end. Its failure adds no code
      ' of its own.
      sqlexecutenotry("SELECT TOP 1 adminlogin FROM " & setuptable)
      success = "Y"
    Catch ex As Exception
      success = "N"
      HttpContext.Current.Server.ClearError()

    End Try
    If dbok = "Y" And dbdataok = "Y" Then
      Try
        sqlexecutenotry("SELECT TOP 1 * FROM setuptableold")
        legacytable = "Y"
      Catch ex As Exception
        legacytable = "N"
        HttpContext.Current.Server.ClearError()
      End Try
      If legacytable = "Y" Then
        OpenDataReadernotry("SELECT TOP 1 * FROM setuptableold")
        If Not ReadDataItem.Read Then
          legacytable = "N"
        End If
        CloseData()
      End If
    End If
    If success = "Y" Then
      dbtestcodes = dbtestcodes & "ok"
    End If
    If legacytable = "Y" Then
      dbtestcodes = dbtestcodes & "lg"
      formerror = formerror & "An older setup table was found in your database.<br>"
    End If
    If dbok = "Y" And dbdataok = "Y" Then
      Dim i As Integer
      Dim x As Integer
      Dim tablename As New ArrayList
      Dim altertable As New ArrayList
      Dim altertext As String
      Dim tablefieldname As New ArrayList
      Dim alterfield As New ArrayList
      Dim xmlfilelocation As String
      Dim xmlfileval = HttpContext.Current.Server.MapPath("Resources/dbschema.xml")
      'XML parsing
      Dim xmlNodeList As System.Xml.XmlNodeList
      Dim xmlDoc As System.Xml.XmlDocument
      Dim xmlNode As System.Xml.XmlNode
      Dim xmlNode2 As System.Xml.XmlNode
      Dim xmlNode3 As System.Xml.XmlNode
      xmlfilelocation = "Y"
      Try
        xmlDoc = New System.Xml.XmlDocument()
        xmlDoc.Load(xmlfileval)
        xmlNodeList = xmlDoc.DocumentElement.ChildNodes
        For Each xmlNode In xmlNodeList
          ' dbschemaver is overwritten for each top-level node, so the version of the last node in
          ' the file is the one kept.
          dbschemaver = xmlNode.Attributes("version").Value & ""
          For Each xmlNode2 In xmlNode.ChildNodes
            ' Second-level nodes are table names and third-level nodes are their fields. A table
            ' listed under several versions is added once per listing, and each of its queries
            ' gathers the fields from all of its listings.
            Dim dummy As Integer = tablename.Add(xmlNode2.Name)
            For Each xmlNode3 In xmlNode2.ChildNodes
              Dim dummy2 As Integer = altertable.Add(xmlNode2.Name)
              Dim dummy3 As Integer = alterfield.Add(xmlNode3.Name)
            Next
          Next
        Next
        For i = 0 To tablename.Count - 1
          altertext = "SELECT "
          For x = 0 To altertable.Count - 1
            If (tablename(i) = altertable(x)) Then
              altertext = altertext & alterfield(x) & ", "
            End If
          Next
          ' Removes the trailing ", ", so table orders with fields id and total gives "SELECT id,
          ' total FROM orders".
          altertext = Left(altertext, Len(altertext) - 2) & " FROM " & tablename(i)
          Dim dummy5 As Integer = tablefieldname.Add(altertext)
        Next
      Catch xmlerror As Exception
        formerror = formerror & "Error reading DB Schema xml, error returned=" & xmlerror.Message
        dbtestcodes = dbtestcodes & "err1"
        xmlfilelocation = "N"
      End Try
      'END OF XML Parsing'
      For i = 0 To tablefieldname.Count - 1
        Try
          sqlexecutenotry(tablefieldname(i))
        Catch
          dataerror = "Y"
        End Try
        If dataerror = "Y" Then
          dbtestcodes = dbtestcodes & "err2"
          formerror = formerror & "Your database schema is out of date.	Please login to the secure administration area to correct this.<br>"
          formerror = formerror & "at the third 'Database' tab under 'Setup'.</B><BR><BR>"
          Return dbtestcodes
        End If
      Next
    End If
    ' The cookie is only written on paths that reach this point, not on the demo-mode return or
    ' the early schema return.
    saveCookie("dbtestcodes", dbtestcodes, 0)
    Return dbtestcodes

  End Function 'end test db


End Class
'=====================================================
' PDResponseFilter adds the HTML to the stream
'=====================================================
Public Class PDResponseFilter : Inherits System.IO.MemoryStream


  ''' <summary>
  ''' This is the real output stream. Everything passed to Write goes here, and the MemoryStream
  ''' base buffer itself receives nothing.
  ''' </summary>
  Private _responseStream As System.IO.Stream = Nothing

  Private _creditMarkup As String = ""

  ''' <summary>
  ''' Despite its name, this field holds the headhtml argument and is inserted before the opening
  ''' head tag.
  ''' </summary>
  Private _creditFooterMarkup As String = ""

  Public MasterFunctions As New PDMasterFunctions

  Public Sub New(ByVal output As IO.Stream, ByVal bodyhtml As String, ByVal headhtml As String)


    _responseStream = output

    _creditMarkup = bodyhtml

    _creditFooterMarkup = headhtml

  End Sub 'end pd response filter constructor

  ''' <summary>
  ''' Decodes each chunk as UTF-8, adds _creditMarkup before a closing form and body pair, adds
  ''' _creditFooterMarkup before an opening head tag, then re-encodes the result. Only the exact
  ''' upper, title and lower case spellings shown are matched, with no space between the tags.
  ''' </summary>
  Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)


    Dim strBuffer As String = System.Text.Encoding.UTF8.GetString(buffer, offset, count)
    strBuffer = Microsoft.VisualBasic.Strings.Replace(strBuffer, "</FORM></BODY>", _creditMarkup & "</FORM></BODY>")
    strBuffer = Microsoft.VisualBasic.Strings.Replace(strBuffer, "</Form></Body>", _creditMarkup & "</Form></Body>")
    strBuffer = Microsoft.VisualBasic.Strings.Replace(strBuffer, "</form></body>", _creditMarkup & "</form></body>")
    strBuffer = Microsoft.VisualBasic.Strings.Replace(strBuffer, "<head>", _creditFooterMarkup & "<head>")
    strBuffer = Microsoft.VisualBasic.Strings.Replace(strBuffer, "<HEAD>", _creditFooterMarkup & "<HEAD>")
    strBuffer = Microsoft.VisualBasic.Strings.Replace(strBuffer, "<Head>", _creditFooterMarkup & "<Head>")
    ' The byte count is taken from the edited string, so the inserted markup is included in what
    ' is written.
    Me._responseStream.Write(System.Text.Encoding.UTF8.GetBytes(strBuffer), 0, System.Text.Encoding.UTF8.GetByteCount(strBuffer))


  End Sub

End Class 'end pd response stream


End Namespace
