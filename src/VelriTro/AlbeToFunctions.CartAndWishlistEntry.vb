Imports System.Data.SqlClient
Imports System.Web.HttpContext
Imports System.Web.Mail
Imports System.Text
Imports System.Web.UI
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits Page

    Public Function getrequest(ByVal strin As String) As String
        Dim okflag As Boolean
        If Not Current.Request.Form(strin) Is Nothing Then
            getrequest = Current.Request.Form(strin)
        ElseIf Not Current.Request.QueryString(strin) Is Nothing Then
            getrequest = Current.Request.QueryString(strin)
        Else
            getrequest = ""
        End If
        okflag = True
        If Right(strin, 2) = "id" And Not getrequest = "" Then
            If strin = "patternid" Then
                If InStr(getrequest, "delete") > 0 Or InStr(getrequest, "insert") > 0 Or InStr(getrequest, "update") > 0 Or InStr(getrequest, "drop") > 0 Then
                    okflag = False
                End If
            Else
                If Not IsNumeric(getrequest) Then okflag = False
                If Not checkBigInt(getrequest) Then okflag = False
            End If
        ElseIf LCase(strin) = "sortorder" Or LCase(strin) = "sortby" Or LCase(strin) = "stext" Then
            If InStr(getrequest, "=") > 0 Or InStr(getrequest, "<") > 0 Or InStr(LCase(getrequest), "delete") > 0 Or InStr(LCase(getrequest), "drop") > 0 Or InStr(LCase(getrequest), "insert") > 0 Or InStr(LCase(getrequest), "--") > 0 Or InStr(LCase(getrequest), "sysobjects") > 0 Or InStr(LCase(getrequest), "master.") > 0 Or InStr(LCase(getrequest), "xp_") > 0 Or InStr(LCase(getrequest), "gendata") > 0 Or InStr(LCase(getrequest), "backupdb") > 0 Then okflag = False
        End If
        If Not okflag Then getrequest = ""
        If Not okflag Then formerror = "Illegal value in form field " & strin & "."
    End Function

    Public Function checkBigInt(ByVal strin As String) As Boolean
        strin = checkNull(strin)
        If Not IsNumeric(strin) Then
            checkBigInt = False
            Exit Function
        End If
        If strin <> "" Then
            For index As Integer = 1 To Len(strin)
                If Not IsNumeric(Mid(strin, index, 1)) Then
                    checkBigInt = False
                    Exit Function
                End If
            Next
        Else
            checkBigInt = False
            Exit Function
        End If
        checkBigInt = True
    End Function

    Public Function checkInt(ByVal strin As String) As Boolean
        strin = checkNull(strin)
        If Not IsNumeric(strin) Then
            checkInt = False
            Exit Function
        End If
        If strin <> "" Then
            For index As Integer = 1 To Len(strin)
                If Not IsNumeric(Mid(strin, index, 1)) Then
                    checkInt = False
                    Exit Function
                End If
            Next
        Else
            checkInt = False
            Exit Function
        End If
        If Len(strin) > 9 Then
            checkInt = False
        Else
            checkInt = True
        End If
    End Function

    Public Function hasCheckedOut(ByVal scartid As String) As String
        Dim rs As String
        ' See if the shopper has already Checked Out.
        If Not IsNumeric(checkNull(scartid)) Then Return "0"
        OpenDataReader("SELECT cartOrderDate FROM cart WHERE cartCompleted<>0 AND cartID=" & checksqlT(scartid) & StringTable.GetString(108538))
        If CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)) Then
            rs = ReadData("cartOrderDate")
        Else
            rs = ""
        End If
        CloseData()
        If rs = "30Dec1899" Or rs = "" Then
            hasCheckedOut = "0"
        Else
            hasCheckedOut = "1"
        End If
    End Function

    Public Function additemtowishlist(ByVal vcartid As String) As Integer
        additemtowishlist = AddDatatocarts(vcartid, "wishlist")
    End Function

    Public Function additemtocart(ByVal vcartid As String) As Integer
        If IsNumeric(getrequest("buywishlistid")) Then
            additemtocart = buywishlistitem(vcartid, getrequest("buywishlistid"))
        Else
            ResetOrderShipping()
            additemtocart = AddDatatocarts(vcartid, "cart")
        End If
    End Function

    Public Function buywishlistitem(ByVal scartid As String, ByVal swishid As String) As Integer
        Dim pordItemID As Integer, pQuantity As Double, cartoption As Integer
        Dim cartid As Object
        Dim cartPrice, cartQuantity, prodname, cartdiscount, cartOptions, cartGNames, cartGIDs, cartInvoiceText, cartType As ArrayList
        setPDshopculture()
        cartid = checksqlT(scartid)
        swishid = checksqlN(swishid)
        OpenDataReader("SELECT * FROM cart WHERE cartCompleted=0 AND cartOrdernum='wishlist" & swishid & "' AND cartOrderDate='" & swishid & "'")
        prodname = New ArrayList
        cartPrice = New ArrayList
        cartQuantity = New ArrayList
        cartdiscount = New ArrayList
        cartGNames = New ArrayList
        cartOptions = New ArrayList
        cartGIDs = New ArrayList
        cartInvoiceText = New ArrayList
        cartType = New ArrayList
        While CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get))
            prodname.Add(ReadDataN2("prodid"))
            cartPrice.Add(ReadDataN2("cartUnitPrice"))
            cartQuantity.Add(ReadDataN2("cartQuantity"))
            cartdiscount.Add(ReadDataN2(StringTable.GetString(31373)))
            cartGNames.Add(ReadData("cartOptGName"))
            cartOptions.Add(ReadData("cartOptName"))
            cartGIDs.Add(ReadData("optGrpID"))
            cartInvoiceText.Add(ReadData("cartInvoiceText"))
            cartType.Add(ReadDataN2("cartType"))
        End While
        CloseData()
        For index As Integer = 0 To prodname.Count - 1
            OpenDataWriter("cart")
            AddData("cartOrderID", scartid, "id")
            AddData("prodid", prodname(index), "id")
            AddData("cartUnitPrice", cartPrice(index), "d")
            pQuantity = cartQuantity(index)
            If pQuantity = 0 Then pQuantity = 1
            AddData("cartQuantity", pQuantity, "n")
            AddData(StringTable.GetString(31373), cartdiscount(index), "d")
            AddData("cartOptGName", cartGNames(index), "id")
            AddData("cartOptName", cartOptions(index), "id")
            If index = 0 Then
                AddData("cartGiftCertID", 0, "n")
            Else
                AddData("cartGiftCertID", pordItemID, "n")
            End If
            AddData("optGrpID", cartGIDs(index), "id")
            AddData("cartInvoiceText", cartInvoiceText(index), "id")
            AddData("cartType", cartType(index), "n")
            cartoption = CInt(SaveData())
            If index = 0 Then pordItemID = cartoption
        Next
        buywishlistitem = pordItemID
    End Function

End Class
End Namespace
