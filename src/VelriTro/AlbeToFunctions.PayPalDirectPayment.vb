' Builds a name=value request string from the order, card, billing and shipping fields of this
' partial class and from cart rows read from the database. It posts that string to one of two
' endpoints chosen by Environment, then reads reply fields with getPayPalNVP. Credentials, order
' totals, addresses, formerror and sCctrxid are shared class state: they are set or read outside
' these methods. getPayFlowNVP parses the same reply format without URL-decoding, and
' doPayFlowEncode strips separator characters from a value. Outcomes are string-table values, and
' error detail is left in formerror.
Imports System
Imports System.Math
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI.WebControls
Imports App.Resources
Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    'BEGIN COMMON PAYMENT GATEWAY VARS. Mostly order info for most payment gateways

    'Unique vars in different gateways
    'END COMMON GATEWAY VARS

    'ppapi vars (belong to a given gateway)


#Region "PayPal Direct Payment + Pay Flow Direct Payment API"
    ''' <summary>
    ''' Returns early with formerror set when the feature gate or the two setting checks fail.
    ''' Otherwise it returns one string-table value for a failed reply and another for any other
    ''' reply, and it stores the reply's transaction field in sCctrxid.
    ''' </summary>
    Public Function doPayPalDirectPayment() As String
        Dim str As String
        Dim itemcount, ir, jr As Integer
        Dim rds As DataSet
        Dim sSql As String
        Dim nvpdataPro As String
        Dim longmsg As String
        Dim shortmsg As String = ""
        longmsg = ""
        Dim sAction As String = ""
        str = ""
        ' Returns the same value that a failed gateway reply produces, while formerror carries the
        ' not-ready message instead of the gateway text.
        If MasterFunctions.isFeatureReady(StringTable.GetString(158919)) = False Then
            formerror = StringTable.GetString(193456) & MasterFunctions.notreadymessage
            str = StringTable.GetString(233405)
            Return str
        End If
        ' A mismatch in either setting rejects the call with an empty return, unlike the other
        ' failure paths.
        If (authver <> StringTable.GetString(172647)) Or (gatewayen <> StringTable.GetString(486)) Then
            formerror = StringTable.GetString(236624)
            Return ""
        End If
        ' sAction stays empty when PaymentAction matches neither value, and the empty action is
        ' still appended. The second check maps PaymentAction to a different string than the one
        ' it tests.
        If PaymentAction = StringTable.GetString(233420) Then sAction = StringTable.GetString(233420)
        If PaymentAction = StringTable.GetString(233429) Then sAction = StringTable.GetString(233438)
        Dim rowcount As Integer
        Dim sBuf As StringBuilder
        Dim itemname As String
        Dim itemamt As Double
        Dim cardtype As String = ""
        ' The card type is chosen from the first character of the card number only. When no branch
        ' matches, cardtype stays empty and is sent empty.
        If Left(sCcardno, 1) = StringTable.GetString(25521) Then
            cardtype = StringTable.GetString(31059)
        ElseIf Left(sCcardno, 1) = StringTable.GetString(25529) Then
            cardtype = StringTable.GetString(236671)
        ElseIf Left(sCcardno, 1) = StringTable.GetString(25437) Then
            cardtype = StringTable.GetString(31089)
        ElseIf Left(sCcardno, 1) = StringTable.GetString(25460) Then
            cardtype = StringTable.GetString(31068)
        End If
        'create our PayPal NVP parameters string...needed for the API call
        sBuf = New StringBuilder
        ' _apiUser and ApiSignature are appended as they are, while the password and the remaining
        ' values go through dourlencode.
        sBuf.Append(StringTable.GetString(233465) & _apiUser)
        sBuf.Append(StringTable.GetString(233476) & dourlencode(ApiPassword))
        sBuf.Append(StringTable.GetString(233487) & ApiSignature)
        sBuf.Append(StringTable.GetString(233510))
        sBuf.Append(StringTable.GetString(233537) & dourlencode(StringTable.GetString(236680)))
        sBuf.Append(StringTable.GetString(236711) & dourlencode(sAction))
        sBuf.Append(StringTable.GetString(236742) & dourlencode(sIpaddr))

        'lets add the credit card
        sBuf.Append(StringTable.GetString(236765) & dourlencode(cardtype))
        sBuf.Append(StringTable.GetString(236798) & dourlencode(sCcardno))
        ' Month and year are joined with no separator, so the sent format depends on how sExpmonth
        ' and sExpyear are padded.
        sBuf.Append(StringTable.GetString(236811) & dourlencode(sExpmonth & sExpyear))
        sBuf.Append(StringTable.GetString(236830) & dourlencode(sCccode))

        'lets add the billing name/address
        sBuf.Append(StringTable.GetString(236843) & dourlencode(sBillEmail))
        sBuf.Append(StringTable.GetString(236858) & dourlencode(sBillFirstname))
        sBuf.Append(StringTable.GetString(236881) & dourlencode(sBillLastname))
        sBuf.Append(StringTable.GetString(236902) & dourlencode(sBillstreet1))
        sBuf.Append(StringTable.GetString(236919) & dourlencode(sBillstreet2))
        sBuf.Append(StringTable.GetString(236938) & dourlencode(sBillcity))
        sBuf.Append(StringTable.GetString(236951) & dourlencode(sBillstate))
        ' Country values are converted with GetCountryCode before encoding, and the shipping
        ' country below is handled the same way.
        sBuf.Append(StringTable.GetString(236966) & dourlencode(GetCountryCode(sBillcountry)))
        sBuf.Append(StringTable.GetString(236993) & dourlencode(sBillZip))
        sBuf.Append(StringTable.GetString(237004) & dourlencode(sPhone))

        'order totals
        sBuf.Append(StringTable.GetString(237037) & dourlencode(dOrdergrandtotal))
        sBuf.Append(StringTable.GetString(237048) & dourlencode(ppapicurrency))
        ' Sends the subtotal net of discounts and gift amount, for example 100 - (10 + 5) = 85.
        sBuf.Append(StringTable.GetString(237077) & dourlencode(dOrdersub - (dDiscounts + dGiftamt))) 'Subtotal - discounts - giftcert
        sBuf.Append(StringTable.GetString(237096) & dourlencode(dCarrierrate))
        sBuf.Append(StringTable.GetString(237123) & dourlencode(dOrdertaxtotal))
        sBuf.Append(StringTable.GetString(237140) & dourlencode(iOrderno))
        sBuf.Append(StringTable.GetString(237157))

        'Now add the Shipping
        sBuf.Append(StringTable.GetString(237206) & dourlencode(sShipName))
        sBuf.Append(StringTable.GetString(237231) & dourlencode(sShipstreet1))
        sBuf.Append(StringTable.GetString(237260) & dourlencode(sShipstreet2))
        sBuf.Append(StringTable.GetString(237291) & dourlencode(sShipcity))
        sBuf.Append(StringTable.GetString(237316) & dourlencode(sShipstate))
        sBuf.Append(StringTable.GetString(237343) & dourlencode(sShipzip))
        sBuf.Append(StringTable.GetString(237366) & dourlencode(GetCountryCode(sShipcountry)))

        'lets place our products into the NVP
        sSql = StringTable.GetString(234596) & FormatSqlText(getcookie(StringTable.GetString(108890))) & StringTable.GetString(24349)
        rds = New DataSet
        FillDataSet(rds, sSql, StringTable.GetString(235296))
        rowcount = rds.Tables(0).Rows.Count
        itemcount = 0
        ' Only rows whose first key column is zero become items. For each such row, the inner loop
        ' adds price × quantity from every row whose key column equals this row's second key
        ' column. The row's own price × quantity is then added, and the sum is divided by its
        ' quantity. Example: price 10, quantity 2, one matching row at price 3 and quantity 2
        ' gives (6 + 20) / 2 = 13 per unit.
        For ir = 0 To rowcount - 1
            itemamt = 0
            If checkNullN(rds.Tables(0).Rows(ir)(StringTable.GetString(30104))) = 0 Then
                ' The item name is a system text when the first column matches the constant,
                ' another system text when the number column is empty, and otherwise the row's
                ' name column.
                If checkNull(rds.Tables(0).Rows(ir)(StringTable.GetString(107613))) = StringTable.GetString(186074) Then
                    itemname = getsystext(StringTable.GetString(119590))
                ElseIf checkNull(rds.Tables(0).Rows(ir)(StringTable.GetString(31168))) = "" Then
                    itemname = getsystext(StringTable.GetString(119818))
                Else
                    itemname = CStr(rds.Tables(0).Rows(ir)(StringTable.GetString(22694)))
                End If
                For jr = 0 To rowcount - 1
                    If checkNullN(rds.Tables(0).Rows(jr)(StringTable.GetString(30104))) = checkNullN(rds.Tables(0).Rows(ir)(StringTable.GetString(66969))) Then
                        itemamt = itemamt + rds.Tables(0).Rows(jr)(StringTable.GetString(235319)) * rds.Tables(0).Rows(jr)(StringTable.GetString(115665))
                    End If
                Next
                itemamt = itemamt + rds.Tables(0).Rows(ir)(StringTable.GetString(235319)) * rds.Tables(0).Rows(ir)(StringTable.GetString(115665))
                itemamt = itemamt / rds.Tables(0).Rows(ir)(StringTable.GetString(115665))
                ' The index suffix starts at 0 and grows only for rows that are emitted, so the
                ' item numbers stay contiguous.
                sBuf.Append(StringTable.GetString(237405) & itemcount & "=" & dourlencode(itemname))
                sBuf.Append(StringTable.GetString(237420) & itemcount & "=" & dourlencode(rds.Tables(0).Rows(ir)(StringTable.GetString(31168))))
                ' Quantity and amount are appended without dourlencode, so they use the default
                ' string form of the field or Double.
                sBuf.Append(StringTable.GetString(237439) & itemcount & "=" & rds.Tables(0).Rows(ir)(StringTable.GetString(115665)))
                sBuf.Append(StringTable.GetString(237452) & itemcount & "=" & itemamt)
                itemcount = itemcount + 1
            End If
        Next
        ' Discount and gift lines are extra items after the products and continue the same index.
        ' Their quantity and the text before the amount come from string-table pieces.
        If dDiscounts > 0 Then
            sBuf.Append(StringTable.GetString(237405) & itemcount & "=" & dourlencode(getsystext(StringTable.GetString(235532))))
            sBuf.Append(StringTable.GetString(237439) & itemcount & StringTable.GetString(235541))
            sBuf.Append(StringTable.GetString(237452) & itemcount & StringTable.GetString(235546) & dDiscounts)
            itemcount = itemcount + 1
        End If
        ' itemcount is not advanced after this line because no further items follow it.
        If dGiftamt > 0 Then
            sBuf.Append(StringTable.GetString(237405) & itemcount & "=" & dourlencode(getsystext(StringTable.GetString(235551))))
            sBuf.Append(StringTable.GetString(237439) & itemcount & StringTable.GetString(235541))
            sBuf.Append(StringTable.GetString(237452) & itemcount & StringTable.GetString(235546) & dGiftamt)
        End If

        ' now lets send our PayPal NVP API CALL
        nvpdataPro = ""
        ' When Environment matches neither case, no request is sent and nvpdataPro stays empty.
        ' Every reply field then reads as empty, so the failure branch below runs.
        Select Case Environment
            Case StringTable.GetString(172763)
                nvpdataPro = MasterFunctions.httppost(StringTable.GetString(235560), sBuf.ToString())
            Case StringTable.GetString(172778)
                nvpdataPro = MasterFunctions.httppost(StringTable.GetString(235637), sBuf.ToString())
        End Select

        str = getPayPalNVP(StringTable.GetString(235698), nvpdataPro)
        shortmsg = getPayPalNVP(StringTable.GetString(235716), nvpdataPro)
        longmsg = getPayPalNVP(StringTable.GetString(235745), nvpdataPro)
        sCctrxid = getPayPalNVP(StringTable.GetString(237465), nvpdataPro)
        ' An empty reply value, or this one, sets formerror and is returned as
        ' this value. Every other value is replaced by the value below. This is the same value
        ' returned when the feature is not ready.
        If str = "" OrElse str = StringTable.GetString(233405) Then
            formerror = StringTable.GetString(235770) & shortmsg & StringTable.GetString(24382) & longmsg & StringTable.GetString(24408)
            str = StringTable.GetString(233405)
        Else
            str = StringTable.GetString(237492)
        End If
        Return str
    End Function

    ''' <summary>
    ''' Splits the reply on "&amp;" and each pair on "=", and skips pairs without "=". The last pair
    ''' whose name matches wins, and its value is URL-decoded. Only the text between the first and
    ''' second "=" is kept, so "A=b=c" yields "b". Returns an empty string when the name is absent.
    ''' </summary>
    Public Function getPayPalNVP(ByVal pname As String, ByVal nvpdata As String) As String
        Dim i As Integer
        Dim myArr1, myArr2 As Array
        Dim sReturn As String = ""

        myArr1 = Split(nvpdata, "&")
        For i = 0 To UBound(myArr1)
            If InStr(myArr1(i), "=") <> 0 Then
                myArr2 = Split(myArr1(i), "=")
                If myArr2(0) = pname Then
                    sReturn = HttpUtility.UrlDecode(myArr2(1))
                End If
            End If
        Next
        Return sReturn
    End Function

    ''' <summary>
    ''' Removes every "&amp;" and "=", so "a&amp;b=c" becomes "abc" and the value can no longer
    ''' split the pair structure.
    ''' </summary>
    Public Function doPayFlowEncode(ByVal nvpdata As String) As String
        'Replace all Ampersands and Equals with nothing
        nvpdata = Replace(nvpdata, "&", "")
        nvpdata = Replace(nvpdata, "=", "")
        Return nvpdata
    End Function
    ''' <summary>
    ''' Parses the same way as getPayPalNVP but returns the value raw, so "X=a%20b" yields "a%20b"
    ''' rather than "a b".
    ''' </summary>
    Public Function getPayFlowNVP(ByVal pname As String, ByVal nvpdata As String) As String
        Dim i As Integer
        Dim myArr1, myArr2 As Array
        Dim sReturn As String = ""

        myArr1 = Split(nvpdata, "&")
        For i = 0 To UBound(myArr1)
            If InStr(myArr1(i), "=") <> 0 Then
                myArr2 = Split(myArr1(i), "=")
                If myArr2(0) = pname Then
                    sReturn = myArr2(1)
                End If
            End If
        Next
        Return sReturn
    End Function
#End Region


End Class
End Namespace
