' Two page methods exchange name-value-pair requests with a remote payment service. The first
' sends the cart lines, totals and an optional shipping address to open a checkout, and keeps the
' token from the reply in pptoken. The second sends that token back and copies the buyer's details
' from the reply into the page's fields, so it depends on the first having filled pptoken. Both
' methods run the same feature check, start the request with the API credentials, post it to one
' of two endpoints picked by Environment, and read named values from the reply with getPayPalNVP.
' Each method returns the reply's acknowledgement value and puts the error message and code into
' formerror when that value matches the failure value.
Imports VelriTro.AESCryptography
Imports System.Security.Cryptography.HMACSHA512
Imports System.Security.Cryptography
Imports System.Text
Imports App.Resources
Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the request from the page's totals, PaymentAction, shipping fields and the cart rows
    ''' loaded for scartid. pptoken is overwritten with the reply's token on every call that gets
    ''' past the feature check.
    ''' </summary>
    Public Function setPayPalExpressCheckout_InContext(scartid As String) As String



        REM can we use this feature ?
        If MasterFunctions.isFeatureReady(StringTable.GetString(158919)) = False Then
            ' This returns the same value that the failure check at the end compares against, so
            ' callers can test one value for both a disabled feature and a rejected request.
            formerror = StringTable.GetString(193456) & MasterFunctions.notreadymessage
            Return StringTable.GetString(233405)
        End If



        Dim strErrormessage As String = ""
        Dim strErrorcode As String = ""
        Dim strPaymentaction As String = ""
        Dim strAck As String = ""


        ' Only two PaymentAction values are recognised, and the second is sent under a different
        ' text. Any other value leaves strPaymentaction empty, so an empty action field is posted.
        If PaymentAction = StringTable.GetString(233420) Then
            strPaymentaction = StringTable.GetString(233420)
        End If


        If PaymentAction = StringTable.GetString(233429) Then
            strPaymentaction = StringTable.GetString(233438)
        End If

        Dim nvpstr As New System.Text.StringBuilder()
        ' The credentials come first in the request. Only the password is URL-encoded; the user
        ' and signature are appended as stored.
        nvpstr.Append(StringTable.GetString(233465) & _apiUser)
        nvpstr.Append(StringTable.GetString(233476) & dourlencode(ApiPassword))
        nvpstr.Append(StringTable.GetString(233487) & ApiSignature)
        nvpstr.Append(StringTable.GetString(233510))


        nvpstr.Append(StringTable.GetString(233537) & dourlencode(StringTable.GetString(233554)))

        nvpstr.Append(StringTable.GetString(233591) & dourlencode(_secureBaseUrl & StringTable.GetString(233614)))
        nvpstr.Append(StringTable.GetString(233655) & dourlencode(_secureBaseUrl & StringTable.GetString(60486)))

        nvpstr.Append(StringTable.GetString(233678) & dourlencode(StringTable.GetString(9299)))

        ' Shipping fields are sent only when a ship name exists. In that case every other address
        ' field, the phone and the order number are sent even if empty, and the country is first
        ' converted by GetCountryCode.
        If Len(sShipName) > 0 Then
            nvpstr.Append(StringTable.GetString(233703) & dourlencode(sShipName))
            nvpstr.Append(StringTable.GetString(233762) & dourlencode(sShipstreet1))
            nvpstr.Append(StringTable.GetString(233825) & dourlencode(sShipstreet2))
            nvpstr.Append(StringTable.GetString(233890) & dourlencode(sShipcity))
            nvpstr.Append(StringTable.GetString(233949) & dourlencode(sShipstate))
            nvpstr.Append(StringTable.GetString(234010) & dourlencode(sShipzip))
            nvpstr.Append(StringTable.GetString(234067) & dourlencode(GetCountryCode(sShipcountry)))
            nvpstr.Append(StringTable.GetString(234140) & dourlencode(sPhone))
            nvpstr.Append(StringTable.GetString(234207) & dourlencode(iOrderno))
        End If


        nvpstr.Append(StringTable.GetString(234258) & dourlencode(dOrdergrandtotal))
        nvpstr.Append(StringTable.GetString(234303) & dourlencode(ppapicurrency))
        nvpstr.Append(StringTable.GetString(234366) & dourlencode(strPaymentaction))
        nvpstr.Append(StringTable.GetString(234431) & dourlencode(dCarrierrate))
        nvpstr.Append(StringTable.GetString(234492) & dourlencode(dOrdertaxtotal))

        ' The item amount is the subtotal less discounts and the gift amount, e.g. 100 - (10 + 5)
        ' = 85. The discount and gift-card amounts are also emitted as their own lines further
        ' down.
        nvpstr.Append(StringTable.GetString(234543) & dourlencode(dOrdersub - (dDiscounts + dGiftamt)))

        Dim strSql As String = StringTable.GetString(234596) & FormatSqlText(scartid) & StringTable.GetString(24349)
        Dim ds As New DataSet
        FillDataSet(ds, strSql, StringTable.GetString(235296))

        Dim r1 As Integer
        r1 = ds.Tables(0).Rows.Count


        Dim ic As Integer = 0
        Dim hasprice As Double
        Dim strName As String
        'Loop through the cart items and append name and price
        For r As Integer = 0 To r1 - 1
            hasprice = 0

            ' Only rows with zero in this column become lines. A row whose value in this column
            ' matches a listed row's value in the other column is not listed itself; it is folded
            ' into that row's price below.
            If checkNullN(ds.Tables(0).Rows(r).Item(StringTable.GetString(30104))) = 0 Then
                If checkNull(ds.Tables(0).Rows(r).Item(StringTable.GetString(107613))) = StringTable.GetString(186074) Then
                    strName = getsystext(StringTable.GetString(119590))
                ElseIf checkNull(ds.Tables(0).Rows(r).Item(StringTable.GetString(31168))) = "" Then
                    strName = getsystext(StringTable.GetString(119818))
                Else
                    strName = ds.Tables(0).Rows(r).Item(StringTable.GetString(22694))
                End If


                ' The unit price adds price times quantity for each linked row and for the row
                ' itself, then divides by the row's own quantity. For example, a row priced 10
                ' with quantity 2 and one linked row priced 3 with quantity 2 gives (6 + 20) / 2 =
                ' 13 per unit.
                For r_o As Integer = 0 To r1 - 1
                    If checkNullN(ds.Tables(0).Rows(r_o).Item(StringTable.GetString(30104))) = checkNullN(ds.Tables(0).Rows(r).Item(StringTable.GetString(66969))) Then
                        hasprice = hasprice + (ds.Tables(0).Rows(r_o).Item(StringTable.GetString(235319)) * ds.Tables(0).Rows(r_o).Item(StringTable.GetString(115665)))
                    End If
                Next

                hasprice = hasprice + (ds.Tables(0).Rows(r).Item(StringTable.GetString(235319)) * ds.Tables(0).Rows(r).Item(StringTable.GetString(115665)))

                hasprice = hasprice / (ds.Tables(0).Rows(r).Item(StringTable.GetString(115665)))

                ' ic counts only the lines actually written, so line indexes stay contiguous when
                ' rows are skipped.
                nvpstr.Append(StringTable.GetString(235336) & ic & StringTable.GetString(20468) & dourlencode(strName))
                nvpstr.Append(StringTable.GetString(235385) & ic & StringTable.GetString(20468) & dourlencode(ds.Tables(0).Rows(r).Item(StringTable.GetString(31168))))
                nvpstr.Append(StringTable.GetString(235438) & ic & StringTable.GetString(20468) & (ds.Tables(0).Rows(r).Item(StringTable.GetString(115665))))
                nvpstr.Append(StringTable.GetString(235485) & ic & StringTable.GetString(20468) & (hasprice))
                ic = ic + 1
            End If
        Next

        REM do any discounts
        If dDiscounts > 0 Then
            ' The discount line takes the next free index after the cart lines. Its quantity text
            ' and amount prefix are fixed.
            nvpstr.Append(StringTable.GetString(235336) & ic & StringTable.GetString(20468) & dourlencode(getsystext(StringTable.GetString(235532))))
            nvpstr.Append(StringTable.GetString(235438) & ic & StringTable.GetString(235541))
            nvpstr.Append(StringTable.GetString(235485) & ic & StringTable.GetString(235546) & dDiscounts)
            ic = ic + 1
        End If

        REM do giftcard
        If dGiftamt > 0 Then
            ' The gift-card line follows any discount line, taking the index the discount block
            ' advanced to.
            nvpstr.Append(StringTable.GetString(235336) & ic & StringTable.GetString(20468) & dourlencode(getsystext(StringTable.GetString(235551))))
            nvpstr.Append(StringTable.GetString(235438) & ic & StringTable.GetString(235541))
            nvpstr.Append(StringTable.GetString(235485) & ic & StringTable.GetString(235546) & dGiftamt)
        End If

        Dim response As String = ""

        REM decide on live or test mode
        If Environment = StringTable.GetString(172763) Then
            ' Environment selects one of two endpoints. Any other value sends nothing and leaves
            ' response empty for the parsing below.
            response = MasterFunctions.httppost(StringTable.GetString(235560), nvpstr.ToString)
        ElseIf Environment = StringTable.GetString(172778) Then
            response = MasterFunctions.httppost(StringTable.GetString(235637), nvpstr.ToString)
        End If


        ' The acknowledgement, token, error message and error code are each pulled from the reply
        ' by field name.
        strAck = getPayPalNVP(StringTable.GetString(235698), response)
        pptoken = getPayPalNVP(StringTable.GetString(235705), response)
        strErrormessage = getPayPalNVP(StringTable.GetString(235716), response)
        strErrorcode = getPayPalNVP(StringTable.GetString(235745), response)
        If strAck = StringTable.GetString(233405) Then
            ' The error message and error code are wrapped in fixed texts to form the message
            ' shown through formerror.
            formerror = StringTable.GetString(235770) & strErrormessage & StringTable.GetString(24382) & strErrorcode & StringTable.GetString(24408)
        End If

        Return strAck

    End Function
    ''' <summary>
    ''' Sends only the current pptoken, so a token from an earlier
    ''' setPayPalExpressCheckout_InContext call must already be held. Overwrites sEmail, sTempkey,
    ''' the address fields, sPhone, sName and sCountry with whatever the reply contains and returns
    ''' the acknowledgement value.
    ''' </summary>
    Public Function getPayPalExpressCheckoutDetails() As String


        REM can we use this feature ?
        If MasterFunctions.isFeatureReady(StringTable.GetString(158919)) = False Then
            formerror = StringTable.GetString(193456) & MasterFunctions.notreadymessage
            Return StringTable.GetString(233405)
        End If

        Dim strErrormessage As String = ""
        Dim strErrorcode As String = ""
        Dim strAck As String = ""


        Dim nvpstr As New System.Text.StringBuilder()
        nvpstr.Append(StringTable.GetString(233465) & _apiUser)
        nvpstr.Append(StringTable.GetString(233476) & dourlencode(ApiPassword))
        nvpstr.Append(StringTable.GetString(233487) & ApiSignature)
        nvpstr.Append(StringTable.GetString(233510))
        nvpstr.Append(StringTable.GetString(233537) & dourlencode(StringTable.GetString(235821)))
        ' The token is the only request field beyond the credentials and the fixed field.
        nvpstr.Append(StringTable.GetString(235872) & dourlencode(pptoken))

        Dim response As String = ""

        REM decide on live or test mode
        If Environment = StringTable.GetString(172763) Then
            response = MasterFunctions.httppost(StringTable.GetString(235560), nvpstr.ToString)
        ElseIf Environment = StringTable.GetString(172778) Then
            response = MasterFunctions.httppost(StringTable.GetString(235637), nvpstr.ToString)
        End If

        ' When this config setting matches, the raw reply is written to a file whose location
        ' comes from a second setting, before any field is parsed.
        If Me.getWebConfigSetting(StringTable.GetString(160902)) = StringTable.GetString(486) Then
            WriteDataToFile(StringTable.GetString(235887), Me.getWebConfigSetting(StringTable.GetString(161006)), response)
        End If

        strAck = getPayPalNVP(StringTable.GetString(235698), response)
        strErrormessage = getPayPalNVP(StringTable.GetString(235716), response)
        strErrorcode = getPayPalNVP(StringTable.GetString(235745), response)

        Me.sEmail = getPayPalNVP(StringTable.GetString(186275), response)
        Me.sTempkey = getPayPalNVP(StringTable.GetString(235948), response)

        Me.sStreet1 = getPayPalNVP(StringTable.GetString(235963), response)
        Me.sStreet2 = getPayPalNVP(StringTable.GetString(236022), response)
        Me.sCity = getPayPalNVP(StringTable.GetString(236083), response)
        Me.sState = getPayPalNVP(StringTable.GetString(236138), response)
        Me.sZip = getPayPalNVP(StringTable.GetString(236195), response)
        Me.sPhone = getPayPalNVP(StringTable.GetString(236248), response)
        ' If the first phone field is empty, the phone falls back to a second reply field.
        If sPhone = "" Then
            Me.sPhone = getPayPalNVP(StringTable.GetString(236311), response)
        End If
        Me.sName = getPayPalNVP(StringTable.GetString(236328), response)
        Me.sCountry = getPayPalNVP(StringTable.GetString(236383), response)

        ' Concatenating an empty string turns Nothing into an empty string. Only a non-empty
        ' country code is replaced by its name from GetCountryName.
        sCountry = sCountry & ""

        If sCountry <> "" Then
            sCountry = GetCountryName(sCountry)
        End If

        ' Failure is reported with the same message format as the checkout call, from this reply's
        ' error fields.
        If strAck = StringTable.GetString(233405) Then
            formerror = StringTable.GetString(235770) & strErrormessage & StringTable.GetString(24382) & strErrorcode & StringTable.GetString(24408)
        End If

        Return strAck

    End Function


End Class
End Namespace
