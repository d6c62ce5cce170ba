' Hands the current order off to PayPal Express Checkout from within a page class.
' setPayPalExpressCheckout builds a URL-encoded name-value request from API credentials, return
' URLs, shipping address, order totals and one entry per cart row. It posts that request to an
' environment-specific endpoint and stores the returned token in pptoken. gotoPayPalExpressUrl
' then redirects the browser with that token, while getPayPalExpressURL recovers a token from the
' request or a cookie and only stores the target URL in ppexpressurl. All three branch on the
' shared Environment and thisismobilepage fields, so those must be set before any of them is
' called.
Imports System.Data
Imports System.Web
Imports System.Text
Imports System.Data.SqlClient
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page


    'End of variable declarations

    ' *******************************************************************************************************************
    ' Redirect to the Paypal Express Checkout page with the transaction token from Paypal
    ' *******************************************************************************************************************
    Public Sub gotoPayPalExpressUrl()
        'We have a token from PayPal, redirect to paypal
        If Environment = StringTable.GetString(172778) Then
            ' Each environment has separate mobile and desktop prefixes, and the token is appended
            ' without encoding. If Environment matches neither value, no redirect happens and
            ' execution continues.
            If thisismobilepage = 1 Then
                pdRedirect(StringTable.GetString(232229) & pptoken)
            Else
                pdRedirect(StringTable.GetString(232377) & pptoken)
            End If
        ElseIf Environment = StringTable.GetString(172763) Then
            If thisismobilepage = 1 Then
                pdRedirect(StringTable.GetString(232511) & pptoken)
            Else
                pdRedirect(StringTable.GetString(232675) & pptoken)
            End If

        End If
    End Sub

    ' *******************************************************************************************************************
    ' Parse the PayPal Auth token from the request and build the PayPal express checkout URL
    ' *******************************************************************************************************************
    Public Sub getPayPalExpressURL()

        ' The token is looked up in order: the first request key, then the second request key,
        ' then a cookie under that second key. pptoken ends up empty if all three are blank.
        If getrequest(StringTable.GetString(157746)) = "" Then
            pptoken = getrequest(StringTable.GetString(120460))
            If pptoken = "" Then
                pptoken = getcookie(StringTable.GetString(120460))
            End If
        Else
            pptoken = getrequest(StringTable.GetString(157746))
        End If

        ' When ppincontext is 1, a separate set of four prefixes is used. Any other value reuses
        ' the same four prefixes as gotoPayPalExpressUrl. Only ppexpressurl is assigned here, and
        ' it is left unchanged if Environment matches neither value.
        If ppincontext = 1 Then

            If Environment = StringTable.GetString(172778) Then
                If thisismobilepage = 1 Then
                    ppexpressurl = StringTable.GetString(232825) & pptoken
                Else
                    ppexpressurl = StringTable.GetString(232969) & pptoken
                End If

            ElseIf Environment = StringTable.GetString(172763) Then
                If thisismobilepage = 1 Then
                    ppexpressurl = StringTable.GetString(233099) & pptoken
                Else
                    ppexpressurl = StringTable.GetString(233259) & pptoken
                End If
            End If

        Else
            'We have a token from PayPal, redirect to paypal
            If Environment = StringTable.GetString(172778) Then

                If thisismobilepage = 1 Then
                    ppexpressurl = StringTable.GetString(232229) & pptoken
                Else
                    ppexpressurl = StringTable.GetString(232377) & pptoken
                End If

            ElseIf Environment = StringTable.GetString(172763) Then
                If thisismobilepage = 1 Then
                    ppexpressurl = StringTable.GetString(232511) & pptoken
                Else
                    ppexpressurl = StringTable.GetString(232675) & pptoken
                End If

            End If
        End If
    End Sub

    ' *******************************************************************************************************************
    ' Set the PayPal Express Checkout transaction
    ' *******************************************************************************************************************
    Public Function setPayPalExpressCheckout() As String

        Dim dsx As DataSet
        Dim rec As Integer
        Dim sx As Integer

        Dim returnmessage As String
        Dim spaymentaction As String

        Dim tPPCOMStatus As String
        Dim tPPCOMAUTHEMAIL As String
        Dim tPPCOMPAYERID As String

        ' If the feature is not ready, no request is sent. The function returns the same status
        ' text that the final check treats as a failure, so callers see one failure value either
        ' way.
        If Not MasterFunctions.isFeatureReady(StringTable.GetString(158919)) Then

            formerror = StringTable.GetString(193456) & MasterFunctions.notreadymessage

            Return StringTable.GetString(233405)
        End If

        tPPCOMAUTHEMAIL = ""
        tPPCOMPAYERID = ""
        spaymentaction = ""

        tPPCOMStatus = ""

        ' spaymentaction stays empty unless PaymentAction equals one of two table values, and the
        ' second of those is mapped to a different outgoing text.
        If PaymentAction = StringTable.GetString(233420) Then
            spaymentaction = StringTable.GetString(233420)
        End If

        If PaymentAction = StringTable.GetString(233429) Then
            spaymentaction = StringTable.GetString(233438)
        End If

        Dim sb1 As New StringBuilder


        ' Of the three credentials, only the password goes through dourlencode; the user and
        ' signature are appended as they are.
        sb1.Append(StringTable.GetString(233465) & _apiUser)
        sb1.Append(StringTable.GetString(233476) & dourlencode(ApiPassword))
        sb1.Append(StringTable.GetString(233487) & ApiSignature)

        sb1.Append(StringTable.GetString(233510))

        sb1.Append(StringTable.GetString(233537) & dourlencode(StringTable.GetString(233554)))
        sb1.Append(StringTable.GetString(233591) & dourlencode(_secureBaseUrl & StringTable.GetString(233614)))
        sb1.Append(StringTable.GetString(233655) & dourlencode(_secureBaseUrl & StringTable.GetString(60486)))
        sb1.Append(StringTable.GetString(233678) & dourlencode(StringTable.GetString(9299)))

        ' The address fields and order number are sent only when a ship name exists; otherwise the
        ' whole block is omitted.
        If Len(sShipName) > 0 Then
            sb1.Append(StringTable.GetString(233703) & dourlencode(sShipName))
            sb1.Append(StringTable.GetString(233762) & dourlencode(sShipstreet1))
            sb1.Append(StringTable.GetString(233825) & dourlencode(sShipstreet2))
            sb1.Append(StringTable.GetString(233890) & dourlencode(sShipcity))
            sb1.Append(StringTable.GetString(233949) & dourlencode(sShipstate))
            sb1.Append(StringTable.GetString(234010) & dourlencode(sShipzip))
            sb1.Append(StringTable.GetString(234067) & dourlencode(GetCountryCode(sShipcountry)))
            sb1.Append(StringTable.GetString(234140) & dourlencode(sPhone))
            sb1.Append(StringTable.GetString(234207) & dourlencode(iOrderno))
        End If


        sb1.Append(StringTable.GetString(234258) & dourlencode(dOrdergrandtotal))
        sb1.Append(StringTable.GetString(234303) & dourlencode(ppapicurrency))
        sb1.Append(StringTable.GetString(234366) & dourlencode(spaymentaction))
        sb1.Append(StringTable.GetString(234431) & dourlencode(dCarrierrate))
        sb1.Append(StringTable.GetString(234492) & dourlencode(dOrdertaxtotal))
        ' The items amount is the subtotal less discounts and gift amount. For example, a subtotal
        ' of 100 with discounts of 10 and a gift of 5 gives 85. Discounts and gift are also listed
        ' below as their own entries.
        sb1.Append(StringTable.GetString(234543) & dourlencode(dOrdersub - (dDiscounts + dGiftamt)))

        ' The cookie value passes through FormatSqlText before it is concatenated into the query
        ' text. The rows returned become the line-item entries.
        Dim s1 As String = StringTable.GetString(234596) & FormatSqlText(getcookie(StringTable.GetString(108890))) & StringTable.GetString(24349)


        dsx = New DataSet
        FillDataSet(dsx, s1, StringTable.GetString(235296))
        sx = dsx.Tables(0).Rows.Count
        rec = 0

        Dim sname As String
        Dim ug As Double
        Dim sk As Integer
        Dim p As Integer

        ' Only rows whose column tested by checkNullN is zero produce entries. rec counts the
        ' entries emitted so far, so item indexes stay contiguous even when rows are skipped.
        For p = 0 To sx - 1

            ug = 0

            If checkNullN(dsx.Tables(0).Rows(p)(StringTable.GetString(30104))) = 0 Then

                ' The name is a fixed system text for one marker value, another system text when
                ' the column checked next is empty, and otherwise the row's own name column.
                If checkNull(dsx.Tables(0).Rows(p)(StringTable.GetString(107613))) = StringTable.GetString(186074) Then
                    sname = getsystext(StringTable.GetString(119590))
                Else
                    If checkNull(dsx.Tables(0).Rows(p)(StringTable.GetString(31168))) = "" Then
                        sname = getsystext(StringTable.GetString(119818))
                    Else
                        sname = dsx.Tables(0).Rows(p)(StringTable.GetString(22694))
                    End If
                End If


                ' The inner scan adds price times quantity for every row whose tested column
                ' equals this row's link column, folding those rows into this entry.
                For sk = 0 To sx - 1

                    If checkNullN(dsx.Tables(0).Rows(sk)(StringTable.GetString(30104))) = checkNullN(dsx.Tables(0).Rows(p)(StringTable.GetString(66969))) Then

                        ug = ug + (dsx.Tables(0).Rows(sk)(StringTable.GetString(235319)) * dsx.Tables(0).Rows(sk)(StringTable.GetString(115665)))
                    End If


                Next

                ug = ug + (dsx.Tables(0).Rows(p)(StringTable.GetString(235319)) * dsx.Tables(0).Rows(p)(StringTable.GetString(115665)))
                ' Dividing by the row's own quantity gives a per-unit amount that includes the
                ' linked rows. For example, an own price of 10 with quantity 2 gives 20; adding
                ' linked rows of 3 × 2 = 6 makes 26, and 26 / 2 = 13 per unit.
                ug = ug / dsx.Tables(0).Rows(p)(StringTable.GetString(115665))

                sb1.Append(StringTable.GetString(235336) & rec & StringTable.GetString(20468) & dourlencode(sname))

                sb1.Append(StringTable.GetString(235385) & rec & StringTable.GetString(20468) & dourlencode(dsx.Tables(0).Rows(p)(StringTable.GetString(31168))))


                ' Quantity and unit amount are appended without dourlencode, unlike the name and
                ' the value on the previous entry line.
                sb1.Append(StringTable.GetString(235438) & rec & StringTable.GetString(20468) & dsx.Tables(0).Rows(p)(StringTable.GetString(115665)))
                sb1.Append(StringTable.GetString(235485) & rec & StringTable.GetString(20468) & ug)

                rec = rec + 1

            End If
        Next

        ' The discount entry takes the next free index, a fixed quantity text, and its amount
        ' preceded by a fixed prefix text.
        If dDiscounts > 0 Then

            sb1.Append(StringTable.GetString(235336) & rec & StringTable.GetString(20468) & dourlencode(getsystext(StringTable.GetString(235532))))
            sb1.Append(StringTable.GetString(235438) & rec & StringTable.GetString(235541))
            sb1.Append(StringTable.GetString(235485) & rec & StringTable.GetString(235546) & dDiscounts)
            rec = rec + 1

        End If


        ' The gift entry follows the same pattern, using the index after the discount entry when
        ' one was added.
        If dGiftamt > 0 Then

            sb1.Append(StringTable.GetString(235336) & rec & StringTable.GetString(20468) & dourlencode(getsystext(StringTable.GetString(235551))))
            sb1.Append(StringTable.GetString(235438) & rec & StringTable.GetString(235541))
            sb1.Append(StringTable.GetString(235485) & rec & StringTable.GetString(235546) & dGiftamt)

        End If


        ' returnmessage stays empty when Environment matches neither value, so every following
        ' getPayPalNVP lookup parses an empty response.
        returnmessage = ""

        If Environment = StringTable.GetString(172763) Then
            returnmessage = MasterFunctions.httppost(StringTable.GetString(235560), sb1.ToString)
        ElseIf Environment = StringTable.GetString(172778) Then
            returnmessage = MasterFunctions.httppost(StringTable.GetString(235637), sb1.ToString)
        End If

        tPPCOMStatus = getPayPalNVP(StringTable.GetString(235698), returnmessage)
        ' pptoken is overwritten with the token from the response. gotoPayPalExpressUrl reads this
        ' field, so this function has to run before the redirect.
        pptoken = getPayPalNVP(StringTable.GetString(235705), returnmessage)
        tPPCOMAUTHEMAIL = getPayPalNVP(StringTable.GetString(235716), returnmessage)
        tPPCOMPAYERID = getPayPalNVP(StringTable.GetString(235745), returnmessage)

        ' On the failure status, formerror includes the email and payer id values parsed from the
        ' same response.
        If tPPCOMStatus = StringTable.GetString(233405) Then
            formerror = StringTable.GetString(235770) & tPPCOMAUTHEMAIL & StringTable.GetString(24382) & tPPCOMPAYERID & StringTable.GetString(24408)
        End If
        Return tPPCOMStatus
    End Function

End Class
End Namespace
