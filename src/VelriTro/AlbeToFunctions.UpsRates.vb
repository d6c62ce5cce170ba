' Requests UPS shipping rates for the current order and appends each returned service to the
' page's parallel result lists. The function reads origin, packaging and option settings from one
' setup reader and access credentials from a second. It maps the origin and destination country
' names to UPS codes through the pdcountry table, then builds the request text by joining
' StringTable fragments with those values in a fixed order. The text is posted to upslookup3.aspx
' under _baseUrl, and the XML reply is parsed: service nodes fill xmlcarrier, xmlservice and the
' other lists, and UPSerr nodes are gathered into upserror. Each reader is closed with CloseData
' before the next one is opened.
Imports System.Collections
Imports System.Configuration.ConfigurationSettings
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Math
Imports System.Xml
Imports System.Web
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns False only in two cases: the UPS feature is not ready, which writes to formerror, or
    ''' the post throws, which writes to upserror. Otherwise it returns True, even when the reply
    ''' carries UPS errors.
    ''' </summary>
    Private Function FetchShippingRates() As Boolean
        Dim lookupnode As XmlNode
        Dim upsinfo As String

        ' The not-ready path appends a list item to formerror and returns before any setup data is
        ' read.
        If Not MasterFunctions.isFeatureReady("ups") Then
            formerror = formerror & "<li>UPS API Error: " & MasterFunctions.notreadymessage
            Return False
        Else

            ' All UPS setup values are read from this reader before CloseData, so any new setting
            ' must be read inside this block.
            OpenSetupDataReader("setupxml", "getShipUPS")
            Dim upsversion As Double = ReadDataN2("setupversion")
            Dim originZip As String = ReadData(StringTable.GetString(155721))
            Dim originCountry As String = ReadData(StringTable.GetString(155742))
            Dim originCity As String = ReadData(StringTable.GetString(155771))
            Dim originState As String = ReadData(StringTable.GetString(164276))
            Dim pickupCode As String = ReadData(StringTable.GetString(155912))
            Dim packagingCode As String = ReadData(StringTable.GetString(155939))
            Dim shipsetting As Double = ReadDataN2(StringTable.GetString(155979))
            Dim shipweb As Double = ReadDataN2("ushipweb")
            Dim shiphide As Double = ReadDataN2("ushiphide")
            Dim ordertotal As Double = 0.0
            ' ordertotal stays 0 unless shiphide is 1, in which case it takes dOrdersub. A zero
            ' total skips the value section of the request, so with shiphide 1 and dOrdersub 49.95
            ' the section carries 49.95.
            If shiphide = 1 Then ordertotal = dOrdersub
            ' The number returned by ReadDataN2 is converted to String here and inserted into the
            ' request text as is.
            Dim shipins As String = ReadDataN2("ushipins")
            Dim shippack As Double = ReadDataN2("ushippack")
            Dim shipup As String = ReadData("ushipup")
            CloseData()

            ' A second setup reader supplies the user, license and password that are placed in the
            ' request's access section.
            OpenSetupDataReader(StringTable.GetString(21905), StringTable.GetString(32455))
            Dim accessUser As String = ReadData(StringTable.GetString(32203))
            Dim accessLicense As String = ReadData(StringTable.GetString(32235))
            Dim accessPassword As String = ReadData(StringTable.GetString(32220))
            CloseData()

            Dim shipcountry As String = ""
            ' Looks up the UPS country code for the origin country by name, with FormatSqlText
            ' applied to the name. If no row matches, shipcountry stays empty and an empty code is
            ' sent.
            OpenDataReader("select v_countryups from pdcountry where v_Name='" & FormatSqlText(originCountry) & "'")
            ' The row check reads a property of ReadDataItem through CallByName, and the code is
            ' read only when that check is true.
            If CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)) Then
                shipcountry = ReadData("v_countryups")
            End If
            CloseData()

            Dim country As String = ""
            ' Same lookup for the destination country sShipcountry. With no match, country stays
            ' empty.
            OpenDataReader("select v_countryups from pdcountry where v_Name='" & FormatSqlText(sShipcountry) & "'")
            If CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)) Then
                country = ReadData("v_countryups")
            End If
            CloseData()

            Dim mtype As String = ""
            ' The first two pickup codes are copied into mtype unchanged, and the third maps to a
            ' different entry. Any other pickupCode leaves mtype empty, and the empty value is
            ' still written into the request.
            If pickupCode = StringTable.GetString(155558) Then
                mtype = StringTable.GetString(155558)
            End If
            If pickupCode = StringTable.GetString(155568) Then
                mtype = StringTable.GetString(155568)
            End If
            If pickupCode = StringTable.GetString(25524) Then
                mtype = StringTable.GetString(155573)
            End If

            Dim ordertotaloz As Double = dOrderweight
            ' A zero or negative order weight is raised to 0.1, so the request never carries a
            ' weight of 0. For example, 0 becomes 0.1 while 2.5 is kept.
            If ordertotaloz <= 0 Then
                ordertotaloz = 0.1
            End If

            Dim shipusewt As String
            ' shipusewt is "0" when the origin is "United States" or useoz is 1, and "1"
            ' otherwise. An origin of Canada with useoz 0 gives "1".
            If originCountry = "United States" Or useoz = 1 Then shipusewt = "0" Else shipusewt = "1"

            Dim currencyCode As String = StringTable.GetString(164332)
            ' The request is built by appending in a fixed order. Fragments before and after each
            ' inserted value must stay paired, so moving or dropping an append changes the
            ' structure of the posted document.
            upsinfo = StringTable.GetString(164339)
            upsinfo = upsinfo & StringTable.GetString(164382)
            upsinfo = upsinfo & StringTable.GetString(164447) & accessLicense & StringTable.GetString(164492)
            upsinfo = upsinfo & StringTable.GetString(164537) & accessUser & StringTable.GetString(164556)
            upsinfo = upsinfo & StringTable.GetString(164575) & accessPassword & StringTable.GetString(164598)
            upsinfo = upsinfo & StringTable.GetString(164621)
            upsinfo = upsinfo & StringTable.GetString(164339)
            upsinfo = upsinfo & StringTable.GetString(164654)
            upsinfo = upsinfo & StringTable.GetString(164751)
            upsinfo = upsinfo & StringTable.GetString(164772)
            upsinfo = upsinfo & StringTable.GetString(164821)
            upsinfo = upsinfo & StringTable.GetString(164934)
            upsinfo = upsinfo & StringTable.GetString(165003)
            upsinfo = upsinfo & StringTable.GetString(165054)
            upsinfo = upsinfo & StringTable.GetString(165129)
            upsinfo = upsinfo & StringTable.GetString(165204)
            upsinfo = upsinfo & StringTable.GetString(165227)
            upsinfo = upsinfo & StringTable.GetString(165254) & pickupCode & StringTable.GetString(165273)
            upsinfo = upsinfo & StringTable.GetString(165288)
            upsinfo = upsinfo & StringTable.GetString(165317)
            upsinfo = upsinfo & StringTable.GetString(165254) & mtype & StringTable.GetString(165273)
            upsinfo = upsinfo & StringTable.GetString(165368)
            upsinfo = upsinfo & StringTable.GetString(165421)
            upsinfo = upsinfo & StringTable.GetString(165444)
            ' The shipup fragment is added only when shipup is non-empty. A second shipup test
            ' near the end of the request adds another fragment under the same condition, so both
            ' tests must stay in step.
            If shipup <> "" Then
                upsinfo = upsinfo & StringTable.GetString(165467) & shipup & StringTable.GetString(165502)
            End If
            upsinfo = upsinfo & StringTable.GetString(165535)
            ' The origin address block uses city, an optional state, zip and the UPS country code.
            upsinfo = upsinfo & StringTable.GetString(165558) & originCity & StringTable.GetString(165577)
            ' The state is written only when it differs from the comparison entry. The destination
            ' address applies the same test to sShipstate.
            If originState <> StringTable.GetString(165592) Then
                upsinfo = upsinfo & StringTable.GetString(165597) & originState & StringTable.GetString(165642)
            End If
            upsinfo = upsinfo & StringTable.GetString(165683) & originZip & StringTable.GetString(165714)
            upsinfo = upsinfo & StringTable.GetString(165741) & shipcountry & StringTable.GetString(165774)
            upsinfo = upsinfo & StringTable.GetString(165803)
            upsinfo = upsinfo & StringTable.GetString(165828)
            upsinfo = upsinfo & StringTable.GetString(165851)
            upsinfo = upsinfo & StringTable.GetString(165535)
            ' The destination address repeats the origin fragments with the ship-to city, state,
            ' zip and mapped country.
            upsinfo = upsinfo & StringTable.GetString(165558) & sShipcity & StringTable.GetString(165577)
            If sShipstate <> StringTable.GetString(165592) Then
                upsinfo = upsinfo & StringTable.GetString(165597) & sShipstate & StringTable.GetString(165642)
            End If
            upsinfo = upsinfo & StringTable.GetString(165683) & sShipzip & StringTable.GetString(165714)
            upsinfo = upsinfo & StringTable.GetString(165741) & country & StringTable.GetString(165774)
            ' An extra fragment is added only when iShipresdel is 1.
            If iShipresdel = 1 Then
                upsinfo = upsinfo & StringTable.GetString(165870)
            End If
            upsinfo = upsinfo & StringTable.GetString(165803)
            upsinfo = upsinfo & StringTable.GetString(165959)
            upsinfo = upsinfo & StringTable.GetString(165982)
            upsinfo = upsinfo & StringTable.GetString(166005)
            upsinfo = upsinfo & StringTable.GetString(166044)
            upsinfo = upsinfo & StringTable.GetString(166069)
            upsinfo = upsinfo & StringTable.GetString(166092)
            upsinfo = upsinfo & StringTable.GetString(166129) & packagingCode & StringTable.GetString(165273)
            upsinfo = upsinfo & StringTable.GetString(166150)
            upsinfo = upsinfo & StringTable.GetString(166189) & shipins & StringTable.GetString(166230)
            ' An extra fragment is added only when shippack is 1.
            If shippack = 1 Then
                upsinfo = upsinfo & StringTable.GetString(166267)
            End If
            upsinfo = upsinfo & StringTable.GetString(166356)
            upsinfo = upsinfo & StringTable.GetString(166393)
            upsinfo = upsinfo & StringTable.GetString(166440) & shipusewt & StringTable.GetString(165273)
            upsinfo = upsinfo & StringTable.GetString(166463)
            ' The weight is written with the invariant culture, so its decimal separator does not
            ' depend on the server's culture settings.
            upsinfo = upsinfo & StringTable.GetString(166512) & ordertotaloz.ToString(System.Globalization.CultureInfo.InvariantCulture) & StringTable.GetString(166537)
            upsinfo = upsinfo & StringTable.GetString(166556)
            upsinfo = upsinfo & StringTable.GetString(166595)
            ' The value section is emitted only for a positive ordertotal. The amount uses the
            ' invariant culture, as the weight does.
            If ordertotal > 0 Then
                upsinfo = upsinfo & StringTable.GetString(166648)
                upsinfo = upsinfo & StringTable.GetString(166685) & currencyCode & StringTable.GetString(166724)
                upsinfo = upsinfo & StringTable.GetString(166755) & ordertotal.ToString(System.Globalization.CultureInfo.InvariantCulture) & StringTable.GetString(166796)
                upsinfo = upsinfo & StringTable.GetString(166829)
            End If
            upsinfo = upsinfo & StringTable.GetString(166868)
            upsinfo = upsinfo & StringTable.GetString(166923)
            If shipup <> "" Then
                upsinfo = upsinfo & StringTable.GetString(166948)
            End If
            upsinfo = upsinfo & StringTable.GetString(167078)
            upsinfo = upsinfo & StringTable.GetString(167103)

            Dim xmlResult As XmlDocument
            Dim xmlNodes As XmlNodeList
            Dim tReply As String

            ' When pdshopdebug is "save", the full request text is written out through
            ' WriteDataToFile, using the pdshoppd setting.
            If getWebConfigSetting("pdshopdebug") = "save" Then WriteDataToFile(StringTable.GetString(167168), getWebConfigSetting("pdshoppd"), upsinfo)

            Try
                ' If the post throws, upserror receives the exception message and the result lists
                ' are left unchanged.
                tReply = httppost(_baseUrl & "shipmethods/upslookup3.aspx", upsinfo)
            Catch ex As Exception
                upserror = "UPS error return: " & ex.Message
                Return False
            End Try

            If getWebConfigSetting("pdshopdebug") = "save" Then WriteDataToFile(StringTable.GetString(167319), getWebConfigSetting("pdshoppd"), tReply)

            ' str to xml
            xmlResult = New XmlDocument()
            ' Clearing XmlResolver means no external resources are resolved while the reply loads.
            xmlResult.XmlResolver = Nothing
            xmlResult.LoadXml(tReply)
            ' Each service node adds exactly one entry to each of the eight lists, in the same
            ' order. Index i therefore refers to the same service in every list, and service names
            ' carry a "UPS " prefix.
            Dim cNodes As XmlNodeList = xmlResult.SelectNodes("//service")

            If Not IsDBNull(cNodes) Then
                For Each lookupnode In cNodes
                    xmlcarrier.Add("UPS")
                    xmlservice.Add("UPS " & lookupnode.SelectSingleNode("ServiceName").InnerText)
                    xmlservicename.Add("UPS " & lookupnode.SelectSingleNode("ServiceName").InnerText)
                    xmlcharge.Add(lookupnode.SelectSingleNode("ServiceRate").InnerText)
                    xmldays.Add(lookupnode.SelectSingleNode("ServiceDays").InnerText)
                    xmltime.Add(lookupnode.SelectSingleNode("ServiceTime").InnerText)
                    xmloptions.Add(lookupnode.SelectSingleNode("ServiceOptions").InnerText)
                    xmltrans.Add(lookupnode.SelectSingleNode("ServiceTrans").InnerText)
                Next
            End If

            xmlNodes = xmlResult.GetElementsByTagName("pods2")
            Dim mpods As XmlNode
            Dim pods2 As String
            Dim ups2 As String
            ' When several pods2 elements exist, only the text of the last one stays in pods2. The
            ' upshand loop below behaves the same way for ups2.
            For Each mpods In xmlNodes
                pods2 = mpods.InnerText
            Next

            xmlNodes = xmlResult.GetElementsByTagName("upshand")
            Dim mups2 As XmlNode
            For Each mups2 In xmlNodes
                ups2 = mups2.InnerText
            Next

            xmlNodes = xmlResult.GetElementsByTagName("UPSerr")
            Dim mnode As XmlNode
            Dim errtext As String = ""
            For Each mnode In xmlNodes
                ' The prefix is added once. With errors A and B the result is
                ' "UPS error return: A; B".
                If errtext <> "" Then errtext = errtext & "; "
                errtext = errtext & mnode.InnerText
            Next
            ' upserror is set only when at least one UPSerr element has text. Otherwise any
            ' earlier value is kept.
            If errtext <> "" Then upserror = "UPS error return: " & errtext

            ' True is returned even when upserror was set from the reply, so callers must check
            ' upserror separately.
            Return True

        End If
    End Function

End Class
End Namespace
