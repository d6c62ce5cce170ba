' Answers the checkout flow's status questions (does a cart exist, is the shopper signed in, do
' the order's addresses, shipping and payment exist) by reading cookies, checking that the IDs
' look numeric and querying the database. Every check returns the string "yes" or "no" rather than
' a Boolean. Each query follows the same sequence: OpenDataReader, then a CallByName test on
' ReadDataItem that picks the branch, then ReadData/ReadDataN, then CloseData. Order keys come
' from one recipe, used both to issue them in getOrderKey and to verify them in isOrderKeyValid.
' The class field sCartid is filled from the cartid cookie by hasCartItems and checkifshipping.
Imports System.Data.SqlClient
Imports System.Math
Imports System.Security.Cryptography
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.xml
Imports System.Xml.Serialization
Imports System.Xml.Schema
Imports System.Text
Imports System.net
Imports WELMENIX
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions : Inherits System.Web.UI.Page
    ''' <summary>
    ''' constyes and constno are the only results the status checks return, so callers must compare
    ''' against these strings.
    ''' </summary>
    Const constyes As String = "yes"
    Const constno As String = "no"
    Const sTSQL As String = ""
#Region " Shopping Flow Related Code "

    ''' <summary>
    ''' Returns 0 without querying when the key is not numeric (for example "abc"), and also when no
    ''' customer row matches the key.
    ''' </summary>
    Function getcustomeridfromkey(ByVal stemp As String) As Integer
        'reads the customerid from a temporary variable
        If IsNumeric(stemp) Then
            OpenDataReader(sTSQL & "SELECT customerid FROM customers where sessionkey=" & stemp & StringTable.GetString(24349))
            Dim ireturn As Integer
            ' The row must be read before CloseData on the next lines, because the reader opened
            ' above stays open until then.
            If CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
                ireturn = ReadData("customerid")
            Else
                ireturn = 0
            End If
            CloseData()
            Return ireturn
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' The result comes from the cart lookup, but it is forced to "no" if the order found
    ''' afterwards no longer exists.
    ''' </summary>
    Public Function hasCartItems() As String
        'check for cart items
        sCartid = getcookie("cartid")

        Dim zcartitem As Integer = 0
        Dim sreturn As String

        ' sCartid is a class-level field, so this assignment is also visible to other members that
        ' use it.
        If IsNumeric(sCartid) Then
            OpenDataReader(StringTable.GetString(120242) & sCartid & StringTable.GetString(24349))
            If CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
                sreturn = constyes
                zcartitem = ReadDataN("orderid")
            Else
                sreturn = constno
                zcartitem = 0
            End If
            CloseData()
        Else
            sreturn = constno
        End If

        ' Falls back to the orderid cookie only when the cart lookup gave 0. For example, with no
        ' cartid cookie and orderid=57, order 57 is looked up next.
        If zcartitem = 0 And IsNumeric(getcookie("orderid")) Then
            zcartitem = getcookie("orderid")
        End If

        ' A zero or negative ID skips the order check, leaving the cart result unchanged.
        If zcartitem > 0 Then
            OpenDataReader(StringTable.GetString(120343) & zcartitem & StringTable.GetString(120406))
            If CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
                zcartitem = ReadDataN("customerid")
            Else
                ' The referenced order is gone, so every checkout cookie is cleared and the next
                ' request starts a fresh flow.
                sreturn = constno
                removeCookie("orderid")
                removeCookie("cartid")
                removeCookie("orderprocessid")
                removeCookie("approvedstep")
                removeCookie(StringTable.GetString(120455))
                removeCookie("ppredirect")
                removeCookie(StringTable.GetString(120475))
                removeCookie(StringTable.GetString(120486))
            End If
            CloseData()
        End If

        Return sreturn

    End Function

    ''' <summary>
    ''' Signed in only when both cookies are numeric and a customers row matches both the customer
    ''' ID and the sign-in value.
    ''' </summary>
    Public Function isSignedIn() As String

        Dim ztempstr, sreturn, zcustid As String

        ztempstr = getcookie("SignInId")
        zcustid = getcookie("UserCustomerId")

        If IsNumeric(ztempstr) And IsNumeric(zcustid) Then
            OpenDataReader(sTSQL & "SELECT customerid From customers where customerid=" & zcustid & StringTable.GetString(120564) & ztempstr & StringTable.GetString(24349))
            If CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
                sreturn = constyes
            Else
                sreturn = constno
            End If
            CloseData()
        Else
            sreturn = constno
        End If

        Return sreturn

    End Function


    ''' <summary>
    ''' "yes" when this customer's order has a non-empty company field.
    ''' </summary>
    Public Function hasBillingAddress() As String

        Dim sreturn, zcustid, zorderid As String

        zorderid = getcookie("orderid")
        zcustid = getcookie("UserCustomerId")

        If IsNumeric(zorderid) And IsNumeric(zcustid) Then
            ' The left join still returns the order row when no customsorderdata row exists, so
            ' the result then depends only on the orders columns.
            OpenDataReader(sTSQL & "SELECT * From orders Left Join customsorderdata on orders.orderid = customsorderdata.cod_orderId where orderid=" & zorderid & " AND customerid=" & zcustid & StringTable.GetString(24349))
            If CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
                If ReadData("company") = "" Then sreturn = constno Else sreturn = constyes
            Else
                sreturn = constno
            End If
            CloseData()
        Else
            sreturn = constno
        End If

        Return sreturn

    End Function
    ''' <summary>
    ''' Same lookup as hasBillingAddress, but tests shippingcompany instead of company.
    ''' </summary>
    Public Function hasShippingAddress() As String

        Dim sreturn, zcustid, zorderid As String

        zorderid = getcookie("orderid")
        zcustid = getcookie("UserCustomerId")

        If IsNumeric(zorderid) And IsNumeric(zcustid) Then
            OpenDataReader(sTSQL & "SELECT * From orders Left Join customsorderdata on orders.orderid = customsorderdata.cod_orderId where orderid=" & zorderid & " AND customerid=" & zcustid & StringTable.GetString(24349))
            If CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
                If ReadData("shippingcompany") = "" Then sreturn = constno Else sreturn = constyes
            Else
                sreturn = constno
            End If
            CloseData()
        Else
            sreturn = constno
        End If

        Return sreturn

    End Function

    ''' <summary>
    ''' Returns an empty string for a non-numeric ID or a missing order. Otherwise the key is the
    ''' encrypted text of customerid followed directly by orderDate, so the same order keeps giving
    ''' the same key while those columns stay unchanged.
    ''' </summary>
    Public Function getOrderKey(ByVal zorderid As String) As String

        Dim sreturn As String

        If IsNumeric(zorderid) Then
            OpenDataReader(sTSQL & "SELECT customerid,orderDate From orders where orderid=" & zorderid)
            If CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
                sreturn = MasterFunctions.getOrderKey_EncryptedValue(ReadDataN("customerid") & ReadData("orderDate"))
            Else
                sreturn = ""
            End If
            CloseData()
        Else
            sreturn = ""
        End If

        Return sreturn

    End Function

    ''' <summary>
    ''' Keys of 10 characters or fewer are rejected before any query. Otherwise the key is rebuilt
    ''' exactly as getOrderKey builds it and must equal the supplied one.
    ''' </summary>
    Public Function isOrderKeyValid(ByVal zorderid As String, ByVal ztempkey As String) As String

        Dim sTempData As String

        If IsNumeric(zorderid) And Len(ztempkey) > 10 Then
            OpenDataReader(sTSQL & "SELECT customerid,orderDate From orders where orderid=" & zorderid)
            If CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
                sTempData = MasterFunctions.getOrderKey_EncryptedValue(ReadDataN("customerid") & ReadData("orderDate"))
                ' An exact string comparison, so any difference in the key text yields "no".
                If sTempData = ztempkey Then
                    sTempData = constyes
                Else
                    sTempData = constno
                End If
            Else
                sTempData = constno
            End If
            CloseData()
        Else
            sTempData = constno
        End If

        Return sTempData

    End Function

    ''' <summary>
    ''' Checks only that an order with this ID belongs to the signed-in customer; no order fields
    ''' are inspected.
    ''' </summary>
    Public Function hasOrder() As String

        Dim sreturn As String
        Dim zorderid, zcustid As String

        zorderid = getcookie("orderid")
        zcustid = getcookie("UserCustomerId")

        If IsNumeric(zorderid) And IsNumeric(zcustid) Then
            OpenDataReader(StringTable.GetString(120343) & zorderid & " AND customerid=" & zcustid & StringTable.GetString(24349))
            If CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
                sreturn = constyes
            Else
                sreturn = constno
            End If
            CloseData()
        Else
            sreturn = constno
        End If

        Return sreturn

    End Function

    ''' <summary>
    ''' "pickup" or an empty ShippingMethod both count as no shipping, so any other stored method
    ''' gives "yes".
    ''' </summary>
    Public Function hasShipping() As String

        Dim sreturn, zcustid, zorderid As String

        zorderid = getcookie("orderid")
        zcustid = getcookie("UserCustomerId")

        If IsNumeric(zorderid) And IsNumeric(zcustid) Then
            OpenDataReader(sTSQL & "SELECT * From orders Left Join customsorderdata on orders.orderid = customsorderdata.cod_orderId where orderid=" & zorderid & " AND customerid=" & zcustid & StringTable.GetString(24349))
            If CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
                If ReadData("ShippingMethod") = "pickup" Or ReadData("ShippingMethod") = "" Then sreturn = constno Else sreturn = constyes
            Else
                sreturn = constno
            End If
            CloseData()
        Else
            sreturn = constno
        End If

        Return sreturn

    End Function

    ''' <summary>
    ''' "yes" once the matching order has any non-empty paymentmethod.
    ''' </summary>
    Public Function hasPayment() As String

        Dim sreturn, zcustid, zorderid As String

        zorderid = getcookie("orderid")
        zcustid = getcookie("UserCustomerId")

        If IsNumeric(zorderid) And IsNumeric(zcustid) Then
            OpenDataReader(StringTable.GetString(120941) & zorderid & " AND customerid=" & zcustid & StringTable.GetString(24349))
            If CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
                If ReadData("paymentmethod") = "" Then sreturn = constno Else sreturn = constyes
            Else
                sreturn = constno
            End If
            CloseData()
        Else
            sreturn = constno
        End If

        Return sreturn

    End Function

    ''' <summary>
    ''' Reads only the ppredirect cookie, with no database access. Any non-empty value counts as
    ''' started.
    ''' </summary>
    Public Function hasStartedPayPal() As String

        If getcookie("ppredirect") = "" Then Return constno Else Return constyes

    End Function
#End Region

#Region "   SSL and Secure Redirect Functions   "

    ''' <summary>
    ''' Defaults to "yes". It returns "no" only when all four conditions on the next check hold
    ''' together.
    ''' </summary>
    Public Function isUsingSSLurl() As String
        '// check the current page request. Is it the ssl page or is it not?
        Dim UsingSSL As String = constyes

        Dim sIP As String = checkNull(HttpContext.Current.Request.ServerVariables("REMOTE_ADDR"))
        Dim CurrentPage As String = checkNull(HttpContext.Current.Request.Url.AbsoluteUri)

        If InStr(LCase(shopsslurl), StringTable.GetString(97673)) > 0 And sIP <> "127.0.0.1" And InStr(CurrentPage, StringTable.GetString(97673)) = 0 And HttpContext.Current.Request.IsSecureConnection.Equals(False) Then

            UsingSSL = constno

        End If

        Return UsingSSL

    End Function
#End Region


    ''' <summary>
    ''' "yes" when at least one cart item has a non-zero weight or a non-zero dimension. Carts whose
    ''' items all measure zero, and empty carts, give "no".
    ''' </summary>
    Public Function checkifshipping() As String
        sCartid = getcookie("cartid")

        ' Single quotes in the cart ID are doubled because the ID sits inside quoted SQL literals,
        ' and it appears twice.
        OpenDataReader(sTSQL & "select upsWeight,upsDimHeight,upsDimWidth,upsDimlength from products inner join shoppingcart on products.pID = shoppingcart.itemid where cartid='" & Replace(sCartid, "'", "''") & StringTable.GetString(121103) & Replace(sCartid, "'", "''") & "' AND (UPSWeight <>0 OR upsDimLength <> 0 OR upsDimWidth <> 0 OR upsDimHeight <> 0)")
        If CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
            ' The result is assigned through the function name rather than returned, so CloseData
            ' below still runs before the function exits.
            checkifshipping = constyes
        Else
            checkifshipping = constno
        End If
        CloseData()
    End Function


End Class
End Namespace
