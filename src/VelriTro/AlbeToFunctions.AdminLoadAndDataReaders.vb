' Loads the admin page's state and runs queries through one shared data reader. LoadPDadmin reads
' web.config settings and normalises folder paths, then checks the admin login. It then copies
' store settings from the setup reader into page fields, closes that reader, and builds the shop,
' SSL and image URLs. OpenDataReader may rewrite the query for multi-store admins, then passes it
' to an ODBC, OLE DB or SQL Server command chosen by MasterFunctions.dbstringtype, and the result
' lands in ReadDataItem. Each open overwrites the shared command and ReadDataItem fields, and
' CloseData closes whichever reader is current.
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Security.Cryptography
Imports System.IO.Compression
Imports System.Math
Imports App.Resources
Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page
    Const urlslash As String = "/"
    Const aspemtystring As String = ""
    ''' <summary>
    ''' Both aspdemodtn and aspxtrue hold the same "YES" text, so demo flags and yes/no settings are
    ''' compared against one value.
    ''' </summary>
    Const aspdemodtn As String = "YES"
    Const aspxtrue As String = "YES"
    Const dbtypeobdc As String = "ODBC"
    Const dbtypeoledb As String = "OLEDB"
    Const dbtypesql As String = "SQLSERVER"
    Sub LoadPDadmin(ByVal pageseclevel As Integer)
        ' MasterFunctions is created first because LoadPDadminMaster, the connection fields used
        ' by the readers, and setpdshopedition all read from it.
        MasterFunctions = New WELMENIX.PDMasterFunctions
        getConfigSettings()
        doEnforceAdminssl()

        If getWebConfigSetting("demomode") = aspdemodtn Then
            demomode = aspxtrue
            nextpagefunction = "pdadminmanage.aspx?Function=load"
        Else
            nextpagefunction = "pdadminmanage.aspx?Function=load"
        End If
        XmlDebugSetting = getWebConfigSetting("pdxmldebug") & ""
        pdrecrypttool = getWebConfigSetting("pdrecrypttool") & ""
        adminerrors = 1
        MasterFunctions.LoadPDadminMaster()
        verifyadminloggedin(pageseclevel)

        ' Every ReadData call below reads this setup reader, and it stays open until CloseData
        ' further down.
        Call OpenSetupDataReader("setupxml", StringTable.GetString(1529))

        fixnuminsql = ReadData("fixnumin")
        curdec1 = ReadData("curdec1")
        curdec2 = ReadData("curdec2")
        cursep1 = ReadData("cursep1")

        cursym1 = ReadData("cursym1")
        cursym2 = ReadData("cursym2")
        dateplaces1 = ReadData("dateplaces1")
        dateplaces2 = ReadData("dateplaces2")

        datesep1 = ReadData("datesep1")
        datesep2 = ReadData("datesep2")
        emailadmin = ReadData("emailadmin")
        emailserver = ReadData("emailserver")
        emailport = ReadData("emailport")

        emailssl = ReadData("emailssl")
        hidecc = ReadDataN2("hidecc")
        nosave = ReadData("nosave")
        numdec1 = ReadData("numdec1")
        numdec2 = ReadData("numdec2")

        numsep1 = ReadData("numsep1")
        SortOrder = ReadData("ord1")
        ord2 = ReadData("ord2")
        ord3 = ReadData("ord3")
        ord4 = ReadData("importlogcode")
        ' _secureBaseUrl and pdsslurl come from the same setting, and _baseUrl is reassigned
        ' further down from pdurl and pdshopfolder.
        _secureBaseUrl = ReadData("pdsslurl")
        _baseUrl = ReadData("url")
        pdsslurl = ReadData("pdsslurl")
        pdurl = ReadData("url")

        pdver = ReadData("pdver")
        url = ReadData("url")
        SkipNumberFormat = ReadData("skipnumfmt")
        smtpauthen = ReadData("smtpauthen")
        smtpauthpass = ReadData("smtpauthpass")

        smtpauthuser = ReadData("smtpauthuser")
        storename = ReadData("storename")
        urlen = ReadData("urlen")
        useoz = ReadDataN2("useoz")
        oosthresh = ReadDataN("oosthresh")

        disc2en = ReadDataN("disc2en")
        defaultstate = ReadData("defaultstate")
        defaultcountry = ReadData("defaultcountry")
        autostlist = ReadDataN("autostlist")
        urlrewriteon = ReadData("urlrewriteon")

        compen = ReadDataN("compen")
        tcen = ReadDataN("tcen")
        tcaven = ReadDataN("tcaven")
        tccap = ReadDataN("tccap")

        ' savecardcodes keeps its web.config value from getConfigSettings unless both setup values
        ' equal "YES" and demo mode is off, in which case it becomes "YES".
        If ReadData(StringTable.GetString(52971)) = aspdemodtn And ReadData(StringTable.GetString(52980)) = aspdemodtn And Not demomode = aspxtrue Then
            savecardcodes = aspdemodtn
        End If

        ' CloseData goes to CloseSetupData when readingpdsetup is 1, ahead of the database type
        ' checks.
        CloseData()

        shopurl = pdurl & urlslash & "shop" & urlslash

        url = pdurl
        ' sslurl takes the stored SSL URL only when urlen is exactly "YES". Any other value gives
        ' the string-table fallback.
        If urlen = aspxtrue Then
            sslurl = pdsslurl
        Else
            sslurl = StringTable.GetString(80375)
        End If

        ' When urlen is "2" or empty, shopsslurl is built from the plain pdurl. Otherwise it is
        ' built from pdsslurl. Both need pdshopfolder, which getConfigSettings has already
        ' normalised.
        If urlen = "2" Or urlen = aspemtystring Then
            shopurl = pdurl & pdshopfolder
            shopsslurl = pdurl & pdshopfolder
        Else
            shopurl = pdurl & pdshopfolder
            shopsslurl = pdsslurl & pdshopfolder
        End If

        _baseUrl = pdurl & pdshopfolder
        pdimagesurl = pdurl & pdimagesfolder

        ' This must follow LoadPDadminMaster, because it copies the limits that call leaves in
        ' MasterFunctions.
        setpdshopedition()
    End Sub

    ''' <summary>
    ''' SavePDEvent runs before MasterFunctions is unloaded.
    ''' </summary>
    Sub UnloadPDadmin()
        SavePDEvent()
        MasterFunctions.UnLoadPDMaster()
    End Sub

    ''' <summary>
    ''' Returns strin1 with one trailing slash, or strin2 unchanged if strin1 is empty. A bare "/"
    ''' becomes empty, so "images" gives "images/", "" with default "/shop/" gives "/shop/", and "/"
    ''' gives "".
    ''' </summary>
    Function fixfolderpaths(ByVal strin1 As String, ByVal strin2 As String) As String
        Dim sout As String = ""
        sout = strin1
        If sout = aspemtystring Then
            sout = strin2
        ElseIf Not Right(sout, 1) = urlslash Then
            sout = sout & urlslash
        End If
        If sout = urlslash Then sout = aspemtystring
        fixfolderpaths = sout
    End Function

    ''' <summary>
    ''' The copied limits and maximum ids drive the multi-store query rewrite in OpenDataReader. A
    ''' count above zero turns its rewrite on, and the matching max id becomes the pdadminidx value.
    ''' </summary>
    Sub setpdshopedition()

        FirstLimitCount = MasterFunctions.pditemlimit
        IntSlotThree = MasterFunctions.pdcatlimit
        IntSlotFive = MasterFunctions.pdcustlimit
        TextSlotZero = MasterFunctions.pdverlimits
        CategoryId = MasterFunctions.pdmaxcatid
        IntSlotSix = MasterFunctions.pdmaxcustid
        FirstLimitMax = MasterFunctions.pdmaxitemid

    End Sub

    Sub getConfigSettings()
        shopmaster = getWebConfigSetting("shopmaster")

        pdadminfolder = getWebConfigSetting("pdadminfolder")
        pdimportfolder = getWebConfigSetting("pdimportfolder")
        pdexportfolder = getWebConfigSetting("pdexportfolder")
        pdshopfolder = getWebConfigSetting("pdshopfolder")
        pdmobilefolder = getWebConfigSetting("pdmobilefolder")
        pdimagesfolder = getWebConfigSetting("pdimagesfolder")
        pddownloadsfolder = getWebConfigSetting("pddownloadsfolder")

        DbCryptXml = getWebConfigSetting("dbcryptxml")
        shopcaptcha = getWebConfigSetting("shopcaptcha")
        admincaptcha = getWebConfigSetting("admincaptcha")

        shopeventlog = getWebConfigSetting("shopeventlog")
        admineventlog = getWebConfigSetting("admineventlog")
        affileventlog = getWebConfigSetting("affileventlog")

        admintimeout = getWebConfigSetting("admintimeout")
        strongpasswords = getWebConfigSetting("strongpasswords")

        savecardcodes = getWebConfigSetting("savecardcodes")

        crypttype = getWebConfigSetting("adminencryption")
        passtype = getWebConfigSetting("adminpasswords")

        ' Folder settings are read raw above and normalised here, so each later path concatenation
        ' can assume a trailing slash or an empty root.
        pdadminfolder = fixfolderpaths(pdadminfolder, urlslash & "PDadmin" & urlslash)
        pdimportfolder = fixfolderpaths(pdimportfolder, urlslash & "PDimport" & urlslash)
        pdexportfolder = fixfolderpaths(pdexportfolder, urlslash & "PDexport" & urlslash)
        pdshopfolder = fixfolderpaths(pdshopfolder, urlslash & "shop" & urlslash)
        pdmobilefolder = fixfolderpaths(pdmobilefolder, urlslash & "pdmobile" & urlslash)
        pdimagesfolder = fixfolderpaths(pdimagesfolder, urlslash & "shopimages" & urlslash)
        pddownloadsfolder = fixfolderpaths(pddownloadsfolder, urlslash & "pddownload" & urlslash)

        ' The currency rate starts at 1.0, so amounts are unconverted unless other code changes
        ' it.
        currrate = 1.0
        If getWebConfigSetting("demomode") = aspdemodtn Then
            shopdemomode = aspxtrue
        End If
    End Sub


    Sub OpenDataReader(ByVal stable As String)

        setPDshopculture()

        'IF MULTI STORE THEN
        If adminlevel = -1 Then
            If FirstLimitCount > 0 Then ' appliesto
                stable = Replace(stable, " WHERE ", " WHERE pdadminidx = " & FirstLimitMax & " OR ")
            End If
            If IntSlotThree > 0 Then ' appliesto
                stable = Replace(stable, " FROM pdstorecats WHERE ", " FROM pdstorecats WHERE pdadminidx = " & CategoryId & " OR ")
            End If
            If IntSlotFive > 0 Then ' appliesto
                stable = Replace(stable, "WHERE pdcustid = ", "WHERE pdadminidx = " & IntSlotSix & " OR ")
            End If
        End If

        'call method to open reader
        If MasterFunctions.dbstringtype = dbtypeobdc Then
            OpenDataReader_ODBC(stable)
        ElseIf MasterFunctions.dbstringtype = dbtypeoledb Then
            OpenDataReader_OLEDB(stable)
        ElseIf MasterFunctions.dbstringtype = dbtypesql Then
            OpenDataReader_SQL(stable)
        End If

    End Sub

    ''' <summary>
    ''' ODBC queries use MasterFunctions.dbconn. If execution fails, showError gets the message and
    ''' stack trace, and ReadDataItem is not reassigned.
    ''' </summary>
    Sub OpenDataReader_ODBC(ByVal stable As String)
        rscom = New Odbc.OdbcCommand(stable, MasterFunctions.dbconn)
        Try
            ReadDataItem = rscom.ExecuteReader
        Catch ex As Exception
            showError(1, StringTable.GetString(21382), ex.Message, "", ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' OLE DB queries use dbconn2 and the rscom2 command field, so one provider's command never
    ''' replaces another's.
    ''' </summary>
    Sub OpenDataReader_OLEDB(ByVal stable As String)
        rscom2 = New OleDb.OleDbCommand(stable, MasterFunctions.dbconn2)

        Try
            ReadDataItem = rscom2.ExecuteReader
        Catch ex As Exception
            showError(1, StringTable.GetString(21425), ex.Message, "", ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' SQL Server queries use dbconn3 and rscom3. A failure is reported through showError in the
    ''' same way as the other providers.
    ''' </summary>
    Sub OpenDataReader_SQL(ByVal stable As String)
        rscom3 = New SqlClient.SqlCommand(stable, MasterFunctions.dbconn3)

        Try
            ReadDataItem = rscom3.ExecuteReader
        Catch ex As Exception
            showError(1, StringTable.GetString(21470), ex.Message, "", ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Unlike OpenDataReader, this skips setPDshopculture and the multi-store rewrite, and any
    ''' exception goes up to the caller.
    ''' </summary>
    Sub OpenDataReadernotry(ByVal stable As String)
        If MasterFunctions.dbstringtype = dbtypeobdc Then
            OpenDataReadernotry_ODBC(stable)
        ElseIf MasterFunctions.dbstringtype = dbtypeoledb Then
            OpenDataReadernotry_OLEDB(stable)
        ElseIf MasterFunctions.dbstringtype = dbtypesql Then
            OpenDataReadernotry_SQL(stable)
        End If

    End Sub

    Sub OpenDataReadernotry_ODBC(ByVal stable As String)
        rscom = New Odbc.OdbcCommand(stable, MasterFunctions.dbconn)
        ReadDataItem = rscom.ExecuteReader
    End Sub

    Sub OpenDataReadernotry_OLEDB(ByVal stable As String)
        rscom2 = New OleDb.OleDbCommand(stable, MasterFunctions.dbconn2)
        ReadDataItem = rscom2.ExecuteReader
    End Sub

    Sub OpenDataReadernotry_SQL(ByVal stable As String)
        rscom3 = New SqlClient.SqlCommand(stable, MasterFunctions.dbconn3)
        ReadDataItem = rscom3.ExecuteReader
    End Sub


    ''' <summary>
    ''' The setup-reader flag is checked before the database type, so a setup read is never closed
    ''' through a provider command.
    ''' </summary>
    Sub CloseData()
        If readingpdsetup = 1 Then
            CloseSetupData()
        ElseIf MasterFunctions.dbstringtype = dbtypeobdc Then
            CloseData_ODBC()
        ElseIf MasterFunctions.dbstringtype = dbtypeoledb Then
            CloseData_OLEDB()
        ElseIf MasterFunctions.dbstringtype = dbtypesql Then
            CloseData_SQL()
        End If
    End Sub

    ''' <summary>
    ''' The reader is closed before its command is disposed, matching the order in which they were
    ''' created.
    ''' </summary>
    Sub CloseData_ODBC()
        ReadDataItem.Close()
        rscom.Dispose()
    End Sub

    Sub CloseData_OLEDB()
        ReadDataItem.Close()
        rscom2.Dispose()
    End Sub


End Class
End Namespace
