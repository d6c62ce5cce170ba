' Builds a URL-encoded request body from order state held on the page (credentials, token, card
' type, totals, currency, order number and payment type), adds one numbered item line per
' top-level cart row plus optional discount and gift lines, and posts it to one of two endpoints
' chosen by Environment. The reply is parsed with getPayPalNVP into the returned status string,
' into sCctrxid, and into error texts that fill formerror when the status equals the failure
' value. A failed feature check returns that same failure value before any request is built.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions
	Inherits System.Web.UI.Page

	Public Function doPayPalExpressCheckoutPayment() As String
		Dim sResponse As String
		Dim ErrorShortMessage As String
		Dim ErrorLongMessage As String
		Dim sPaymentType As String

		ErrorShortMessage = ""
		ErrorLongMessage = ""
		sPaymentType = ""
		sResponse = ""

		If MasterFunctions.isFeatureReady(StringTable.GetString(158919))=false Then
			formerror = StringTable.GetString(193456) & MasterFunctions.notreadymessage
			sResponse = StringTable.GetString(233405)
			Return sResponse
		End If

		' When PaymentAction matches neither value, sPaymentType stays empty and is still sent as
		' an empty field.
		If PaymentAction = StringTable.GetString(233420) Then
			sPaymentType = StringTable.GetString(233420)
		End If
		If PaymentAction = StringTable.GetString(233429) Then
			sPaymentType = StringTable.GetString(233438)
		End If
		Dim numitems As Integer
		Dim strPost As New StringBuilder()
		strPost.Append(StringTable.GetString(233465) & _apiUser)
		strPost.Append(StringTable.GetString(233476) & dourlencode(ApiPassword))
		strPost.Append(StringTable.GetString(233487) & ApiSignature)
		strPost.Append(StringTable.GetString(233510))
		strPost.Append(StringTable.GetString(233537) & dourlencode(StringTable.GetString(236452)))
		strPost.Append(StringTable.GetString(235872) & dourlencode(pptoken))
		strPost.Append(StringTable.GetString(236501))
		strPost.Append(StringTable.GetString(236550) & dourlencode(sCctype))
		strPost.Append(StringTable.GetString(234258) & dourlencode(dOrdergrandtotal))
		strPost.Append(StringTable.GetString(234303) & dourlencode(ppapicurrency))
		strPost.Append(StringTable.GetString(234207) & dourlencode(iOrderno))
		strPost.Append(StringTable.GetString(234366) & dourlencode(sPaymentType))
		strPost.Append(StringTable.GetString(234431) & dourlencode(dCarrierrate))
		strPost.Append(StringTable.GetString(234492) & dourlencode(dOrdertaxtotal))
		' The amount sent is subtotal less discounts and gift amount, e.g. 100 - (10 + 5) = 85;
		' discounts and gift also appear as their own lines below.
		strPost.Append(StringTable.GetString(234543) & dourlencode(dOrdersub - (dDiscounts + dGiftamt)))

		Dim s1 As String
		' The cookie value passes through FormatSqlText before being concatenated into the cart
		' query.
		s1 = StringTable.GetString(234596) & FormatSqlText(getcookie(StringTable.GetString(108890))) & StringTable.GetString(24349)

		Dim ds As New DataSet
		FillDataSet(ds, s1, StringTable.GetString(235296))
		Dim k As Integer
		Dim lineprice As Double
		Dim newstring As String
		Dim k10 As Integer
		' k numbers only the lines actually emitted, apart from the row index k10, so item indexes
		' stay contiguous when rows are skipped.
		numitems = ds.Tables(0).Rows.Count
		k = 0
		For k10 = 0 To numitems - 1
			lineprice = 0
			' Only rows with zero in this column become lines; other rows are folded into the row
			' whose second column matches their value.
			If checkNullN(ds.Tables(0).Rows(k10).Item(StringTable.GetString(30104))) = 0 Then
				If checkNull(ds.Tables(0).Rows(k10).Item(StringTable.GetString(107613))) = StringTable.GetString(186074) Then
					newstring = getsystext(StringTable.GetString(119590))
				Else
					If checkNull(ds.Tables(0).Rows(k10).Item(StringTable.GetString(31168))) = "" Then
						newstring = getsystext(StringTable.GetString(119818))
					Else
						newstring = CStr(ds.Tables(0).Rows(k10).Item(StringTable.GetString(22694)))
					End If
				End If
				Dim k11 As Integer
				For k11 = 0 To numitems - 1
					' Scans every row for attachments of the current one, so work grows with the
					' square of the row count.
					If checkNullN(ds.Tables(0).Rows(k11).Item(StringTable.GetString(30104))) = checkNullN(ds.Tables(0).Rows(k10).Item(StringTable.GetString(66969))) Then
						lineprice = lineprice + (ds.Tables(0).Rows(k11).Item(StringTable.GetString(235319)) * ds.Tables(0).Rows(k11).Item(StringTable.GetString(115665)))
					End If
				Next


				lineprice = lineprice + (ds.Tables(0).Rows(k10).Item(StringTable.GetString(235319)) * ds.Tables(0).Rows(k10).Item(StringTable.GetString(115665)))
				' The line price is a per-unit price that includes attached rows, e.g. own price
				' 10 × qty 2 plus an attached row at 3 × 2 gives (20 + 6) / 2 = 13.
				lineprice = lineprice / ds.Tables(0).Rows(k10).Item(StringTable.GetString(115665))
				strPost.Append(StringTable.GetString(235336) & k & StringTable.GetString(20468) & dourlencode(newstring))
				strPost.Append(StringTable.GetString(235385) & k & StringTable.GetString(20468) & dourlencode(ds.Tables(0).Rows(k10).Item(StringTable.GetString(31168))))
				' Quantity and line price are appended without dourlencode, unlike the text
				' fields.
				strPost.Append(StringTable.GetString(235438) & k & StringTable.GetString(20468) & ds.Tables(0).Rows(k10).Item(StringTable.GetString(115665)))
				strPost.Append(StringTable.GetString(235485) & k & StringTable.GetString(20468) & lineprice)
				k = k + 1
			End If
		Next
		' Discount and gift each take the next free index k after the items.
		If dDiscounts > 0 Then
			strPost.Append(StringTable.GetString(235336) & k & StringTable.GetString(20468) & dourlencode(getsystext(StringTable.GetString(235532))))
			strPost.Append(StringTable.GetString(235438) & k & StringTable.GetString(235541))
			strPost.Append(StringTable.GetString(235485) & k & StringTable.GetString(235546) & dDiscounts)
			k = k + 1
		End If
		' k is not advanced here because no line follows the gift line.
		If dGiftamt > 0 Then
			strPost.Append(StringTable.GetString(235336) & k & StringTable.GetString(20468) & dourlencode(getsystext(StringTable.GetString(235551))))
			strPost.Append(StringTable.GetString(235438) & k & StringTable.GetString(235541))
			strPost.Append(StringTable.GetString(235485) & k & StringTable.GetString(235546) & dGiftamt)

		End If

		Dim httpresult As String
		httpresult = ""
		' If Environment matches neither value, httpresult stays empty and every field parsed
		' below comes from an empty reply.
		If Environment = StringTable.GetString(172763) Then
			httpresult = MasterFunctions.httppost(StringTable.GetString(235560), strPost.ToString())
		ElseIf Environment = StringTable.GetString(172778) Then
			httpresult = MasterFunctions.httppost(StringTable.GetString(235637), strPost.ToString())
		End If

		sResponse = getPayPalNVP(StringTable.GetString(235698), httpresult)
		ErrorShortMessage = getPayPalNVP(StringTable.GetString(235716), httpresult)
		ErrorLongMessage = getPayPalNVP(StringTable.GetString(235745), httpresult)
		' sCctrxid is overwritten from the reply whatever the status.
		sCctrxid = getPayPalNVP(StringTable.GetString(236569), httpresult)

		' formerror is set only for the failure status; any other status leaves it untouched.
		If sResponse = StringTable.GetString(233405) Then
			formerror = StringTable.GetString(235770) & ErrorShortMessage _
				& StringTable.GetString(24382) & ErrorLongMessage _
				& StringTable.GetString(24408)
		End If

		doPayPalExpressCheckoutPayment = sResponse
	End Function


End Class
End Namespace
