' Loads and holds the configuration and shared state for the shop and admin pages, most of it as
' public fields that other members of the class read and write. getdbvars reads web.config
' settings into these fields and passes each folder setting through fixfolderpaths with a default
' path. It also sets a credit-filter flag when the request URL contains any of several fragments,
' and picks an XML database when dbxml or sqldb is set, calling showError if the database settings
' are incomplete. LoadAlbeToMaster and LoadPDadminMaster each set one field before calling
' LoadPDMaster, so that call sees the new value.
Imports System.IO
Imports System.Xml
Imports System.Data.OleDb
Imports Odbc = System.Data.Odbc
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Namespace WELMENIX
Partial Public Class PDMasterFunctions
    Inherits System.Web.UI.Page
    Public dbtype As String
    Public dbstring As String
    Public dbstringtype As String
    Public formerror As String
    Public formaterror As String
    Public trialmessage As String
    Public crypttype As String
    Public passtype As String
    Public adminerrors As Integer
    Public other_encvalue As String
    Public password_hashvalue As String
    Public password_saltvalue As String
    Public password_desvalue As String
    Public other_desvalue As String
    Public pditemlimit As Integer
    Public pdmaxitemid As Integer
    Public pdcatlimit As Integer
    Public pdmaxcatid As Integer
    Public pdcustlimit As Integer
    Public pdmaxcustid As Integer
    Public pdverlimits As String
    Private _baseUrl As String
    Private _cryptKeySecondary As String
    Private _cryptIvPrimary As String
    Private _cryptIvSecondary As String
    Private _hashSalt As String
    Private ShopKey As String
    Private _shopSecret As String
    Private _secureShopUrl As String
    Public shopurlsame As String
    Private _currentMode As String

    ''' <summary>
    ''' Returns _currentMode. The private setter has an empty body, so assigning lictype leaves the
    ''' returned value unchanged.
    ''' </summary>
    Public Property lictype() As String
        Get
            Return _currentMode
        End Get
        Private Set(ByVal value As String)

        End Set
    End Property
    Private _activationStatus As String

    ''' <summary>
    ''' Returns _activationStatus. As with lictype, the empty private setter means an assignment
    ''' does not change what is read back.
    ''' </summary>
    Public Property shopactivated() As String
        Get
            Return _activationStatus
        End Get
        Private Set(ByVal value As String)

        End Set
    End Property
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so it can be concatenated or tested with Len
    ''' before anything assigns it.
    ''' </summary>
    Public notreadymessage As String = ""
    Public demomode As String

    Public pdshopneedsactivation As String
    Public activatemessage As String
    Public pdvpath As String
    Public pdshopvpath As String
    Public pdimgurl As String
    Public pdimagesurl As String
    Public highgalcode As String


    Public pdshophiddencredits As String
    Public pdshopcredithtml As String
    Public pdshopcreditimagehtml As String
    Public pdadmincredithtml As String
    Public pdadmincreditimagehtml As String
    Private ExpdateReplacement As String
    Private TransnumReplacement As String
    Private AcctnumReplacement As String
    Public pdadminfolder As String
    Public pdimportfolder As String
    Public pdexportfolder As String
    Public pdshopfolder As String
    Public pdmobilefolder As String
    Public pdimagesfolder As String
    Public pddownloadsfolder As String
    Public dbcryptxml As String
    Public pdsecurepage As Integer
    ''' <summary>
    ''' getdbvars sets this to True when the request URL matches one of its fragments. No shown code
    ''' sets it back to False.
    ''' </summary>
    Private _creditFilterApplied As Boolean
    ''' <summary>
    ''' Both markup fields start empty, so reading them before anything fills them gives "" rather
    ''' than Nothing.
    ''' </summary>
    Private _creditMarkup As String = ""
    Private _creditFooterMarkup As String = ""
    Public adminlevel As Integer
    Public skipcurrfmt As String
    Public skipnumfmt As String
    Public skipdatefmt As String
    Public needsdbtransform As String
    Public dbtestcodes As String
    Public newpdshopinstall As String
    Public dateplaces1 As String
    Public dateplaces2 As String
    Public datesep1 As String
    Public datesep2 As String
    Public numsep1 As String
    Public numdec1 As String
    Public numdec2 As String
    Public fixnuminsql As String
    Public cursym1 As String
    Public cursym2 As String
    Public cursep1 As String
    Public curdec1 As String
    Public curdec2 As String
    Public LangXmlBuilder As System.Text.StringBuilder
    Public dbconn As System.Data.Odbc.OdbcConnection
    Public dbconn2 As System.Data.OleDb.OleDbConnection
    Public dbconn3 As System.Data.SqlClient.SqlConnection
    Public rscom As System.Data.Odbc.OdbcCommand
    Public rscom2 As System.Data.OleDb.OleDbCommand
    Public rscom3 As System.Data.SqlClient.SqlCommand
    Public ReadDataItem As Object
    ''' <summary>
    ''' These five lists are created with the page object, so callers can Add to them without a
    ''' Nothing check.
    ''' </summary>
    Public rsfields As New ArrayList
    Public rsvalues As New ArrayList
    Public AddDatafields As New ArrayList
    Public AddDatavalues As New ArrayList
    Public AddDatatypes As New ArrayList
    Public sql As String
    Public rstable As String
    Public AddDatatable As String
    Public rswhere As String
    Public dbDoc1 As System.Xml.XmlDocument
    Public dbDoc2 As System.Xml.XmlDocument

    Public setupxml As String
    Public langxml As String
    Public encryptedxml As String
    Public setupxmldoc As System.Xml.XmlDocument
    Public setupxmlnode As System.Xml.XmlNode
    Public setupxmlNodes As System.Xml.XmlNodeList
    Public readingpdsetup As Integer
    Public writingpdsetup As Integer
    Public writingxmldata As Integer
    Public langxmldoc As System.Xml.XmlDocument
    Public langxmlnode As System.Xml.XmlNode
    Public langxmlNodes As System.Xml.XmlNodeList

    Public pdver As String
    Public pddllver As String
    Public dbschemaver As String
    Public pdshopdebugmode As String
    Public nextpagefunction As String
    Public usetempcryptpass As String
    Public tempcryptpass As String
    Public adminxmldoc As System.Xml.XmlDocument
    Public adminxmlnode As System.Xml.XmlNode
    Public adminxmlNodes As System.Xml.XmlNodeList
    Public Adddatanode As String

    '***********************************************************************************************************************
    Public Sub getdbvars()
        ' These three values are only a first reading. A dbxml or sqldb setting further down
        ' overwrites all three.
        dbstring = getWebConfigSetting("dbstring")
        dbstringtype = getWebConfigSetting("dbstringtype")
        dbtype = getWebConfigSetting("dbtype")
        Dim xmldb As String = getWebConfigSetting("dbxml")
        Dim sqldb As String = getWebConfigSetting("sqldb")
        crypttype = getWebConfigSetting("adminencryption")
        passtype = getWebConfigSetting("adminpasswords")
        pdadminfolder = getWebConfigSetting("pdadminfolder")
        pdimportfolder = getWebConfigSetting("pdimportfolder")
        pdexportfolder = getWebConfigSetting("pdexportfolder")
        pdshopfolder = getWebConfigSetting("pdshopfolder")
        pdmobilefolder = getWebConfigSetting("pdmobilefolder")
        pdimagesfolder = getWebConfigSetting("pdimagesfolder")
        pddownloadsfolder = getWebConfigSetting("pddownloadsfolder")
        dbcryptxml = getWebConfigSetting("dbcryptxml")
        ' Each folder setting goes to fixfolderpaths together with its own default path. The
        ' result replaces the raw setting.
        pdadminfolder = fixfolderpaths(pdadminfolder, "/PDadmin/")
        pdimportfolder = fixfolderpaths(pdimportfolder, "/PDimport/")
        pdexportfolder = fixfolderpaths(pdexportfolder, "/PDexport/")
        pdshopfolder = fixfolderpaths(pdshopfolder, "/shop/")
        pdmobilefolder = fixfolderpaths(pdmobilefolder, "/pdmobile/")
        pdimagesfolder = fixfolderpaths(pdimagesfolder, "/shopimages/")
        pddownloadsfolder = fixfolderpaths(pddownloadsfolder, "/pddownload/")
        ' web.config demomode "YES" turns on demo mode. Any other value leaves demomode
        ' as it was rather than clearing it.
        If getWebConfigSetting("demomode") = "YES" Then
            demomode = "YES"
        End If

        ' The raw request URL from the server variables is the text that each InStr check below
        ' searches.
        Dim svars As String = System.Web.HttpContext.Current.Request.ServerVariables("HTTP_URL")

        ' InStr returns the 1-based position of the fragment, or 0 when it is absent. The checks
        ' are independent, so any single match sets the flag. For example,
        ' "/store/trans.aspx?id=1" matches "trans.aspx" and sets the flag. The match can fall
        ' anywhere in the URL, including the query string.
        If InStr(svars, "/cart/") > 0 Then
            _creditFilterApplied = True
        End If
        If InStr(svars, "/partner/") > 0 Then
            _creditFilterApplied = True
        End If
        If InStr(svars, "/mobile/") > 0 Then
            _creditFilterApplied = True
        End If
        If InStr(svars, "/adminj/") > 0 Then
            _creditFilterApplied = True
        End If
        If InStr(svars, "/adminsets") > 0 Then
            _creditFilterApplied = True
        End If
        If InStr(svars, "default.aspx") > 0 Then
            _creditFilterApplied = True
        End If
        If InStr(svars, "trans.aspx") > 0 Then
            _creditFilterApplied = True
        End If
        If InStr(svars, "recenthtml") > 0 Then
            _creditFilterApplied = True
        End If
        If InStr(svars, "/admin/pglib.asp") > 0 Then
            _creditFilterApplied = True
        End If

        ' dbxml takes precedence over sqldb. Either one forces dbtype to "XML" and dbstringtype to
        ' "APPLICATION", whatever web.config said for those keys. Only dbxml is mapped to a
        ' physical path through Server.MapPath. For example, dbxml "data/db.xml" produces dbstring
        ' "FILE=" followed by the mapped path.
        If Len(xmldb) > 0 Then

            dbstring = "FILE=" & Server.MapPath(xmldb)
            dbstringtype = "APPLICATION"
            dbtype = "XML"

        ElseIf Len(sqldb) > 0 Then

            ' Unlike the dbxml branch, the sqldb value is placed after "FILE=" exactly as
            ' configured, without Server.MapPath.
            dbstring = "FILE=" & sqldb
            dbstringtype = "APPLICATION"
            dbtype = "XML"

        ElseIf CStr(dbstringtype & "") = "" Or CStr(dbtype & "") = "" Or CStr(dbstring & "") = "" Then

            showError(1, "Shop is not Ready (221)", "The database settings are missing or not valid", "web.config ", "")

        End If

    End Sub



    '************************************************************************************************
    Public Sub LoadAlbeToMaster()
        ' adminlevel is set to -1 before LoadPDMaster runs, so anything LoadPDMaster reads from
        ' adminlevel sees -1.
        adminlevel = -1
        LoadPDMaster()
    End Sub
    '************************************************************************************************
    Public Sub LoadPDadminMaster()
        ' adminerrors is set to 1 before the shared LoadPDMaster call, which is the only
        ' difference between this entry point and LoadAlbeToMaster.
        adminerrors = 1
        LoadPDMaster()
    End Sub
End Class
End Namespace
