' Fetches shipping rates for the current order from a remote service and appends each returned
' rate to the page's parallel result lists. FetchShippingRates3 first checks a feature gate, then
' reads stored settings, splits the order weight into pounds and ounces, and builds the request
' body from string-table fragments. The shape of that body depends on whether the destination
' country code matches one fixed code. It posts the body to one of two endpoints, loads the XML
' reply, and adds one entry per matching rate node. Error text from the reply is gathered in
' uspserror.
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions
	Inherits System.Web.UI.Page
	Private Function FetchShippingRates3() As Boolean
		' If the gate fails, it adds the not-ready message to formerror and returns False without
		' reading settings or making a request.
		If Not MasterFunctions.isFeatureReady(StringTable.GetString(158919)) Then
			formerror &= StringTable.GetString(161425) & MasterFunctions.notreadymessage
			Return False
		Else
			' Every ReadData and ReadDataN call below reads from this setup reader, so they have
			' to stay between this call and CloseData.
			OpenSetupDataReader(StringTable.GetString(1497), StringTable.GetString(29246))
			Dim comnode As Xml.XmlNode
			Dim sSOAP As String
			Dim ozero As Double = ReadDataN2(StringTable.GetString(155794))
			Dim sUser As String = ReadData(StringTable.GetString(155807))
			Dim sPass As String = ReadData(StringTable.GetString(155826))
			Dim sAccount As String = ReadData(StringTable.GetString(155843))
			Dim sAccountC As String = ReadData(StringTable.GetString(161510))
			Dim sAccountct As String = ReadData(StringTable.GetString(161537))
			Dim dploops As Double = ReadDataN(StringTable.GetString(161554))
			Dim typeint As Double = ReadDataN(StringTable.GetString(161565))
			Dim typedom As Double = ReadDataN(StringTable.GetString(161576))
			Dim spacks As Double = ReadDataN(StringTable.GetString(161587))
			Dim stype As String = ReadData(StringTable.GetString(155889))
			Dim ststPrice As String = ReadData(StringTable.GetString(155912))
			Dim sxmld As String = ReadData(StringTable.GetString(155939))
			Dim locpacks As Double = ReadDataN2(StringTable.GetString(155962))
			Dim spostprice As Double = ReadDataN2(StringTable.GetString(155979))
			CloseData()
			' A blank stored value falls back to a fixed default, so the comparison at the branch
			' below always has a value to test.
			If sAccountct = "" Then
				sAccountct = StringTable.GetString(161598)
			End If
			Dim dWeight As Double = dOrderweight
			Dim xmlout As Xml.XmlDocument
			Dim sShipfrom As String
			' Int drops the fraction and the remainder is turned into ounces. For 2.3, that gives
			' 2 lb, and 0.3 × 16 = 4.8 rounds to 5 oz. Math.Round uses banker's rounding, so
			' 2.15625 gives 2 lb and 2 oz, not 3.
			Dim dWeightlb As Double = Int(dWeight)
			Dim dWeightfrac As Double = dWeight - dWeightlb
			Dim xmlnodes As Xml.XmlNodeList
			Dim resultxml As String
			Dim dWeightoz As Double = Math.Round(dWeightfrac * 16, 0)
			sShipfrom = sAccount
			Dim sShiptozip As String = Me.DoFormatZipCode(StringTable.GetString(42595), sShipzip)
			' A whole-pound weight such as 3.0 would give 0 oz, so it is raised to 1 oz and a
			' zero-ounce weight is never sent.
			If dWeightoz <= 0 Then
				dWeightoz = 1
			End If
			Dim sResidential As String
			If iShipresdel = 1 Then
				sResidential = StringTable.GetString(2182)
			Else
				sResidential = StringTable.GetString(1408)
			End If
			Dim sShipcountrycode As String = GetCountryCode(sShipcountry)
			Dim ups1 As String
			' This branch sends the formatted ZIP and the account fields. The other branch sends
			' the order subtotal, a destination value and the residential flag instead.
			If sShipcountrycode = StringTable.GetString(42595) Then
				sSOAP = StringTable.GetString(161613) & sUser & StringTable.GetString(161690)
				' Only this setting value adds sAccountC, typeint, dploops, typedom and spacks to
				' the body. Any other value sends only origin, destination, weight, the
				' upper-cased setting and stype.
				If sAccountct = StringTable.GetString(31625) Then
					sSOAP = sSOAP & StringTable.GetString(161731) & sShipfrom & StringTable.GetString(161808) & sShiptozip & StringTable.GetString(161875) & dWeightlb & StringTable.GetString(161926) & dWeightoz & StringTable.GetString(161961) & sAccountC & StringTable.GetString(162002) & UCase(sAccountct) & StringTable.GetString(162039) & typeint & StringTable.GetString(162068) & dploops & StringTable.GetString(162101) & typedom & StringTable.GetString(162136) & spacks & StringTable.GetString(162169) & stype & StringTable.GetString(162210)
				Else
					sSOAP = sSOAP & StringTable.GetString(161731) & sShipfrom & StringTable.GetString(161808) & sShiptozip & StringTable.GetString(161875) & dWeightlb & StringTable.GetString(161926) & dWeightoz & StringTable.GetString(162237) & UCase(sAccountct) & StringTable.GetString(162292) & stype & StringTable.GetString(162210)
				End If
				sSOAP &= StringTable.GetString(162331)
			Else
				Dim shipcc As String
				' Two country codes map to one fixed destination value. All other countries send
				' the stored country value itself, not its code.
				If sShipcountrycode = StringTable.GetString(162384) Or sShipcountrycode = StringTable.GetString(162389) Then
					shipcc = StringTable.GetString(162394)
				Else
					shipcc = sShipcountry
				End If
				sSOAP = StringTable.GetString(162409) & sUser & StringTable.GetString(6448)
				Dim sAccountct2 As String = ""
				' For one destination code only, an extra fragment carrying the origin is added.
				' Otherwise an empty string is inserted.
				If sShipcountrycode = StringTable.GetString(162502) Then
					sAccountct2 = StringTable.GetString(162507) & sShipfrom & StringTable.GetString(162530)
				End If
				sSOAP = sSOAP & StringTable.GetString(162555) & dWeightlb & StringTable.GetString(161926) & dWeightoz & StringTable.GetString(162648) & dOrdersub & StringTable.GetString(162757) & shipcc & StringTable.GetString(162812) & sAccountC & StringTable.GetString(162002) & sAccountct & StringTable.GetString(162039) & typeint & StringTable.GetString(162068) & dploops & StringTable.GetString(162101) & typedom & StringTable.GetString(162136) & spacks & StringTable.GetString(162855) & sAccountct2 & StringTable.GetString(162872) & sResidential & StringTable.GetString(162905)
				sSOAP &= StringTable.GetString(162960)
			End If
			' When this config setting matches, the request body is written to a file before
			' sending.
			If Me.getWebConfigSetting(StringTable.GetString(160902)) = StringTable.GetString(486) Then
				Me.WriteDataToFile(StringTable.GetString(163001), Me.getWebConfigSetting(StringTable.GetString(161006)), sSOAP)
			End If
			' locpacks = 1 selects the first endpoint and, on success, resets uspserror to a fixed
			' string. The other endpoint leaves uspserror unchanged. Any exception from either
			' post stores its message and returns False.
			If locpacks = 1 Then
				Try
					resultxml = Me.httppost(StringTable.GetString(163056), sSOAP)
					uspserror = StringTable.GetString(163165)
				Catch ex As Exception
					uspserror = StringTable.GetString(163208) & ex.Message
					Return False
				End Try
			Else
				Try
					resultxml = Me.httppost(StringTable.GetString(163233), sSOAP)
				Catch ex As Exception
					uspserror = StringTable.GetString(163208) & ex.Message
					Return False
				End Try
			End If
			If Me.getWebConfigSetting(StringTable.GetString(160902)) = StringTable.GetString(486) Then
				Me.WriteDataToFile(StringTable.GetString(163334), getWebConfigSetting(StringTable.GetString(161006)), resultxml)
			End If
			xmlout = New Xml.XmlDocument
			' With the resolver set to Nothing, LoadXml does not fetch external DTDs or entities.
			' A malformed reply makes LoadXml throw, and the exception goes to the caller.
			xmlout.XmlResolver = Nothing
			xmlout.LoadXml(resultxml)
			' This repeats the country test used to build the request, so the node path used here
			' matches the request format that was sent.
			If GetCountryCode(sShipcountry) = StringTable.GetString(42595) Then
				xmlnodes = xmlout.SelectNodes(StringTable.GetString(163391))
				If Not IsDBNull(xmlnodes) Then
					' Each node adds exactly one item to each of the eight lists, so the same
					' position refers to the same rate in every list.
					For Each comnode In xmlnodes
						Dim ind = xmlcarrier.Add(StringTable.GetString(157430))
						Dim ind2 = xmlservice.Add(StringTable.GetString(163452) & comnode.Attributes(StringTable.GetString(163465)).Value)
						ups1 = comnode.SelectSingleNode(StringTable.GetString(163480)).InnerText & ""
						ups1 = Server.HtmlDecode(ups1)
						Dim ind3 = xmlservicename.Add(ups1)
						Dim ind4 = xmlcharge.Add(comnode.SelectSingleNode(StringTable.GetString(163503)).InnerText)
						Dim ind5 = xmldays.Add("")
						Dim ind6 = xmltime.Add("")
						xmloptions.Add("")
						Dim ind8 = xmltrans.Add("")
					Next
				End If
			Else
				xmlnodes = xmlout.SelectNodes(StringTable.GetString(163512))
				If Not IsDBNull(xmlnodes) Then
					For Each comnode In xmlnodes
						Dim ind = xmlcarrier.Add(StringTable.GetString(157430))
						Dim ind2 = xmlservice.Add(StringTable.GetString(163581) & comnode.Attributes(StringTable.GetString(163594)).Value)
						ups1 = comnode.SelectSingleNode(StringTable.GetString(163599)).InnerText & ""
						ups1 = Server.HtmlDecode(ups1)
						Dim ind3 = xmlservicename.Add(ups1)
						Dim ind4 = xmlcharge.Add(comnode.SelectSingleNode(StringTable.GetString(163628)).InnerText)
						Dim ind5 = xmldays.Add("")
						Dim ind6 = xmltime.Add("")
						xmloptions.Add("")
						Dim ind8 = xmltrans.Add("")
					Next
				End If
			End If
			' Every element with this tag anywhere in the reply adds its text, and the prefix is
			' placed in front of the whole string each time. For messages A and B with prefix P
			' and starting text e, the result is P P e A B.
			xmlnodes = xmlout.GetElementsByTagName(StringTable.GetString(163643))
			For Each comnode In xmlnodes
				uspserror = StringTable.GetString(163208) & uspserror & comnode.InnerText
			Next
			' The check is a case-insensitive substring match. It returns True even when error
			' text was found, so callers must inspect uspserror as well as the return value.
			If InStr(LCase(uspserror), StringTable.GetString(163654)) > 0 Then
				uspserror = StringTable.GetString(163697) & uspserror
			End If
			Return True
		End If
	End Function
End Class
End Namespace
