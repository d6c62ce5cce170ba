' LoadPDMaster fills the page's shared fields for one request. It fetches database variables,
' opens the database, and stops early for some request paths or a query-string value. It then
' reads two XML strings and a set of setup values through the reader helpers, lets four of those
' values be replaced by web config settings, and decides whether the page counts as secure. From
' that it builds shop and image URLs and runs the activation check, which sets the status and
' message fields. Each ReadData call must come between an Open…Reader call and its CloseData.
Imports System
Imports System.Math
Imports System.Data
Imports System.Data.OleDb
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports System.Security.Cryptography
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports Microsoft.VisualBasic
Imports App.Resources
Namespace WELMENIX
Partial Public Class PDMasterFunctions
    Inherits System.Web.UI.Page

    ' variables to control the number and currency formats




    Public Sub LoadPDMaster()

        getdbvars()
        opendb()
        ' The server variable is read once and used twice: for the early exit below and for the
        ' secure-path matching further down.
        Dim strPath As String = HttpContext.Current.Request.ServerVariables(StringTable.GetString(498))
        ' InStr returns 0 when the text is absent, so any match gives a nonzero position and
        ' counts as True under Or.
        If (InStr(strPath, StringTable.GetString(1333)) Or InStr(strPath, StringTable.GetString(1358)) Or HttpContext.Current.Request.QueryString(StringTable.GetString(1397)) = StringTable.GetString(1408)) Then
            ' This exit skips everything below, including the format fields and the replacement
            ' defaults at the end, so they keep whatever values they had before.
            Exit Sub
        End If
        Dim sSQL1 As String = StringTable.GetString(1411)
        ' The count is fixed at 1, so the following If block always runs on any request that gets
        ' past the exit.
        Dim intNumberOfResults As Integer = 1
        If intNumberOfResults = 1 Then
            OpenDataReader(sSQL1)
            ' we really should read the 2nd row in the result set
            If CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)) Then
                ' The two XML strings are filled only when the property read through CallByName is
                ' True; otherwise they keep their earlier values.
                setupxml = ReadData(StringTable.GetString(1497))
                langxml = ReadData(StringTable.GetString(1514))
            End If
            ' The first reader is closed before the setup reader is opened on the next line.
            CloseData()

            ' The first argument is the same string-table entry as the column read into setupxml
            ' above.
            OpenSetupDataReader(StringTable.GetString(1497), StringTable.GetString(1529))
            _cryptIvPrimary = ReadData(StringTable.GetString(1540))
            _cryptKeySecondary = ReadData(StringTable.GetString(1551))
            _baseUrl = ReadData(StringTable.GetString(1564))
            _currentMode = ReadData(StringTable.GetString(1571))
            _cryptIvSecondary = ReadData(StringTable.GetString(1586))
            ' lictype copies _currentMode as it was read from setup; no web config override exists
            ' for that value.
            lictype = _currentMode
            fixnuminsql = ReadData(StringTable.GetString(1597))
            skipcurrfmt = ReadData(StringTable.GetString(1620))
            skipdatefmt = ReadData(StringTable.GetString(1643))
            skipnumfmt = ReadData(StringTable.GetString(1666))
            curdec1 = ReadData(StringTable.GetString(1687))
            curdec2 = ReadData(StringTable.GetString(1702))
            cursep1 = ReadData(StringTable.GetString(1717))
            cursym1 = ReadData(StringTable.GetString(1732))
            cursym2 = ReadData(StringTable.GetString(1747))
            dateplaces1 = ReadData(StringTable.GetString(1762))
            dateplaces2 = ReadData(StringTable.GetString(1785))
            datesep1 = ReadData(StringTable.GetString(1808))
            datesep2 = ReadData(StringTable.GetString(1825))
            numdec1 = ReadData(StringTable.GetString(1842))
            numdec2 = ReadData(StringTable.GetString(1857))
            numsep1 = ReadData(StringTable.GetString(1872))
            CloseData()
            ' The four setup values read above can be replaced here; a web config value wins only
            ' when checkNull of it is not empty. The keys are the same string-table entries used
            ' for the setup columns.
            If checkNull(getWebConfigSetting(StringTable.GetString(1564))) <> "" Then
                _baseUrl = getWebConfigSetting(StringTable.GetString(1564))
            End If
            If checkNull(getWebConfigSetting(StringTable.GetString(1586))) <> "" Then
                _cryptIvSecondary = getWebConfigSetting(StringTable.GetString(1586))
            End If
            If checkNull(getWebConfigSetting(StringTable.GetString(1551))) <> "" Then
                _cryptKeySecondary = getWebConfigSetting(StringTable.GetString(1551))
            End If
            If checkNull(getWebConfigSetting(StringTable.GetString(1540))) <> "" Then
                _cryptIvPrimary = getWebConfigSetting(StringTable.GetString(1540))
            End If

            ' The edition is set after the overrides and before the activation check; it may be
            ' called again near the end.
            setpdshopedition()

            ' A secure connection sets the flag to 1; otherwise pdsecurepage keeps its prior
            ' value.
            If HttpContext.Current.Request.IsSecureConnection.Equals(True) Then
                pdsecurepage = 1
            End If
            ' On a non-secure connection, when _cryptIvSecondary equals entry 491, a path
            ' containing any of the eleven listed substrings still marks the page as secure.
            If _cryptIvSecondary = StringTable.GetString(491) And Not (pdsecurepage = 1) Then
                If InStr(strPath, StringTable.GetString(1887)) > 0 Or _
                    InStr(strPath, StringTable.GetString(1906)) > 0 Or InStr(strPath, StringTable.GetString(1925)) > 0 Or _
                    InStr(strPath, StringTable.GetString(1940)) > 0 Or InStr(strPath, StringTable.GetString(1953)) > 0 Or _
                    InStr(strPath, StringTable.GetString(1972)) > 0 Or InStr(strPath, StringTable.GetString(1991)) > 0 Or _
                    InStr(strPath, StringTable.GetString(2010)) > 0 Or InStr(strPath, StringTable.GetString(2039)) > 0 Or _
                    InStr(strPath, StringTable.GetString(2058)) > 0 Or _
                    InStr(strPath, StringTable.GetString(2071)) > 0 _
                Then
                    pdsecurepage = 1
                End If
            End If

            ' now set visitor urls
            Dim shopVirtualPath As String = getpdshopvpath()
            Dim tmpimgurl As String
            Dim tmpimagesurl As String

            ' When _cryptIvSecondary matches entry 2096 or is empty, every URL is built on
            ' _baseUrl and the URLs are treated as the same.
            If _cryptIvSecondary = StringTable.GetString(2096) Or _cryptIvSecondary = "" Then
                _shopSecret = _baseUrl + pdshopfolder
                _secureShopUrl = _baseUrl + pdshopfolder
                pdimagesurl = _baseUrl + pdimagesfolder
                pdimgurl = _baseUrl + pdshopfolder + StringTable.GetString(2101)
                ' now force url to be the setup url
                shopurlsame = StringTable.GetString(491)
            Else
                _shopSecret = _baseUrl + pdshopfolder
                ' In this branch, the secure shop URL is built on _cryptKeySecondary, while
                ' _shopSecret stays on _baseUrl.
                _secureShopUrl = _cryptKeySecondary + pdshopfolder
                ' Image URLs follow the secure flag, so secure pages load images from the
                ' _cryptKeySecondary host.
                If pdsecurepage = 1 Then
                    pdimagesurl = _cryptKeySecondary + pdimagesfolder
                    pdimgurl = _cryptKeySecondary + pdshopfolder + StringTable.GetString(2101)
                Else
                    pdimagesurl = _baseUrl + pdimagesfolder
                    pdimgurl = _baseUrl + pdshopfolder + StringTable.GetString(2101)
                End If
                ' remove bits for the system relative url
                tmpimgurl = Replace(_shopSecret, StringTable.GetString(2110), "")
                ' Two prefixes are stripped from the secure URL and one from _shopSecret, so both
                ' can be compared without those prefixes.
                tmpimagesurl = Replace(_secureShopUrl, StringTable.GetString(2125), "")
                tmpimagesurl = Replace(tmpimagesurl, StringTable.GetString(2110), "")
                ' test for urls the same and then change all imgurl to the operational host name
                If tmpimgurl = tmpimagesurl Then
                    ' Stripped URLs that are equal set the same-URL flag; it may also already hold
                    ' that value from before.
                    shopurlsame = StringTable.GetString(491)
                End If
                If shopurlsame = StringTable.GetString(491) Then
                    ' v7trim is the text before the first occurrence of entry 2142. For example, a
                    ' match at position 9 keeps the first 8 characters. If there is no match,
                    ' InStr gives 0 and Left gets a length of -1, which raises an
                    ' ArgumentException.
                    Dim v7trim As String = Left((tmpimgurl), InStr(tmpimgurl, StringTable.GetString(2142)) - 1)
                    ' first fix the images URL with the operational server
                    pdimagesurl = Replace(pdimagesurl, StringTable.GetString(2125) & v7trim, "")
                    ' Removing each prefix followed by v7trim from the URLs leaves host-relative
                    ' paths.
                    pdimagesurl = Replace(pdimagesurl, StringTable.GetString(2110) & v7trim, "")
                    pdimgurl = Replace(pdimgurl, StringTable.GetString(2125) & v7trim, "")
                    pdimgurl = Replace(pdimgurl, StringTable.GetString(2110) & v7trim, "")
                End If
            End If
            pdimgurl = pdshopvpath + StringTable.GetString(2101)

            ' The flag is cleared first, so only the activation result of this request can set it.
            pdshopneedsactivation = ""
            ' The check uses _cryptIvPrimary after any web config override. Results 2 and 3 mark
            ' the shop as needing activation; any other value takes the final Else.
            Dim chklic As Integer = GetActivationStatus(_cryptIvPrimary)
            If chklic = 2 Then
                VerifyRequestOrigin(StringTable.GetString(2145))
                _activationStatus = StringTable.GetString(2182)
                activatemessage = StringTable.GetString(2185)
                pdshopneedsactivation = StringTable.GetString(1408)
            ElseIf chklic = 3 Then
                VerifyRequestOrigin(StringTable.GetString(2543))
                _activationStatus = StringTable.GetString(2182)
                activatemessage = StringTable.GetString(2608)
                pdshopneedsactivation = StringTable.GetString(1408)
                ' The short-URL message takes precedence. For example, an 8-character _baseUrl
                ' gives message 2723 even when the mode matches.
                If Len(_baseUrl) < 9 Then
                    activatemessage = StringTable.GetString(2723)
                ElseIf _currentMode = StringTable.GetString(3091) Then
                    activatemessage = StringTable.GetString(3096)
                    ' The status changes here, so the second setpdshopedition call is skipped for
                    ' this case.
                    _activationStatus = StringTable.GetString(3408)
                End If
            Else
                ' The active status uses entry 1408, the same value used for the needs-activation
                ' flag in the branches above.
                _activationStatus = StringTable.GetString(1408)
                activatemessage = StringTable.GetString(3411)

            End If
        End If

        ' SetAlbeToEdition runs a second time only when the activation check left this status, so
        ' it can see the final state.
        If _activationStatus = StringTable.GetString(2182) Then
            setpdshopedition()
        End If
        ' default setup of galleria
        highgalcode = StringTable.GetString(3458)
        ' These defaults are set on every request that passes the early exit, whatever the
        ' activation result.
        TransnumReplacement = StringTable.GetString(3529)
        AcctnumReplacement = StringTable.GetString(3574)
        ExpdateReplacement = StringTable.GetString(3619)
    End Sub
End Class
End Namespace
