' Handles gift code redemption, discount removal and per-cart order notes for a page class. It
' works through shared helpers: OpenDataReader, ReadDataItem and CloseData for reads, and
' OpenDataWriter, AddFormData, AddData and SaveData for writes. applygiftcode checks a code
' against the giftcode table and subtracts amounts already recorded for the current cart. It then
' stores what remains in a cookie, in page fields and in the cart through a stored procedure, or
' clears all three when the code fails. The note methods write and read the notes3 column of the
' orders row for an order id or an open cart (cartidstatus below 4), and only when notes3en is 1.
' Each reader is closed with CloseData before the next OpenDataReader call.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Security.Cryptography
Namespace VelriTro
Partial Public Class AlbeToFunctions
	Inherits System.Web.UI.Page
    ''' <summary>
    ''' Cookie names used with getcookie, saveCookie and removeCookie; the shopping cart id cookie
    ''' drives every cart-specific query below.
    ''' </summary>
    Const wsmerchant As String = "discountcodesarray"
    Const wsshoppingcartid As String = "cartid"
    Const wsgiftinfo As String = "bpmv"
    ''' <summary>
    ''' Key passed to getsystext to fetch the character rule that checkchr tests gift codes against.
    ''' </summary>
    Const wsgiftcodelogic As String = "999"
    ''' <summary>
    ''' Keys passed to geterrtext for gift code messages: the first for an unknown code or status 1,
    ''' the second for status 4 or no remaining amount, the third for success.
    ''' </summary>
    Const wsgiftcode1 As String = ""
    Const wsgiftcode2 As String = ""
    Const wsgiftcode3 As String = ""
    ''' <summary>
    ''' Values of giftvalid: ok, invalid and blank. The same constants are also passed as type
    ''' arguments to AddData.
    ''' </summary>
    Const wslitok As String = "1"
    Const wslitnull As String = "0"
    Const wslitblank As String = "2"
    Const wslitnum As String = "text"
    Const wslitinum As String = "n"
    Const wslitmax255 As String = ""

    ''' <summary>
    ''' Acts only when the discount cookie is set, and deletes the cart's order_discounts rows only
    ''' when the cart id cookie is numeric.
    ''' </summary>
    Public Sub removediscount()
        If getcookie(wsmerchant) <> "" Then
            removeCookie(wsmerchant)
            If IsNumeric(getcookie(wsshoppingcartid)) Then
                Dim strsql As String = "delete from order_discounts where orderid=" + getcookie(wsshoppingcartid)
                sqlexecute(strsql)
            End If
        End If
    End Sub
    ''' <summary>
    ''' The cart id comes from the cookie. Results are left in giftvalid and giftmessage, and on
    ''' success also in dGiftamt and sGiftcode.
    ''' </summary>
    Public Sub applygiftcode(scartid As String, zgiftcode As String)
        Dim rstempcode As String = zgiftcode
        Dim rstempamt As Double = 0
        Dim GCRedeemed As Double = 0
        ' A code containing a character rejected by checkchr is marked invalid, and none of the
        ' later steps run for it.
        If checkchr(rstempcode, getsystext(wsgiftcodelogic)) <> "" Then
            Dim sbadchr As String = checkchr(rstempcode, getsystext(wsgiftcodelogic))
            giftvalid = wslitnull
        Else

            OpenDataReader("select giftamt,giftstatus from giftcode where giftcode = '" + FormatSqlText(rstempcode) + "'")
            If Not ReadDataItem.Read Then
                giftvalid = wslitnull
                giftmessage = geterrtext(wsgiftcode1)
            Else
                ' Status 4 and status 1 are rejected with different messages. Any other status
                ' accepts the code and takes its giftamt as the starting amount.
                Select Case CInt(ReadDataN2("giftstatus"))
                    Case 4
                        giftmessage = geterrtext(wsgiftcode2)
                        giftvalid = wslitnull
                    Case 1
                        giftmessage = geterrtext(wsgiftcode1)
                        giftvalid = wslitnull
                    Case Else
                        rstempamt = ReadDataN2("giftamt")
                        giftvalid = wslitok
                End Select
            End If
            CloseData()

            ' An empty code overrides whatever the lookup decided and becomes blank, with no
            ' message, so the clearing step at the end still runs.
            If rstempcode = "" Then
                giftmessage = ""
                giftvalid = wslitblank
            End If

            If rstempamt > 0 And giftvalid = wslitok Then
                Dim cartids As String
                ' Limits the second query to rows of this code that have no cart or belong to the
                ' current cart.
                If getcookie(wsshoppingcartid) = "" Then
                    cartids = " and (cartid is null or cartid = '')"
                Else
                    cartids = " and (cartid is null or cartid = " + FormatSqlText(getcookie(wsshoppingcartid)) + ")"
                End If
                OpenDataReader("select giftamt from giftcode where giftcode = '" + FormatSqlText(rstempcode) + "'" + cartids)
                ' Sums the positive giftamt values of the matched rows and subtracts the total,
                ' rounded to 2 places. For example, 50 with matched rows of 20 and 10 leaves 20.
                Do While ReadDataItem.Read
                    Dim stempamt As Double = ReadDataN2("giftamt")
                    If stempamt > 0 Then GCRedeemed = GCRedeemed + stempamt
                Loop
                rstempamt = Math.Round(rstempamt - GCRedeemed, 2)
                CloseData()
            End If

            ' On success, saves "code;amount" as a cookie and, when the cart id is numeric, passes
            ' the amount, code and cart id to stp_SetCartGiftcodeAmount.
            If giftvalid = wslitok And rstempamt > 0 Then
                giftmessage = geterrtext(wsgiftcode3)
                saveCookie(wsgiftinfo, rstempcode + ";" + CStr(rstempamt), 0)
                'save amount to the cart
                If IsNumeric(getcookie(wsshoppingcartid)) Then
                    Dim strsql As String = "stp_SetCartGiftcodeAmount " & CStr(rstempamt) _
                    & "," & FormatSqlText(rstempcode) & "," + getcookie(wsshoppingcartid)
                    sqlexecute(strsql)

                End If
                dGiftamt = rstempamt
                sGiftcode = rstempcode
            End If

            ' A valid code with nothing left becomes invalid, so the block below clears the cookie
            ' and the cart amount.
            If giftvalid = wslitok And rstempamt <= 0 Then
                giftmessage = geterrtext(wsgiftcode2)
                giftvalid = wslitnull
            End If

            ' Both invalid and blank outcomes remove the gift cookie and set the cart's gift
            ' amount to null.
            If giftvalid = wslitnull Or giftvalid = wslitblank Then
                removeCookie(wsgiftinfo)
                If IsNumeric(getcookie(wsshoppingcartid)) Then
                    Dim strsql As String = "exec stp_SetCartGiftcodeAmount null," + getcookie(wsshoppingcartid)
                    sqlexecute(strsql)
                End If
            End If
        End If 'not checkchr
    End Sub

    ''' <summary>
    ''' A numeric order id writes to the row matching both order and cart. Otherwise the open order
    ''' for the cart is updated, or a new orders row is created with zero and blank defaults.
    ''' </summary>
    Public Sub applyordernotes(fcartid As String, forderid As String, fnotes3 As String)
        If notes3en = 1 Then
            ' Holds the open order's id, or 0 when the cart has none, which selects the insert
            ' branch.
            Dim xorderid
            If IsNumeric(forderid) Then
                OpenDataWriter("orders where orderid = " + forderid + " and cartid = '" + FormatSqlText(fcartid) + "'")
                AddFormData("notes3", fnotes3, getsystext(wslitmax255), wslitnum, 0, 255)
            Else
                OpenDataReader("select orderid from orders where cartid = '" + FormatSqlText(fcartid) + "' and cartidstatus < 4")
                If ReadDataItem.Read Then
                    xorderid = ReadDataN("orderid")
                Else
                    xorderid = 0
                End If
                CloseData()

                If xorderid > 0 Then
                    OpenDataWriter("orders where orderid = " & xorderid)
                    AddFormData("notes3", fnotes3, getsystext(wslitmax255), wslitnum, 0, 255)
                Else
                    OpenDataWriter("orders")
                    AddFormData("notes3", fnotes3, getsystext(wslitmax255), wslitnum, 0, 255)
                    'blank out
                    AddData("cartid", fcartid, wslitnum)
                    AddData("ordertotal", 0, wslitnull)
                    AddData("occurtime", 0, wslitinum)
                    AddData("chargetotal", 0, wslitnull)
                    AddData("affiliate_id", 0, wslitinum)
                    AddData("note", "", wslitnum)
                    AddData("loyaltykeyplus", 0, wslitnull)
                    AddData("thirdpartytotal", "", wslitnum)
                    AddData("operator", "", wslitnum)
                End If

            End If
            ' SaveData runs only when formerror is empty.
            If formerror = "" Then SaveData()
        End If
    End Sub

    ''' <summary>
    ''' Returns the cached sNotes3 when the order id is numeric and the cache is non-empty.
    ''' Otherwise it reads the first matching orders row, and returns "" when notes are disabled or
    ''' no row exists.
    ''' </summary>
    Public Function getordernotes(fcartid As String, forderid As String) As String
        If notes3en = 1 Then
            If IsNumeric(forderid) And Len(sNotes3) > 0 Then
                getordernotes = sNotes3
            Else
                If IsNumeric(forderid) Then
                    OpenDataReader("select notes3 from orders where orderid = " + forderid)
                    If ReadDataItem.Read Then
                        getordernotes = ReadData("notes3")
                    Else
                        getordernotes = ""
                    End If
                    CloseData()
                Else
                    OpenDataReader("select notes3 from orders where cartid = " + FormatSqlText(fcartid) + " and cartidstatus < 4")
                    If ReadDataItem.Read Then
                        getordernotes = ReadData("notes3")
                    Else
                        getordernotes = ""
                    End If
                    CloseData()
                End If
            End If
        Else
            getordernotes = ""
        End If
    End Function
    ''' <summary>
    ''' Removes the cart's open orders rows, which are the ones applyordernotes creates, and only
    ''' for a numeric cart id.
    ''' </summary>
    Public Sub removetempnotes(fcartid As String)
        If notes3en = 1 And IsNumeric(fcartid) Then
            sqlexecute("delete from orders where cartid = " + fcartid + " and cartidstatus < 4")
        End If

    End Sub

    ''' <summary>
    ''' Gets the order's cart and its non-negative giftamt, with 0 when no row matches. It then
    ''' compares that amount with the first giftcode row for the cart.
    ''' </summary>
    Public Sub updategcstatus(forderid As String)
        If Not IsNumeric(forderid) Then Exit Sub
        Dim cartid As String = ""
        OpenDataReader("select cartid from orders where orderid = " + forderid)
        If ReadDataItem.Read Then cartid = ReadData("cartid")
        CloseData()
        If cartid = "" Then Exit Sub
        Dim pordergiftamt As Double
        OpenDataReader("select giftamt from orders where orderid = " & forderid & " and cartid = " & FormatSqlText(cartid) & " and giftamt>=0")
        If ReadDataItem.Read Then
            pordergiftamt = ReadDataN2("giftamt")
        Else
            pordergiftamt = 0
        End If
        CloseData()
        ' The code amount exceeding the order's gives status 3; otherwise status 4, which
        ' applygiftcode later rejects. Code 50 against order 30 gives 3, and 50 against 50 gives
        ' 4. No giftcode row leaves 0, and every giftcode row for the cart is updated.
        Dim scodestatus As Integer = 0
        OpenDataReader("select giftamt from giftcode where cartid = " + FormatSqlText(cartid))
        If ReadDataItem.Read Then
            If ReadDataN2("giftamt") > pordergiftamt Then
                scodestatus = 3
            Else
                scodestatus = 4
            End If
        End If
        CloseData()

        sqlexecute("update giftcode set giftstatus = " + CStr(scodestatus) + " where cartid = " + FormatSqlText(cartid))
    End Sub

	''' <summary>
	''' Missing rows count as 0, and only the first orders row is read. For example, an amount of
	''' 100 with an order using 40 returns 60.
	''' </summary>
	Public Function getGCBalance(fgiftcode As String) As Double
		'gets the balance of the giftcode i.e. the initialvalue - the amount used
		OpenDataReader("select giftamt from GiftCode where giftcode = '" + FormatSqlText(fgiftcode) + "'")
        Dim ibalance As Double
		If ReadDataItem.Read Then
			ibalance = ReadDataN2("giftamt")
		Else
			ibalance = 0
		End If
		CloseData()

		Dim dused As Double
		OpenDataReader("select giftamt from Orders where giftcode = '" + FormatSqlText(fgiftcode) + "'")
		If ReadDataItem.Read Then
			dused = ReadDataN2("giftamt")
		Else
			dused = 0
		End If
		CloseData()

		getGCBalance = ibalance - dused
	End Function

	''' <summary>
	''' Rows are buffered in lists and the reader is closed before the loop, so getOrderVariables
	''' runs with no reader open.
	''' </summary>
	Public Function getGCRedeemed(fgiftcode As String) As Double
        'gets the amount redeemed from the order
        Dim igiftamt As New ArrayList
        Dim iordertotal As New ArrayList
        Dim iorderid As New ArrayList
        Dim ix As Double

        OpenDataReader("select o.orderid,o.ordertotal,g.giftamt from giftcode as g inner join orders as o on o.giftcode=g.giftcode where g.giftcode = '" + FormatSqlText(fgiftcode) + "'")
        Do While ReadDataItem.Read
            igiftamt.Add(ReadDataN2("giftamt"))
            iorderid.Add(ReadDataN2("orderid"))
            iordertotal.Add(ReadDataN2("ordertotal"))
        Loop
        CloseData()

        Dim rst As Double = 0
        For ix = 0 To iorderid.Count - 1
            If iorderid.Item(ix) > 0 Then
                getOrderVariables("", iorderid.Item(ix), "")
                ' When a recorded gift amount is larger than dOrdertotal after getOrderVariables,
                ' stp_SetCartGiftcodeAmount is called with that total.
                If igiftamt.Item(ix) > dOrdertotal Then
                    'update giftamount
                    sqlexecute("stp_SetCartGiftcodeAmount " & CStr(dOrdertotal) & "," & iordertotal.Item(ix) & "," & iorderid.Item(ix))
                End If
            End If
        Next

        ' The result is the giftamt of the first orders row using the code, or 0 when none exists.
        OpenDataReader("select giftamt from Orders where giftcode = '" + FormatSqlText(fgiftcode) + "'")
        If ReadDataItem.Read Then
            rst = ReadDataN2("giftamt")
        End If
        CloseData()
        getGCRedeemed = rst
    End Function

	''' <summary>
	''' Delegates the hashing to MasterFunctions.captchahash_EncryptedValue.
	''' </summary>
	Public Function captchahash(ByVal strin As String) As String
		captchahash = MasterFunctions.captchahash_EncryptedValue(strin)
	End Function

	''' <summary>
	''' Other values come back as their text, for example 5 becomes "5".
	''' </summary>
	Public Function checkNull(ByVal xstrin) As String
		' Returns an empty string if null
		checkNull = xstrin & ""
	End Function

	''' <summary>
	''' Values other than DBNull are converted to Double implicitly, so a non-numeric string raises
	''' an InvalidCastException.
	''' </summary>
	Public Function checkNullN(ByVal nstrin) As Double
		' Returns 0 if null
		If IsDBNull(nstrin) Then
			checkNullN = 0
		Else
			checkNullN = nstrin
		End If
	End Function

End Class
End Namespace
