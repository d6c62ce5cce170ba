' Sends a card payment request to a remote gateway and tracks how many payment attempts a cart or
' client address has made. Authorizenet reads gateway settings and credentials through paired
' open, ReadData and CloseData calls, then builds a delimited post string from order, billing and
' shipping fields held in class-level state. It posts that string through httppost and copies
' selected response positions into the anresponse fields, recording problems in formerror.
' doTransactionCount compares stored attempt counts with maxiptrx and maxtrx before a charge.
' linkorderdetail attaches order and customer ids to rows matched by cart id.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.net
Imports System.io
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns True only when the post succeeds, the reply splits into at least 11 parts, and the
    ''' first part is at most one character long; every other path returns False with formerror set.
    ''' </summary>
    Public Function Authorizenet() As Boolean
        Dim success As Boolean
        If Not MasterFunctions.isFeatureReady(StringTable.GetString(158919)) Then
            ' Appends to formerror here, while the later failure paths replace it.
            formerror = formerror & StringTable.GetString(193456) & MasterFunctions.notreadymessage
            success = False
        Else
            ' Each settings section is read between its own open call and CloseData, so the second
            ' section is opened only after the first reader is closed.
            OpenSetupDataReader(StringTable.GetString(1497), StringTable.GetString(29212))
            Dim customUrl, useCustomUrl, transType, paymentMethod, authMode, loginId, tranKey, password As String
            Dim gatewayName As String = ReadData(StringTable.GetString(29212))
            authMode = ReadData(StringTable.GetString(193555))
            ' authtest is a class-level field rather than a local, so its value stays on the
            ' instance after this call.
            authtest = ReadData(StringTable.GetString(172570))
            useCustomUrl = ReadData(StringTable.GetString(193568))
            customUrl = ReadData(StringTable.GetString(193591))
            paymentMethod = ReadData(StringTable.GetString(193610))
            transType = ReadData(StringTable.GetString(193627))
            If transType = "" Then
                transType = StringTable.GetString(193648)
            End If
            CloseData()
            OpenSetupDataReader(StringTable.GetString(21905), StringTable.GetString(32455))
            loginId = ReadData(StringTable.GetString(32273))
            tranKey = ReadData(StringTable.GetString(32256))
            password = ReadData(StringTable.GetString(32292))
            CloseData()
            ' The same authdelim value is sent in the request and later used to split the reply,
            ' so the two stay in step.
            authdelim = StringTable.GetString(45309)
            If authver <> StringTable.GetString(172702) Or gatewayen <> StringTable.GetString(486) Then
                formerror = StringTable.GetString(193673)
                success = False
            Else
                If paymentMethod = "" Then
                    paymentMethod = StringTable.GetString(164332)
                End If
                Dim idx As Integer
                Dim responseParts As Array
                Dim postUrl As String
                ' The custom URL is used only when the flag equals the same string that enables
                ' test mode and the gateway.
                If useCustomUrl = StringTable.GetString(486) Then
                    postUrl = customUrl
                Else
                    postUrl = StringTable.GetString(193726)
                End If
                Dim postData As String = StringTable.GetString(193827)
                postData &= StringTable.GetString(193854)
                postData = postData & StringTable.GetString(193891) & authdelim
                postData &= StringTable.GetString(193920)
                If authtest = StringTable.GetString(486) Then
                    postData &= StringTable.GetString(193949)
                Else
                    postData &= StringTable.GetString(193990)
                End If
                postData = postData & StringTable.GetString(194033) & loginId
                ' authMode picks which credential is sent: the transaction key on a match,
                ' otherwise the password.
                If authMode = StringTable.GetString(194052) Then
                    postData = postData & StringTable.GetString(194061) & tranKey
                Else
                    postData = postData & StringTable.GetString(194086) & password
                End If
                ' CStr formats the numbers with the thread's current culture settings.
                postData = postData & StringTable.GetString(194111) & CStr(dOrdergrandtotal)
                postData = postData & StringTable.GetString(194132) & sCcardno
                Dim response As String
                ' Only the last two characters of the year are sent; for example, "2027" becomes
                ' "27", and a year shorter than two characters is sent whole.
                postData = postData & StringTable.GetString(194157) & sExpmonth & StringTable.GetString(2142) & Right(sExpyear, 2)
                ' Appending "" turns Nothing into an empty string, so a null or empty code leaves
                ' the field out.
                If sCccode & "" <> "" Then
                    postData = postData & StringTable.GetString(194182) & sCccode
                End If
                postData = postData & StringTable.GetString(194209) & transType
                postData = postData & StringTable.GetString(194226) & paymentMethod
                ' Free-text name and address values pass through fixDelim, but numeric values and
                ' sCcardno, sExpmonth, sCccode and sIpaddr are appended unchanged.
                postData = postData & StringTable.GetString(194261) & fixDelim(storename) & StringTable.GetString(194292) & CStr(iOrderno)
                postData = postData & StringTable.GetString(194309) & CStr(iOrderno)
                postData = postData & StringTable.GetString(194340) & CStr(iCustomerid)
                postData = postData & StringTable.GetString(194363) & fixDelim(sBillFirstname)
                postData = postData & StringTable.GetString(194392) & fixDelim(sBillLastname)
                postData = postData & StringTable.GetString(194419) & fixDelim(sBillstreet1)
                postData = postData & StringTable.GetString(194442) & fixDelim(sBillcity)
                postData = postData & StringTable.GetString(194459) & fixDelim(sBillstate)
                postData = postData & StringTable.GetString(194478) & fixDelim(sBillZip)
                postData = postData & StringTable.GetString(194493) & fixDelim(sBillcountry)
                postData = postData & StringTable.GetString(194516) & fixDelim(sBillPhone)
                postData = postData & StringTable.GetString(194535) & fixDelim(sBillEmail)
                postData = postData & StringTable.GetString(194554) & fixDelim(sShipFirstname)
                postData = postData & StringTable.GetString(194599) & fixDelim(sShipLastname)
                postData = postData & StringTable.GetString(194642) & fixDelim(sShipstreet1)
                postData = postData & StringTable.GetString(194681) & fixDelim(sShipcity)
                postData = postData & StringTable.GetString(194714) & fixDelim(sShipstate)
                postData = postData & StringTable.GetString(194749) & fixDelim(sShipzip)
                postData = postData & StringTable.GetString(194780) & fixDelim(sShipcountry)
                postData = postData & StringTable.GetString(194819) & CStr(dTaxtotal)
                postData = postData & StringTable.GetString(194834) & CStr(dCarrierrate)
                postData = postData & StringTable.GetString(194857) & sIpaddr
                ' If the post throws, the function returns at once, so httpresponse and the
                ' anresponse fields keep whatever values they already held.
                Try
                    response = httppost(postUrl, postData)
                    httpresponse = response
                Catch ex As Exception
                    formerror = StringTable.GetString(194888) & ex.Message
                    success = False
                    Return success
                End Try
                ' Split on an empty reply gives a one-element array, so UBound is 0 and the length
                ' check below fails.
                responseParts = Split(response, authdelim)
                ' Only positions 0, 2 to 6, 11, 37 and 38 are copied, into fields numbered one
                ' higher. Positions past UBound are never assigned, so a short reply leaves fields
                ' such as anresponse38 unchanged.
                For idx = 0 To UBound(responseParts)
                    If idx = 0 Then
                        anresponse1 = CStr(responseParts(idx))
                    End If
                    If idx = 2 Then
                        anresponse3 = CStr(responseParts(idx))
                    End If
                    If idx = 3 Then
                        anresponse4 = CStr(responseParts(idx))
                    End If
                    If idx = 4 Then
                        anresponse5 = CStr(responseParts(idx))
                    End If
                    If idx = 5 Then
                        anresponse6 = CStr(responseParts(idx))
                    End If
                    If idx = 6 Then
                        anresponse7 = CStr(responseParts(idx))
                    End If
                    If idx = 11 Then
                        anresponse12 = CStr(responseParts(idx))
                    End If
                    If idx = 37 Then
                        anresponse38 = CStr(responseParts(idx))
                    End If
                    If idx = 38 Then
                        anresponse39 = CStr(responseParts(idx))
                    End If
                Next
                ' For example, 40 parts with a first part of "1" succeed, while 8 parts or a first
                ' part of "10" fail. On failure six fields are cleared, but anresponse3,
                ' anresponse12 and anresponse38 are kept.
                If UBound(responseParts) < 10 Or Len(checkNull(anresponse1)) > 1 Then
                    formerror = StringTable.GetString(194931)
                    anresponse1 = ""
                    anresponse4 = ""
                    anresponse6 = ""
                    anresponse39 = ""
                    anresponse5 = ""
                    anresponse7 = ""
                    success = False
                Else
                    success = True
                End If
            End If
        End If
        Return success
    End Function

    ''' <summary>
    ''' Returns the initial status string unless a count goes over its limit, in which case it
    ''' returns the limit string. The stored cart count is raised only when the attempt is allowed.
    ''' </summary>
    Public Function doTransactionCount() As String
        Dim ipAddr As String
        Dim cartId As String = getcookie(StringTable.GetString(112868))
        Dim result As String
        Dim ipCount As Integer
        Dim cartCount As Integer = 1
        ipCount = 1
        Dim status As String = StringTable.GetString(195231)
        Dim cartNumber As Long
        ' A cart cookie that is not a whole number returns the initial status without reading or
        ' writing any counts.
        If Not Long.TryParse(cartId, cartNumber) Then
            result = status
        Else
            ' The address limit applies only when maxiptrx is positive. Appending "" turns a
            ' missing server variable into an empty string.
            If maxiptrx > 0 Then
                ipAddr = HttpContext.Current.Request.ServerVariables(StringTable.GetString(9321)) & ""
                OpenDataReader(StringTable.GetString(195240) & FormatSqlText(ipAddr) & StringTable.GetString(24349))
                ' CallByName calls, at run time, the method named by the string on ReadDataItem.
                ' When that call returns True, the count becomes the stored value plus one;
                ' otherwise it stays at 1. For example, a stored value of 3 with maxiptrx set to 3
                ' gives ipCount 4, which is over the limit.
                If CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Method)) Then
                    ipCount = CInt(CDbl(ReadDataN(StringTable.GetString(195355))) + 1)
                End If
                CloseData()
                If ipCount > maxiptrx Then
                    status = StringTable.GetString(195368)
                End If
            End If
            ' The cart count is read even when the address check has already set the limit status.
            OpenDataReader(StringTable.GetString(195377) & CStr(cartNumber))
            If CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Method)) Then
                cartCount = CInt(CDbl(ReadDataN(StringTable.GetString(195355))) + 1)
            End If
            CloseData()
            ' A maxtrx of zero or less turns off the cart limit.
            If maxtrx > 0 AndAlso cartCount > maxtrx Then
                status = StringTable.GetString(195368)
            End If
            ' The new count is written only for an allowed attempt. The address count is never
            ' written here.
            If status = StringTable.GetString(195231) Then
                sqlexecute(StringTable.GetString(195482) & CStr(cartCount) & StringTable.GetString(21678) & CStr(cartNumber))
            End If
            result = status
        End If
        Return result
    End Function

    ''' <summary>
    ''' Exits without any change when zorderid is not a whole number. The customer id is included in
    ''' the update only when scustomerid parses, and the cart id passes through FormatSqlText in
    ''' both cases.
    ''' </summary>
    Public Sub linkorderdetail(ByVal scartid As String, ByVal scustomerid As String, ByVal zorderid As String)
        Dim orderId As Long
        If Not Long.TryParse(zorderid, orderId) Then
            Exit Sub
        End If
        Dim customerId As Long
        If Long.TryParse(scustomerid, customerId) Then
            sqlexecute(StringTable.GetString(195537) & CStr(orderId) & StringTable.GetString(195600) & CStr(customerId) & StringTable.GetString(195627) & FormatSqlText(scartid) & StringTable.GetString(24349))
        Else
            sqlexecute(StringTable.GetString(195537) & CStr(orderId) & StringTable.GetString(195658) & FormatSqlText(scartid) & StringTable.GetString(24349))
        End If
    End Sub
End Class
End Namespace
