' Builds the credit markup that is injected into the page output, and provides helpers for folder
' path joining, feature gating, HTML encoding, resolving the shop's virtual path and per-mode
' limits. UnLoadPDMaster applies the credit filter and then closes the database. setpdshopedition
' reads _currentMode to set the item, category and customer limits, then queries the database to
' fix the highest allowed id for each. Results are shared through class fields such as
' _creditFilterApplied, pdshopvpath, notreadymessage and the pdmax ids.
Imports System.Web
Imports System.Web.UI
Imports App.Resources

Namespace WELMENIX
Partial Public Class PDMasterFunctions
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Chooses between default and configured credit text and images and picks the shop or admin
    ''' variant by adminlevel. The _creditFilterApplied flag means the response filter is installed
    ''' at most once per instance.
    ''' </summary>
    Private Sub ApplyCreditFilter()
        ' Guards against wrapping the response filter twice when unload runs more than once.
        If _creditFilterApplied = True Then
            Exit Sub
        End If

        Dim tempissue As String = ""

        ' tempissue is spliced into both default credit strings only when this setting equals
        ' entry 486, the same value that customcredits and hidecredits are compared with below.
        If getWebConfigSetting(StringTable.GetString(469)) = StringTable.GetString(486) Then
            tempissue = StringTable.GetString(3644)
        End If

        pdshophiddencredits = StringTable.GetString(3984)
        pdshopcredithtml = StringTable.GetString(4310) & tempissue & StringTable.GetString(4572)
        pdshopcreditimagehtml = ""
        pdadmincredithtml = StringTable.GetString(4946)
        pdadmincreditimagehtml = StringTable.GetString(5516) & tempissue & StringTable.GetString(5944)

        Dim customcredits, hidecredits, shopcreditimage, admincreditimage, shopcredittext, admincredittext, creditlink As String
        ' In this mode every custom setting is forced blank, whatever the configuration holds.
        If _currentMode = StringTable.GetString(3091) Then
            customcredits = ""
            hidecredits = ""
            shopcreditimage = ""
            admincreditimage = ""
            shopcredittext = ""
            admincredittext = ""
            creditlink = ""
        Else
            ' Appending an empty string makes a Nothing result compare as an empty string in the
            ' tests below.
            customcredits = getWebConfigSetting(StringTable.GetString(5957)) & ""
            hidecredits = getWebConfigSetting(StringTable.GetString(5974)) & ""
            shopcreditimage = getWebConfigSetting(StringTable.GetString(6003)) & ""
            admincreditimage = getWebConfigSetting(StringTable.GetString(6032)) & ""
            shopcredittext = getWebConfigSetting(StringTable.GetString(6063)) & ""
            admincredittext = getWebConfigSetting(StringTable.GetString(6086)) & ""
            creditlink = getWebConfigSetting(StringTable.GetString(6111)) & ""
        End If

        Dim usecustom As Integer
        If customcredits = StringTable.GetString(486) Then
            usecustom = 1
        Else
            usecustom = 0
        End If

        Dim shopcredithtml, shopcreditimagehtml, customshopimagehtml, admincredithtml, admincreditimagehtml, thecredit As String

        shopcredithtml = ""
        shopcreditimagehtml = ""
        admincredithtml = ""
        customshopimagehtml = ""
        admincreditimagehtml = ""

        ' With custom credits on, the shop text is built only when shopcredittext is set. With
        ' custom on and no text, the shop credit stays empty.
        If usecustom = 0 Then
            shopcredithtml = pdshopcredithtml
        ElseIf shopcredittext <> "" Then
            shopcredithtml = StringTable.GetString(6136) & creditlink & StringTable.GetString(6448) & shopcredittext & StringTable.GetString(6453)
        End If

        ' A custom image goes into customshopimagehtml, which is placed before the text in the
        ' shop output. With custom credits off or no custom image, the default image string is
        ' used instead, and that string was set empty above.
        If (usecustom = 0) Or (shopcreditimage = "") Then
            shopcreditimagehtml = pdshopcreditimagehtml
        ElseIf shopcreditimage <> "" Then
            customshopimagehtml = StringTable.GetString(6474) & creditlink & StringTable.GetString(6704) & shopcreditimage & StringTable.GetString(6729)
        End If

        ' Admin text follows the same rule as shop text, with its own prefix but the same middle
        ' and closing entries.
        If usecustom = 0 Then
            admincredithtml = pdadmincredithtml
        ElseIf admincredittext <> "" Then
            admincredithtml = StringTable.GetString(6790) & creditlink & StringTable.GetString(6448) & admincredittext & StringTable.GetString(6453)
        End If

        ' With custom credits on and no admin image, the admin image is empty rather than the
        ' default.
        If usecustom = 0 Then
            admincreditimagehtml = pdadmincreditimagehtml
        ElseIf admincreditimage <> "" Then
            admincreditimagehtml = StringTable.GetString(7034) & creditlink & StringTable.GetString(6704) & admincreditimage & StringTable.GetString(7214)
        End If

        ' The first hide value clears every piece.
        If hidecredits = StringTable.GetString(7261) Then
            shopcredithtml = ""
            shopcreditimagehtml = ""
            customshopimagehtml = ""
            admincredithtml = ""
            admincreditimagehtml = ""
        End If

        ' The second hide value clears everything except shopcreditimagehtml, so only the default
        ' shop image can survive.
        If hidecredits = StringTable.GetString(486) Then
            shopcredithtml = ""
            customshopimagehtml = ""
            admincredithtml = ""
            admincreditimagehtml = ""
        End If

        thecredit = ""

        ' With adminlevel -1, the shop pieces are joined in this order: custom image, text,
        ' default image. Any other level gets the admin image followed by the admin text.
        If adminlevel = -1 Then
            thecredit = customshopimagehtml & shopcredithtml & shopcreditimagehtml
        Else
            thecredit = admincreditimagehtml & admincredithtml
        End If

        _creditMarkup = thecredit

        ' The filter is installed only when there is credit or footer markup to inject, and only
        ' for the content type in entry 7266. Otherwise the flag stays false, so a later call can
        ' try again.
        If (Len(_creditMarkup) > 0) Or (Len(_creditFooterMarkup) > 0) Then
            If HttpContext.Current.Response.ContentType = StringTable.GetString(7266) Then
                HttpContext.Current.Response.Filter = New PDResponseFilter(HttpContext.Current.Response.Filter, _creditMarkup, _creditFooterMarkup)
                _creditFilterApplied = True
            End If
        End If

    End Sub

    Public Sub UnLoadPDMaster()
        ApplyCreditFilter()
        closedb()
    End Sub
    ''' <summary>
    ''' Returns strin1 with a trailing separator (entry 2142), or strin2 unchanged when strin1 is
    ''' empty. A result equal to the bare separator becomes empty. For separator S, ("images", x)
    ''' gives "imagesS", and ("", "S") gives "".
    ''' </summary>
    Public Function fixfolderpaths(ByVal strin1 As String, ByVal strin2 As String) As String
        Dim strbuild As String = strin1
        If strbuild = "" Then
            strbuild = strin2
        Else
            If Right(strbuild, 1) <> StringTable.GetString(2142) Then strbuild = strbuild & StringTable.GetString(2142)
        End If
        If strbuild = StringTable.GetString(2142) Then strbuild = ""
        Return strbuild
    End Function
    ''' <summary>
    ''' Starts as ready and checks three markers in condis. Each matching condition clears the flag
    ''' and overwrites notreadymessage, so the last match decides the message. When the feature is
    ''' ready, notreadymessage is left untouched.
    ''' </summary>
    Public Function isFeatureReady(ByVal condis As String) As Boolean
        isFeatureReady = True
        If (InStr(condis, StringTable.GetString(7285)) > 0) And (getWebConfigSetting(StringTable.GetString(469)) = StringTable.GetString(486)) Then
            isFeatureReady = False
            notreadymessage = StringTable.GetString(7288)
        End If
        ' The same string serves both as the marker searched for in condis and as the
        ' _activationStatus value it must equal.
        If (InStr(condis, StringTable.GetString(2182)) > 0) And (_activationStatus = StringTable.GetString(2182)) Then
            isFeatureReady = False
            notreadymessage = StringTable.GetString(7377)
        End If
        If (InStr(condis, StringTable.GetString(3408)) > 0) And (_activationStatus = StringTable.GetString(3408)) Then
            isFeatureReady = False
            notreadymessage = StringTable.GetString(7523)
        End If
    End Function
    ''' <summary>
    ''' checkNull runs first so that HtmlEncode receives its normalized value. strin is untyped, so
    ''' any object can be passed.
    ''' </summary>
    Public Function dohtmlencode(ByVal strin) As String
        Dim strbuild As String
        strin = checkNull(strin)
        strbuild = HttpContext.Current.Server.HtmlEncode(strin)
        dohtmlencode = strbuild
    End Function
    ''' <summary>
    ''' The result is cached in pdshopvpath, and later calls return it without rereading the request
    ''' path.
    ''' </summary>
    Public Function getpdshopvpath() As String
        If Len(pdshopvpath) > 0 Then
            getpdshopvpath = pdshopvpath
            Exit Function
        End If
        Dim strbuild As String
        Dim tempint As Integer
        strbuild = HttpContext.Current.Request.Path
        ' If the lowercased path contains the marker, the path is cut to end at the marker's first
        ' character.
        If InStr(LCase(strbuild), StringTable.GetString(7707)) Then
            tempint = InStr(LCase(strbuild), StringTable.GetString(7707))
            strbuild = Left(strbuild, tempint)
        End If
        ' Reversing lets InStr find the last separator. The code keeps Len minus (pos minus 1)
        ' characters from the right and reverses them back, which leaves everything up to and
        ' including that separator. For example, in a 10-character path with the last separator at
        ' position 7, the reversed position is 4, so 7 characters are kept.
        strbuild = StrReverse(strbuild)
        tempint = InStr(strbuild, StringTable.GetString(2142))
        strbuild = StrReverse(Right(strbuild, Len(strbuild) - (tempint - 1)))
        pdshopvpath = strbuild
        getpdshopvpath = strbuild
    End Function
    ''' <summary>
    ''' Sets the limits, limit text, _hashSalt and ShopKey for each mode. In the mode from entry
    ''' 3091 it also builds a trial message, and then it derives the highest allowed id per table.
    ''' Any unmatched mode gets zero limits, which skips every query below.
    ''' </summary>
    Public Sub setpdshopedition()
        If _currentMode = StringTable.GetString(3091) Then
            pditemlimit = 100
            pdcatlimit = 20
            pdcustlimit = 20
            pdverlimits = StringTable.GetString(7720) & pditemlimit & StringTable.GetString(7823) & pdcatlimit & StringTable.GetString(7840) & pdcustlimit & StringTable.GetString(7867)
            _hashSalt = ""
            ShopKey = ""
        ElseIf _currentMode = StringTable.GetString(7980) Then
            pditemlimit = 100
            pdcatlimit = 20
            pdcustlimit = 20
            pdverlimits = StringTable.GetString(7985) & pditemlimit & StringTable.GetString(7823) & pdcatlimit & StringTable.GetString(7840) & pdcustlimit & StringTable.GetString(8052)
            _hashSalt = StringTable.GetString(8214)
            ShopKey = StringTable.GetString(8227)
        ElseIf _currentMode = StringTable.GetString(8238) Then
            pditemlimit = 1000
            pdcatlimit = 100
            pdcustlimit = 100
            pdverlimits = StringTable.GetString(8243) & pditemlimit & StringTable.GetString(7823) & pdcatlimit & StringTable.GetString(7840) & pdcustlimit & StringTable.GetString(8052)
            _hashSalt = StringTable.GetString(8324)
            ShopKey = StringTable.GetString(8337)
        Else
            pditemlimit = 0
            pdcatlimit = 0
            pdcustlimit = 0
            pdverlimits = ""
            _hashSalt = StringTable.GetString(8348)
            ShopKey = StringTable.GetString(8363)
        End If
        trialmessage = ""
        If _currentMode = StringTable.GetString(3091) Then
            Dim trialmessageissues As String
            Dim errorhappened As Integer

            ' The server variable is checked for seven substrings. Any match sets the trial
            ' message, which is then wrapped in surrounding markup.
            trialmessageissues = HttpContext.Current.Request.ServerVariables(StringTable.GetString(498))
            If InStr(trialmessageissues, StringTable.GetString(8374)) <> 0 Then
                errorhappened = 1
            ElseIf InStr(trialmessageissues, StringTable.GetString(8397)) <> 0 Then
                errorhappened = 1
            ElseIf InStr(trialmessageissues, StringTable.GetString(8418)) <> 0 Then
                errorhappened = 1
            ElseIf InStr(trialmessageissues, StringTable.GetString(8437)) <> 0 Then
                errorhappened = 1
            ElseIf InStr(trialmessageissues, StringTable.GetString(8474)) <> 0 Then
                errorhappened = 1
            ElseIf InStr(trialmessageissues, StringTable.GetString(8497)) <> 0 Then
                errorhappened = 1
            ElseIf InStr(trialmessageissues, StringTable.GetString(8510)) <> 0 Then
                errorhappened = 1
            End If
            If errorhappened = 1 Then
                trialmessage = StringTable.GetString(8539)
            End If

            If trialmessage <> "" Then
                trialmessage = StringTable.GetString(8761) & trialmessage & StringTable.GetString(8810)
            End If

        End If
        Dim strsql As String
        ' The query embeds pditemlimit. When exactly that many rows come back, the id of the last
        ' returned row becomes pdmaxitemid; otherwise 999999999 is assigned. For example, with a
        ' limit of 100, 100 rows gives the id from row index 99, while 42 rows gives 999999999.
        If pditemlimit > 0 Then
            strsql = StringTable.GetString(8825) & pditemlimit & StringTable.GetString(8848)
            Dim dsitem As New DataSet
            FillDataSet(dsitem, strsql, StringTable.GetString(8909))
            Dim crosscount As Integer
            crosscount = dsitem.Tables(0).Rows.Count
            If crosscount = pditemlimit Then
                pdmaxitemid = dsitem.Tables(0).Rows(crosscount - 1)(StringTable.GetString(8928))
            Else
                pdmaxitemid = 999999999
            End If
        Else
            pdmaxitemid = 999999999
        End If
        ' The same pattern applies to categories, using pdcatlimit and pdmaxcatid.
        If pdcatlimit > 0 Then
            strsql = StringTable.GetString(8825) & pdcatlimit & StringTable.GetString(8933)
            Dim dscategory As New DataSet
            FillDataSet(dscategory, strsql, StringTable.GetString(9000))
            Dim crosscount As Integer
            crosscount = dscategory.Tables(0).Rows.Count
            If crosscount = pdcatlimit Then
                pdmaxcatid = dscategory.Tables(0).Rows(crosscount - 1)(StringTable.GetString(8928))
            Else
                pdmaxcatid = 999999999
            End If
        Else
            pdmaxcatid = 999999999
        End If
        ' The same pattern applies to customers, using pdcustlimit and pdmaxcustid.
        If pdcustlimit > 0 Then
            strsql = StringTable.GetString(8825) & pdcustlimit & StringTable.GetString(9015)
            Dim dscustomer As New DataSet
            FillDataSet(dscustomer, strsql, StringTable.GetString(9088))
            Dim crosscount As Integer
            crosscount = dscustomer.Tables(0).Rows.Count
            If crosscount = pdcustlimit Then
                pdmaxcustid = dscustomer.Tables(0).Rows(crosscount - 1)(StringTable.GetString(8928))
            Else
                pdmaxcustid = 999999999
            End If
        Else
            pdmaxcustid = 999999999
        End If
    End Sub
End Class
End Namespace
