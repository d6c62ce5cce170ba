' Requests carrier shipping rates for the current order and stores each quoted service in the
' page's parallel result lists. Sender, account and package settings are read from setup first.
' Two lookups then resolve the sender and recipient country codes. An XML request is assembled
' from string-table fragments, those values, and the page's order and shipping fields. The request
' goes to one of two endpoints chosen by the server-mode setting, and the reply is rewritten,
' parsed and walked for rate entries, status notices and error nodes, with problems gathered in
' fedexerror.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Math
Imports System.Text
Imports System.Convert
Imports System.Security.Cryptography
Imports System.Xml.XPath
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Security.Cryptography.X509Certificates
Imports System.Web.Mail
Imports System.Object
Imports System.Web
Imports System.Web.Caching
Imports System.Web.UI
Imports System.Web.HttpServerUtility
Imports App.Resources
Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page
#Region " Shipping Functions "

    ''' <summary>
    ''' Returns False only when the feature check fails or the service call throws. Once a reply has
    ''' been parsed it returns True even if that reply held only errors, so callers must inspect
    ''' fedexerror as well. Rate entries are appended to the lists; this method never clears them.
    ''' </summary>
    Private Function RequestFedExRates() As Boolean

        ' When the feature check fails, the not-ready message is appended to formerror and no
        ' settings are read or request sent.
        If MasterFunctions.isFeatureReady(StringTable.GetString(158919)) = False Then
            formerror = formerror & StringTable.GetString(167905) & MasterFunctions.notreadymessage
            Return False
        End If

        Dim freeship As Object
        ' Every ReadData and ReadDataN2 call below reads from the setup reader opened here, so all
        ' setting reads must stay between this call and CloseData.
        OpenSetupDataReader(StringTable.GetString(1497), StringTable.GetString(29246))
        Dim sFedexServer As Object = ReadDataN2(StringTable.GetString(156078))
        Dim sFromZip As Object = ReadData(StringTable.GetString(167992))
        Dim sFedexkey As Object = ReadDataN2(StringTable.GetString(156093))
        Dim sFromCountry As Object = ReadData(StringTable.GetString(168017))
        Dim sFromCity As Object = ReadData(StringTable.GetString(168050))
        Dim sFromState As Object = ReadData(StringTable.GetString(168077))
        Dim iFreeShip As Object = ReadDataN2(StringTable.GetString(168106))
        Dim iFedexOption As Object = ReadDataN2(StringTable.GetString(168129))
        Dim iFedexServerMode As Object = ReadDataN2(StringTable.GetString(168156))
        If iFreeShip = 1 Then
            freeship = dOrdersub
        End If
        Dim sAuthKey As Object = ReadData(StringTable.GetString(168175))
        Dim sAuthPassword As Object = ReadData(StringTable.GetString(168192))
        Dim sFedexAccount As Object = ReadData(StringTable.GetString(168211))
        Dim sFedexMeter As Object = ReadData(StringTable.GetString(168228))
        Dim sFromName As Object = ReadData(StringTable.GetString(168249))
        Dim sFromPhone As Object = ReadData(StringTable.GetString(168272))
        Dim iPackLength As Object = ReadDataN2(StringTable.GetString(168291))
        Dim iPackWidth As Object = ReadDataN2(StringTable.GetString(168304))
        Dim iPackHeight As Object = ReadDataN2(StringTable.GetString(168317))
        Dim sDimUnits As Object = ReadData(StringTable.GetString(168330))

        CloseData()
        ' freeship is settled after the reader closes. With iFreeShip 1 and an order subtotal of
        ' 45.5, freeship becomes 45.5 and FormatNumber with two decimals makes freeshiptotal
        ' 45.50. Any other setting yields 0.
        If iFreeShip = 1 Then
            freeship = dOrdersub
        Else
            freeship = 0
        End If

        Dim freeshiptotal As Object = FormatNumber(freeship, 2, , , )
        Dim dorderweightfedex As Object = dOrderweight
        ' A zero or negative order weight is replaced by 0.1, so an order weighing 0 or -2 is sent
        ' as 0.1 and the request never carries a non-positive weight.
        If dorderweightfedex <= 0 Then
            dorderweightfedex = 0.1
        End If
        Dim sFromCountryCode As Object = ""
        Dim sShipCountryCode As Object = ""
        ' Each country lookup opens its own reader, keeps the first row's code if a row exists,
        ' and closes before the next query. With no matching row the code stays empty and is still
        ' sent. Country names pass through FormatSqlText before being joined into the query text.
        OpenDataReader( _
          StringTable.GetString(159027) & FormatSqlText(CStr(sFromCountry)) & StringTable.GetString(24349))
        If ReadDataItem.Read Then
            sFromCountryCode = ReadData(StringTable.GetString(35640))
        End If
        CloseData()
        OpenDataReader( _
          StringTable.GetString(159027) & FormatSqlText(sShipcountry) & StringTable.GetString(24349))
        If ReadDataItem.Read Then
            sShipCountryCode = ReadData(StringTable.GetString(35640))
        End If
        CloseData()

        'Write the Fedex API Request
        Dim xmlnode As XmlNode
        Dim xmlstring As StringBuilder
        Dim statuscode As String
        Dim xmlDoc As New XmlDocument

        xmlstring = New StringBuilder()

        xmlstring.Append(StringTable.GetString(168355))
        xmlstring.Append(StringTable.GetString(168432))
        xmlstring.Append(StringTable.GetString(168772))
        xmlstring.Append(StringTable.GetString(168795))
        xmlstring.Append(StringTable.GetString(168896))
        xmlstring.Append(StringTable.GetString(168947))
        xmlstring.Append(StringTable.GetString(168980) & sAuthKey & StringTable.GetString(168991))
        xmlstring.Append(StringTable.GetString(169004) & sAuthPassword & StringTable.GetString(164598))
        xmlstring.Append(StringTable.GetString(169025))
        xmlstring.Append(StringTable.GetString(169060))
        xmlstring.Append(StringTable.GetString(169113))
        xmlstring.Append(StringTable.GetString(169142) & sFedexAccount & StringTable.GetString(169173))
        xmlstring.Append(StringTable.GetString(169206) & sFedexMeter & StringTable.GetString(169233))
        xmlstring.Append(StringTable.GetString(169262))
        xmlstring.Append(StringTable.GetString(169293))
        xmlstring.Append(StringTable.GetString(169332))
        xmlstring.Append(StringTable.GetString(169538))
        xmlstring.Append(StringTable.GetString(169579))
        xmlstring.Append(StringTable.GetString(169598))
        xmlstring.Append(StringTable.GetString(169651))
        xmlstring.Append(StringTable.GetString(169686))
        xmlstring.Append(StringTable.GetString(169747))
        xmlstring.Append(StringTable.GetString(169780))
        xmlstring.Append(StringTable.GetString(169801))
        xmlstring.Append(StringTable.GetString(169908))
        xmlstring.Append(StringTable.GetString(169947) & sFromName & StringTable.GetString(169974))
        xmlstring.Append(StringTable.GetString(170003) & sFromPhone & StringTable.GetString(170034))
        xmlstring.Append(StringTable.GetString(170067))
        xmlstring.Append(StringTable.GetString(170086))
        xmlstring.Append(StringTable.GetString(170105))
        ' The sender address values are passed through dohtmlencode before being placed between
        ' their fragments, and so are the recipient address values further down.
        xmlstring.Append(StringTable.GetString(170204) & dohtmlencode(sFromCity) & StringTable.GetString(165577))
        xmlstring.Append(StringTable.GetString(170217) & dohtmlencode(sFromState) & StringTable.GetString(170260))
        xmlstring.Append(StringTable.GetString(170305) & dohtmlencode(sFromZip) & StringTable.GetString(165714))
        xmlstring.Append(StringTable.GetString(170330) & dohtmlencode(sFromCountryCode) & StringTable.GetString(165774))
        xmlstring.Append(StringTable.GetString(170357))
        xmlstring.Append(StringTable.GetString(170378))
        xmlstring.Append(StringTable.GetString(170399))
        xmlstring.Append(StringTable.GetString(170086))
        xmlstring.Append(StringTable.GetString(170422) & dohtmlencode(sShipstreet1) & StringTable.GetString(170449))
        xmlstring.Append(StringTable.GetString(170204) & dohtmlencode(sShipcity) & StringTable.GetString(165577))
        xmlstring.Append(StringTable.GetString(170217) & dohtmlencode(sShipstate) & StringTable.GetString(170260))
        ' The recipient postal code is first reformatted by DoFormatZipCode using the resolved
        ' country code, so an empty code from a failed lookup also reaches that call.
        xmlstring.Append(StringTable.GetString(170305) & dohtmlencode(DoFormatZipCode(CStr(sShipCountryCode), sShipzip)) & StringTable.GetString(165714))
        xmlstring.Append(StringTable.GetString(170330) & dohtmlencode(sShipCountryCode) & StringTable.GetString(165774))
        ' An iShipresdel of 1 picks one fragment; any other value, including 0, picks the other.
        If iShipresdel = 1 Then
            xmlstring.Append(StringTable.GetString(170478))
        Else
            xmlstring.Append(StringTable.GetString(170541))
        End If
        xmlstring.Append(StringTable.GetString(170357))
        xmlstring.Append(StringTable.GetString(170606))
        xmlstring.Append(StringTable.GetString(170631))
        xmlstring.Append(StringTable.GetString(170720))
        xmlstring.Append(StringTable.GetString(170781))
        xmlstring.Append(StringTable.GetString(170836))
        xmlstring.Append(StringTable.GetString(170905))
        ' The block carrying freeshiptotal is added only when freeship is positive, so a zero
        ' subtotal or free shipping turned off leaves it out entirely.
        If freeship > 0 Then
            xmlstring.Append(StringTable.GetString(170986))
            xmlstring.Append(StringTable.GetString(171015))
            xmlstring.Append(StringTable.GetString(171064) & freeshiptotal & StringTable.GetString(171081))
            xmlstring.Append(StringTable.GetString(171100))
        End If
        xmlstring.Append(StringTable.GetString(171131))
        ' A useoz of 1 selects one weight fragment and any other value selects the other. The
        ' weight itself is inserted unformatted.
        If useoz = 1 Then
            xmlstring.Append(StringTable.GetString(171148))
        Else
            xmlstring.Append(StringTable.GetString(171183))
        End If
        xmlstring.Append(StringTable.GetString(171218) & dorderweightfedex & StringTable.GetString(171233))
        xmlstring.Append(StringTable.GetString(166537))
        xmlstring.Append(StringTable.GetString(171250))
        ' Package dimensions and their unit come from setup as stored, with no default like the
        ' one the weight gets.
        xmlstring.Append(StringTable.GetString(171275) & iPackLength & StringTable.GetString(171292))
        xmlstring.Append(StringTable.GetString(171311) & iPackWidth & StringTable.GetString(171326))
        xmlstring.Append(StringTable.GetString(171343) & iPackHeight & StringTable.GetString(171360))
        xmlstring.Append(StringTable.GetString(171379) & sDimUnits & StringTable.GetString(171394))
        xmlstring.Append(StringTable.GetString(171411))
        xmlstring.Append(StringTable.GetString(171438))
        xmlstring.Append(StringTable.GetString(171495))
        xmlstring.Append(StringTable.GetString(171536))
        xmlstring.Append(StringTable.GetString(171565))
        xmlstring.Append(StringTable.GetString(171590))

        Dim request As Object = xmlstring.ToString()
        ' Loading the assembled text checks that it is well-formed and also produces the
        ' XmlDocument that CallWebService takes. A parse failure throws here, before the Try
        ' below.
        xmlDoc.LoadXml(CStr(request))

        ' When this setting matches the table value, the raw request is written to the location
        ' named by a second setting. The same check logs the raw response after the call.
        If getWebConfigSetting(StringTable.GetString(160902)) = StringTable.GetString(486) Then
            WriteDataToFile(StringTable.GetString(171623), getWebConfigSetting(StringTable.GetString(161006)), CStr(request))
        End If

        '******************************************************************
        Dim xmlDocRes As XmlDocument
        Dim nodeList As XmlNodeList
        Dim response
        Try

            ' An iFedexServerMode of 1 selects the first endpoint string and any other value
            ' selects the second. Both calls pass the same third argument.
            If iFedexServerMode = 1 Then
                response = CallWebService(xmlDoc, StringTable.GetString(171680), StringTable.GetString(171765))
            Else
                response = CallWebService(xmlDoc, StringTable.GetString(171782), StringTable.GetString(171765))
            End If

        Catch ex As Exception
            ' A failing call overwrites fedexerror instead of appending to it, and returns before
            ' any result list is touched.
            fedexerror = StringTable.GetString(171875) & ex.Message
            Return False
        End Try

        If getWebConfigSetting(StringTable.GetString(160902)) = StringTable.GetString(486) Then
            WriteDataToFile(StringTable.GetString(171926), getWebConfigSetting(StringTable.GetString(161006)), CStr(response))
        End If
        ' Five substitutions rewrite the raw reply text in order before it is parsed, so each one
        ' works on the output of those before it.
        response = Replace(CStr(response), StringTable.GetString(171985), StringTable.GetString(22148))
        response = Replace(CStr(response), StringTable.GetString(171996), StringTable.GetString(42956))
        response = Replace(CStr(response), StringTable.GetString(172009), StringTable.GetString(22148))
        response = Replace(CStr(response), StringTable.GetString(172018), StringTable.GetString(42956))
        response = Replace(CStr(response), StringTable.GetString(172029), StringTable.GetString(172042))
        xmlDocRes = New XmlDocument
        ' With XmlResolver cleared, LoadXml does not fetch any external DTD or entity the reply
        ' refers to.
        xmlDocRes.XmlResolver = Nothing
        xmlDocRes.LoadXml(CStr(response))

        nodeList = xmlDocRes.GetElementsByTagName(StringTable.GetString(172059))
        If Not IsDBNull(nodeList) Then
            ' Each matched node adds exactly one entry to each of the eight lists, which keeps
            ' them index-aligned: entry i of xmlcharge belongs to entry i of xmlservicename. The
            ' service text is stored with a prefix in xmlservice, bare in xmlservicename, and
            ' again in xmldays. Time, options and trans get empty strings.
            For Each xmlnode In nodeList
                xmlcarrier.Add(StringTable.GetString(157450))
                xmlservice.Add(StringTable.GetString(172092) & xmlnode.SelectSingleNode(StringTable.GetString(172105)).InnerText)
                xmlservicename.Add(xmlnode.SelectSingleNode(StringTable.GetString(172105)).InnerText)
                xmlcharge.Add(xmlnode.SelectSingleNode(StringTable.GetString(172128)).InnerText)
                xmldays.Add(xmlnode.SelectSingleNode(StringTable.GetString(172105)).InnerText)
                xmltime.Add("")
                xmloptions.Add("")
                xmltrans.Add("")
            Next

        End If


        nodeList = xmlDocRes.GetElementsByTagName(StringTable.GetString(172251))

        For Each xmlnode In nodeList
            ' If a node lacks the expected child, SelectSingleNode returns Nothing and reading
            ' InnerText throws; this happens outside the Try.
            statuscode = xmlnode.SelectSingleNode(StringTable.GetString(172278)).InnerText & ""


            ' For either matching status, the fixed fragment goes in front of the existing
            ' fedexerror and the message text goes after it. Two matching notices therefore give
            ' fragment, fragment, first message, second message.
            If statuscode = StringTable.GetString(172295) Or statuscode = StringTable.GetString(172306) Then
                fedexerror = StringTable.GetString(172321) & fedexerror & (xmlnode.SelectSingleNode(StringTable.GetString(70496)).InnerText) & ""
            End If
        Next

        nodeList = xmlDocRes.GetElementsByTagName(StringTable.GetString(167872))


        For Each xmlnode In nodeList
            ' Each error node is folded in the same way with its own prefix, so notices and error
            ' nodes end up in one string, with the most recent prefix first.
            fedexerror = StringTable.GetString(171875) & fedexerror & xmlnode.InnerText
        Next

        ' Reached whenever the reply parsed, whether or not fedexerror was filled.
        Return True

    End Function

#End Region

End Class
End Namespace
