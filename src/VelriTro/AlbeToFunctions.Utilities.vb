' Holds page-level helpers for the shop. They screen input for quote characters, clear cached
' fragments, redirect after unloading state, and build style and analytics HTML. Several members
' pass calls through to MasterFunctions and then copy its formerror and formaterror text into this
' page's fields so callers can read them. Database helpers share one reader: each OpenDataReader
' or OpenSetupDataReader is paired with CloseData before the next query or sqlexecute runs.
' getimenustyle and getgoogleanalyticshtml both reuse the shared CssBuilder and empty it before
' returning.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.IO
Imports System.Text
Imports System.Web.UI
Imports WELMENIX.PDGeneric
Imports System.Runtime.InteropServices
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Math
Imports WELMENIX
Namespace VelriTro


Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shared across all instances and requests, so getorderno's read-then-update of the counter
    ''' runs one caller at a time within this process.
    ''' </summary>
    Private Shared ReadOnly orderNoLock As New Object


    ' css stylesheet


#Region " Utilities "

    ''' <summary>
    ''' Returns Nothing for DBNull or empty input. Otherwise it returns the input unchanged, calling
    ''' showError first if a single or double quote appears anywhere in it.
    ''' </summary>
    Public Function checksqlT(ByVal strin)
        Dim i As Integer = 0

        If IsDBNull(strin) OrElse strin = "" Then
            checksqlT = Nothing
            Exit Function
        End If

        ' InStr returns a position, and any nonzero position counts as True. The flag i lets
        ' either kind of quote trigger showError exactly once.
        If InStr(strin, "'") Then i = 1
        If InStr(strin, """") Then i = 1

        If i = 1 Then
            showError(0, "attack", "attack", "", "")
        End If

        checksqlT = strin

    End Function

    ''' <summary>
    ''' Skipped in demo mode. Cached entries are overwritten with empty strings rather than removed;
    ''' getimenustyle reads "cacheCSSeditor" back through checkNull.
    ''' </summary>
    Public Sub clearpdshopcache()
        If demomode = "YES" Then Exit Sub
        HttpContext.Current.Cache("cacheFullCustomSec") = ""
        HttpContext.Current.Cache("cacheFCssline") = ""
        HttpContext.Current.Cache("cacheFCssmenuline") = ""
        HttpContext.Current.Cache("cacheCSSeditor") = ""
        HttpContext.Current.Cache("cacheFullAffTop") = ""
        HttpContext.Current.Cache("pdshopdicused") = ""
        HttpContext.Current.Cache("pdshopdic") = ""
    End Sub


    ''' <summary>
    ''' An adminlevel of -1 runs UnLoadAlbeTo and any other value runs UnloadPDadmin, so page state
    ''' is released before Response.Redirect ends the request.
    ''' </summary>
    Public Sub pdRedirect(ByVal strin As String)
        If adminlevel = -1 Then
            UnLoadAlbeTo()
        Else
            UnloadPDadmin()
        End If
        HttpContext.Current.Response.Redirect(strin)
    End Sub

#End Region

#Region " Start - BRATAFEN Passthrough functions"

    ''' <summary>
    ''' formerror is copied after the call so callers see MasterFunctions' message, then caches are
    ''' cleared so fragments are rebuilt on the next request.
    ''' </summary>
    Public Function activatepdshop(ByVal slogin As String, ByVal spass As String) As Boolean
        activatepdshop = MasterFunctions.activatepdshop(slogin, spass)
        formerror = MasterFunctions.formerror
        clearpdshopcache()
    End Function


    Public Sub activatepdshopremotely()
        MasterFunctions.activatepdshopremotely()
        formerror = MasterFunctions.formerror
        clearpdshopcache()
    End Sub


    ''' <summary>
    ''' Maps the virtual path to disk and reads the file. With an empty soldlang the whole file is
    ''' returned. Otherwise it starts from soldlang and appends each file line whose key, meaning
    ''' the text up to and including the first '=', is not found anywhere in soldlang. Example:
    ''' soldlang "a=1" with file lines "a=2" and "b=3" gives "a=1", a line break, then "b=3". A line
    ''' with no '=' has an empty key, which InStr reports as found, so that line is skipped.
    ''' </summary>
    Public Function getlanguagetext(ByVal sfile As String, ByVal soldlang As String) As String

        Dim strfile1 As String = System.Web.HttpContext.Current.Server.MapPath(sfile)
        Dim oReadStream1 As StreamReader = File.OpenText(strfile1)

        Dim strText2 As String

        If soldlang = "" Then
            strText2 = oReadStream1.ReadToEnd
        Else
            strText2 = soldlang
            Do While oReadStream1.Peek() <> -1
                Dim nline As String = oReadStream1.ReadLine
                Dim n1 As Integer = InStr(nline, "=")
                Dim slefttext As String = Left(nline, n1)
                If InStr(soldlang, slefttext) = 0 Then
                    ' Inserts a break only when the text so far does not already end in a line
                    ' feed, so appended lines never run onto the previous one.
                    If Not strText2.EndsWith(vbLf) Then strText2 = strText2 & vbCrLf
                    strText2 = strText2 & nline
                End If
            Loop
        End If

        oReadStream1.Close()
        getlanguagetext = strText2

    End Function


    ''' <summary>
    ''' Format, default data and transform run in that order, and both error strings are copied
    ''' afterwards; demo mode only sets formerror.
    ''' </summary>
    Public Sub dbformat()
        If demomode = "YES" Then
            formerror = "This operation cannot be performed in demo mode"
        Else
            MasterFunctions.dbformat()
            MasterFunctions.dbdefaultdata()
            MasterFunctions.dbtransform()
            formaterror = MasterFunctions.formaterror
            formerror = MasterFunctions.formerror
        End If
    End Sub

    ''' <summary>
    ''' In demo mode MasterFunctions is not called and an empty string is returned with formerror
    ''' set.
    ''' </summary>
    Public Function testdb() As String
        If demomode = "YES" Then
            formerror = "This operation cannot be performed in demo mode"
            Return ""
        End If
        Dim result As String = MasterFunctions.testdb()
        formaterror = MasterFunctions.formaterror
        formerror = MasterFunctions.formerror
        Return result
    End Function


    ''' <summary>
    ''' Backslashes are doubled before apostrophes are escaped; the reverse order would double the
    ''' backslash added for each apostrophe. Example: a'b\ becomes a\'b\\.
    ''' </summary>
    Public Function fixjavavar(ByVal strin As String) As String
        Dim sresult As String
        Dim stext As String = strin
        If IsDBNull(stext) Or stext = "" Then
            fixjavavar = ""
        Else
            sresult = Replace(Replace(strin, "\", "\\"), "'", "\'")
            fixjavavar = sresult
        End If
    End Function


    ''' <summary>
    ''' Returns the stored counter and writes back that value plus one. Example: a stored value of
    ''' 100 returns 100 and stores 101. If no row is read, the counter stays 0, so the function
    ''' returns 0 and stores 1.
    ''' </summary>
    Public Function getorderno() As Integer
        SyncLock orderNoLock

        OpenDataReader("select ordercounter from addresses")
        Dim ffordercounter As Integer

        If ReadDataItem.Read() Then
            ffordercounter = ReadDataN("ordercounter")
        End If

        ' The reader must be closed before sqlexecute issues the update.
        CloseData()
        Dim newp As Integer = ffordercounter + 1
        Dim sqlstring As String

        If MasterFunctions.dbtype = "sqlserver" Then
            sqlstring = "update addresses set ordercounter=" & newp
        Else
            sqlstring = "update addresses set ordercounter=" & newp
        End If

        sqlexecute(sqlstring)
        getorderno = ffordercounter
        End SyncLock

    End Function


    ''' <summary>
    ''' The rate is the setup default plus the first matching country's rate plus the first matching
    ''' state's rate. Example: 5 + 2 + 1.5 = 8.5. A matching state also sets sTaxship from
    ''' addtaxship.
    ''' </summary>
    Public Function gettaxrate(ByVal fstate As String, ByVal fcountry As String) As Double
        OpenSetupDataReader("select setupid,freeshipover,defaulttaxrate from setup", "select settingid from countries")
        Dim ftaxrate As Double = ReadDataN2("defaulttaxrate")
        CloseData()

        OpenDataReader("select countryid,taxrate,freeshipover from countries where countryname='" & FormatSqlText(fcountry) & _
    "' or taxdefaultshipping='" & FormatSqlText(fcountry) & "'")

        If ReadDataItem.Read() Then
            ftaxrate += ReadDataN2("taxrate")
        End If
        CloseData()

        OpenDataReader("select stateid,taxrate,freeshipover,addtaxship from states where statecode='" & FormatSqlText(fstate) & _
    "' or statename='" & FormatSqlText(fstate) & "'")

        If ReadDataItem.Read() Then
            ftaxrate += ReadDataN2("taxrate")
            sTaxship = ReadData("addtaxship")
        End If
        CloseData()

        ' When the shopfreeshipping cookie is numeric and names an order row with
        ' freedeliverymeth=1, the summed rate is replaced by 0.
        Dim ffshop As String = getcookie("shopfreeshipping")
        If IsNumeric(ffshop) Then
            OpenDataReader("select freeshipover from orders where orderid=" & ffshop & " and freedeliverymeth=1")
            If ReadDataItem.Read() Then
                ftaxrate = 0
            End If
            CloseData()
        End If

        gettaxrate = ftaxrate
    End Function

#End Region

#Region " Load CSS Style "

    ''' <summary>
    ''' When pdloadfromcache is "1", the cached block is returned without rebuilding. Otherwise the
    ''' style block is built from pdfont and the icolor fields.
    ''' </summary>
    Public Function getimenustyle() As String
        If pdloadfromcache = "1" Then
            Return checkNull(HttpContext.Current.Cache("cacheCSSeditor"))
        End If

        CssBuilder = New StringBuilder
        CssBuilder.Append("<style>" & vbCrLf)
        CssBuilder.Append("<!--" & vbCrLf)

        CssBuilder.Append(".pdshell{font-family:" & pdfont & "}" & vbCrLf)
        CssBuilder.Append(".pdshell a:link {color:" & icolor1 & "}" & vbCrLf)
        CssBuilder.Append(".pdshell a:visited {color:" & icolor1 & "}" & vbCrLf)
        CssBuilder.Append(".pdshell a:active {color:" & icolor1 & "}" & vbCrLf)
        CssBuilder.Append(".pdshell a:hover {color:" & icolor2 & "}" & vbCrLf)

        CssBuilder.Append(".pdshell .pdshopbut a:link {color:" & icolor1 & "}" & vbCrLf)
        CssBuilder.Append(".pdshell .pdshopbut a:visited {color:" & icolor1 & "}" & vbCrLf)
        CssBuilder.Append(".pdshell .pdshopbut a:active {color:" & icolor1 & "}" & vbCrLf)
        CssBuilder.Append(".pdshell .pdshopbut a:hover {color:" & icolor2 & "}" & vbCrLf)

        CssBuilder.Append(".pdshell .pdadmin .adminmenu{color:" & icolor1 & "}" & vbCrLf)
        CssBuilder.Append(".pdshell .pdadmin .adminmenu a{color:" & icolor1 & "}" & vbCrLf)

        CssBuilder.Append(".pdshell .pdshopmenu{color:" & icolor2 & "; background-color:" & icolor6 & "}" & vbCrLf)
        CssBuilder.Append(".pdshell .pdshopmenu a{color:" & icolor7 & "; }" & vbCrLf)
        CssBuilder.Append(".pdshell .pdshopmenumain{background-color:" & icolor2 & "}" & vbCrLf)
        CssBuilder.Append(".pdshell .pdshopmenumain a{color:" & icolor5 & "; background-color: " & icolor3 & "}" & vbCrLf)
        CssBuilder.Append(".pdshell .pdshopmenumain a:hover{background-color:" & icolor4 & "; }" & vbCrLf)

        CssBuilder.Append(".pdshell .pdshopmenumainitem{color:" & icolor5 & "; background-color:" & icolor3 & "}" & vbCrLf)
        CssBuilder.Append(".pdshell .pdshopmenumaincell a{color:" & icolor5 & "; background-color: " & icolor3 & "}" & vbCrLf)
        CssBuilder.Append(".pdshell .pdshopmenumaincell a:hover{background-color:" & icolor4 & "; }" & vbCrLf)

        CssBuilder.Append(".pdshell .pdshopwelcome{color:" & icolor9 & "}" & vbCrLf)
        CssBuilder.Append(".pdshell .pdshopproducttitle{color:" & icolor10 & "}" & vbCrLf)
        CssBuilder.Append(".pdshell .pdshopproductprice{color:" & icolor6 & "}" & vbCrLf)

        CssBuilder.Append(".pdshell .pdstepper{color:" & icolor2 & "; background-color:" & icolor1 & "}" & vbCrLf)

        CssBuilder.Append(".pdshell .pdstepper a:link{color:" & icolor2 & "}" & vbCrLf)
        CssBuilder.Append(".pdshell .pdstepper a:visited{color:" & icolor2 & "}" & vbCrLf)
        CssBuilder.Append(".pdshell .pdstepper a:hover{color:" & icolor3 & "}" & vbCrLf)
        CssBuilder.Append(".pdshell .pdstepper a:active{color:" & icolor2 & "}" & vbCrLf)

        CssBuilder.Append(".pdshell .ui-widget-header{font-size:8pt; background-color:" & icolor9 & "; color: " & icolor2 & "}" & vbCrLf)
        CssBuilder.Append(".pdshell .price-tag{font-size:8pt; color: " & icolor9 & "}" & vbCrLf)

        CssBuilder.Append(".-->" & vbCrLf)
        CssBuilder.Append("</style>" & vbCrLf)

        ' These replacements act on the finished text, so they only affect placeholder tokens that
        ' arrive inside the appended font and colour values.
        CssBuilder.Replace("pdshopfont", pdfont)
        CssBuilder.Replace("pdshopcolor1", icolor1)
        CssBuilder.Replace("pdshopcolor2", icolor2)
        CssBuilder.Replace("pdshopcolor3", icolor3)
        CssBuilder.Replace("pdshopcolor4", icolor4)
        CssBuilder.Replace("pdshopcolor5", icolor5)
        CssBuilder.Replace("pdshopcolor6", icolor6)

        CssBuilder.Replace("pdshopcolor7", icolor7)
        CssBuilder.Replace("pdshopcolor8", icolor8)
        CssBuilder.Replace("pdshopcolor9", icolor9)
        CssBuilder.Replace("pdshopcolor10", icolor10)

        Dim sb As String = CssBuilder.ToString
        ' Setting Length to 0 empties the shared builder after its text has been copied to sb.
        CssBuilder.Length = 0
        ' The built block is stored for later cache loads only when cacheen is 0.
        If cacheen = 0 Then HttpContext.Current.Cache("cacheCSSeditor") = sb
        Return sb
    End Function

    ''' <summary>
    ''' Returns an empty string unless the analytics feature is ready. Otherwise it emits the async
    ''' Google Analytics ga.js loader for the googleanprof account, picking the ssl or www host from
    ''' the page's protocol.
    ''' </summary>
    Public Function getgoogleanalyticshtml() As String

        If Not (MasterFunctions.isFeatureReady("swunitgoogleanalytics")) Then
            Return ""
        End If

        CssBuilder = New StringBuilder
        CssBuilder.Append("<script type=""text/javascript"">" & vbCrLf & _
            "var _gaq = _gaq || [];" & vbCrLf & _
            "_gaq.push(['_setAccount', '" & googleanprof & "']);" & vbCrLf & _
            "_gaq.push(['_trackPageview']);" & vbCrLf & _
            "(function() {" & vbCrLf & _
            "var ga = document.createElement('script'); ga.type = 'text/javascript'; ga.async = true;" & vbCrLf & _
            "ga.src = ('https:' == document.location.protocol ? 'https://ssl' : 'http://www') + '.google-analytics.com/ga.js';" & vbCrLf & _
            "var s = document.getElementsByTagName('script')[0]; s.parentNode.insertBefore(ga, s);" & vbCrLf & _
            "})();" & vbCrLf & _
            "</script>" & vbCrLf)

        Dim sb As String = CssBuilder.ToString
        CssBuilder.Length = 0
        Return sb
    End Function

#End Region


End Class
End Namespace
