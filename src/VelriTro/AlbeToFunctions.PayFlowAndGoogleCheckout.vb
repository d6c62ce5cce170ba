' Builds name-value requests for a Payflow gateway, posts them, and parses the reply into shared
' page fields, either to get a secure token or to charge a card directly; also holds inert Google
' Checkout stubs and small admin-page helpers. Both Payflow methods open, read and close one setup
' section before opening the next. They read billing, order and card fields set elsewhere on the
' page, and write results back to fields such as ppsecuretoken, sCctrxid, sCcapproval and
' formerror. The helpers return HTML fragments: a menu stylesheet, a version label, a bracketed
' field caption and a time string.
Imports System.Web.UI
Imports System.Data
Imports System.Data.OleDb
Imports System.Math
Imports System.Text
Imports WELMENIX
Imports App.Resources
Namespace VelriTro
Partial Public Class AlbeToFunctions
Inherits Page

#Region "PAYPAL"
''' <summary>
''' Returns the gateway RESULT value for a token request and stores the token the gateway returns in
''' ppsecuretoken; "0" is the only value that leaves formerror untouched.
''' </summary>
Function getPayFlowToken() As String
	Dim serror As String = ""
	Dim result As String = ""
	Dim stestenv As String = ""
	getPayFlowToken = ""
	'get setup info 
	OpenSetupDataReader("setupxml","Core")
	Dim sPayPalEmail As Object = ReadData("PayPalEmail")
	Dim dOrderSubtotal As Object = ReadData("Ordersubtotal")
	Dim dOrderTax As Object = ReadData("Ordertax")
	Dim vteststore As Object = ReadData("testmode")
	CloseData()
	OpenSetupDataReader("setupxml","PPC")
	Dim sPPCAABUserid As Object = ReadData("PPCAABUserid")
	CloseData()
	' stestenv stays empty when testmode matches neither compared value, and an empty value is
	' still sent.
	If vteststore = "TRUE" Then
			stestenv = "TRUE"
	End If
	If vteststore = StringTable.GetString(233429) Then
			stestenv = "FALSE"
	End If
	Dim strbldr As New StringBuilder()
	strbldr.Append(StringTable.GetString(233465) & doPayFlowEncode(sPayPalEmail))
	strbldr.Append(StringTable.GetString(233476) & doPayFlowEncode(sPPCAABUserid))
	strbldr.Append(StringTable.GetString(237594) & doPayFlowEncode(sPayPalEmail))
	strbldr.Append(StringTable.GetString(237611) & doPayFlowEncode(dOrderSubtotal))
	strbldr.Append(StringTable.GetString(237630) & doPayFlowEncode(stestenv))
	strbldr.Append(StringTable.GetString(237649) & doPayFlowEncode(sBillEmail))
	strbldr.Append(StringTable.GetString(237676) & doPayFlowEncode(sBillFirstname))
	strbldr.Append(StringTable.GetString(237711) & doPayFlowEncode(sBillLastname))
	strbldr.Append(StringTable.GetString(237744) & doPayFlowEncode(sBillstreet1))
	strbldr.Append(StringTable.GetString(237773) & doPayFlowEncode(sBillstreet2))
	strbldr.Append(StringTable.GetString(237804) & doPayFlowEncode(sBillcity))
	strbldr.Append(StringTable.GetString(237829) & doPayFlowEncode(sBillstate))
	strbldr.Append(StringTable.GetString(237856) & doPayFlowEncode(sBillZip))
	strbldr.Append("&AMT=" & doPayFlowEncode(dOrdergrandtotal))
	strbldr.Append(StringTable.GetString(237879) & doPayFlowEncode(dOrderTax))
	strbldr.Append(StringTable.GetString(237140) & doPayFlowEncode(iOrderno))
	strbldr.Append(StringTable.GetString(237157))
	strbldr.Append("&CREATESECURETOKEN=Y")
    ' The token id is the first 35 characters of the random sequence (fewer if it is shorter) and
    ' is kept in ppsecuretokenid for later use outside this method.
    ppsecuretokenid = Left(getlongrandseq(), 35)
    ' Order id, order number and PayPal email are joined as text before hashing, so order id 12
    ' and order number 1005 give "121005" followed by the email.
    Dim spsverification As String = MasterFunctions.md5hash((iOrderid & iOrderno) & sPayPalEmail)
	strbldr.Append("&SECURETOKENID=" & doPayFlowEncode(ppsecuretokenid))
	strbldr.Append("&PYMTUPLOAD=" & doPayFlowEncode(spsverification))
	strbldr.Append(StringTable.GetString(237987) & doPayFlowEncode(StringTable.GetString(238002)))
	strbldr.Append(StringTable.GetString(238037) & doPayFlowEncode(iOrderid))
	' If Environment matches neither compared value, no post is made and the response parsers run
	' against the literal "Y" instead of a gateway reply.
	Dim result1 As String = "Y"
	If Environment = StringTable.GetString(172763) Then
		result1 = MasterFunctions.payflow_httppost(StringTable.GetString(238052),strbldr.ToString())
	ElseIf Environment = StringTable.GetString(172778) Then
		result1 = MasterFunctions.payflow_httppost(StringTable.GetString(238125),strbldr.ToString())
	End If
	' The returned RESULT and the stored SECURETOKEN both come from the same response text.
	getPayFlowToken = getPayFlowNVP("RESULT",result1)
	ppsecuretoken = getPayFlowNVP("SECURETOKEN",result1)
	serror = getPayFlowNVP(StringTable.GetString(238222),result1)
	result = getPayFlowNVP(StringTable.GetString(235745),result1)
	' Any RESULT other than "0", including an empty one, puts the message and result code into
	' formerror as an HTML fragment.
	If getPayFlowToken <> "0" Then
    	formerror = StringTable.GetString(235770) & serror & " - " & getPayFlowToken & "]</span> "
	End If
End Function
''' <summary>
''' Charges the card in sCcardno directly and returns the gateway RESULT, filling the transaction id
''' and approval code from the reply; unlike the token request, it sends card number, expiry and
''' CVV2 and no second street line.
''' </summary>
Function doPayFlowPayment() As String
	Dim serror As String = ""
	Dim result As String = ""
	Dim stestenv As String = ""
	doPayFlowPayment = ""
	' The feature check runs before any setup read, so a blocked call returns early with no
	' request sent and no response fields changed.
	If MasterFunctions.isFeatureReady("Payflow") = False Then
		 Me.formerror = "Feature Access Error<br>" & MasterFunctions.notreadymessage
		 doPayFlowPayment = StringTable.GetString(25518)
		 Exit Function
	End If
	'get setup info 
	OpenSetupDataReader("setupxml","Core")
	Dim sPayPalEmail As Object = ReadData("PayPalEmail")
	Dim dOrderTax As Object = ReadData("Ordertax")
	Dim vteststore As Object = ReadData("testmode")
	Dim dOrderSubtotal As Object = ReadData("Ordersubtotal")
	CloseData()
	OpenSetupDataReader("setupxml","PPC")
	Dim sPPCAABUserid As Object = ReadData("PPCAABUserid")
	CloseData()
	If vteststore = "TRUE" Then
			stestenv = "TRUE"
	End If
	If vteststore = StringTable.GetString(233429) Then
			stestenv = "FALSE"
	End If
	Dim strbldr As New StringBuilder()
	strbldr.Append(StringTable.GetString(233465) & doPayFlowEncode(sPayPalEmail))
	strbldr.Append(StringTable.GetString(233476) & doPayFlowEncode(sPPCAABUserid))
	strbldr.Append(StringTable.GetString(237594) & doPayFlowEncode(sPayPalEmail))
	strbldr.Append(StringTable.GetString(237611) & doPayFlowEncode(dOrderSubtotal))
	strbldr.Append(StringTable.GetString(237630) & doPayFlowEncode(stestenv))
	strbldr.Append(StringTable.GetString(238237) & doPayFlowEncode(StringTable.GetString(21642)))
	strbldr.Append("&ACCT=" & doPayFlowEncode(sCcardno))
	' Expiry is the month followed by the last two characters of the year, so month "07" and year
	' "2027" give "0727"; a year shorter than two characters is used whole.
	strbldr.Append("&EXPDATE=" & doPayFlowEncode(sExpmonth & Right(sExpyear,2)))
	strbldr.Append("&CVV2=" & doPayFlowEncode(sCccode))
	strbldr.Append("&AMT=" & doPayFlowEncode(dOrdergrandtotal))
	strbldr.Append(StringTable.GetString(237879) & doPayFlowEncode(dOrderTax))
	strbldr.Append(StringTable.GetString(237649) & doPayFlowEncode(sBillEmail))
	strbldr.Append(StringTable.GetString(237676) & doPayFlowEncode(sBillFirstname))
	strbldr.Append(StringTable.GetString(237711) & doPayFlowEncode(sBillLastname))
	strbldr.Append(StringTable.GetString(237744) & doPayFlowEncode(sBillstreet1))
	strbldr.Append(StringTable.GetString(237804) & doPayFlowEncode(sBillcity))
	strbldr.Append(StringTable.GetString(237829) & doPayFlowEncode(sBillstate))
	strbldr.Append(StringTable.GetString(237856) & doPayFlowEncode(sBillZip))
	strbldr.Append(StringTable.GetString(237140) & doPayFlowEncode(iOrderno))
	strbldr.Append("&CURRENCY=826")
	strbldr.Append(StringTable.GetString(237157))
	Dim result1 As String = "Y"
	If Environment = StringTable.GetString(172763) Then
		result1 = MasterFunctions.payflow_httppost(StringTable.GetString(238052),strbldr.ToString())
	ElseIf Environment = StringTable.GetString(172778) Then
		result1 = MasterFunctions.payflow_httppost(StringTable.GetString(238125),strbldr.ToString())
	End If
	doPayFlowPayment = getPayFlowNVP("RESULT",result1)
	Dim pnref As Object = getPayFlowNVP("PNREF",result1)
	Dim pptrxid As Object = getPayFlowNVP("PPREF",result1)
	' A non-empty PPREF takes precedence over PNREF as the stored transaction id.
	If pptrxid <> "" Then
		sCctrxid = pptrxid
	Else
		sCctrxid = pnref 
	End If
	sCcapproval = getPayFlowNVP("AUTHCODE",result1)
	serror = getPayFlowNVP("RESPMSG",result1)
	Dim sresult2 As Object = getPayFlowNVP(StringTable.GetString(238222),result1)
	' The error fragment holds both RESPMSG and the second response field, followed by the RESULT
	' code.
	If doPayFlowPayment <> "0" Then
		formerror = StringTable.GetString(238341) & serror & StringTable.GetString(20465) & sresult2 & " - " & doPayFlowPayment & "]</span> "
	End If
End Function
#End Region
''' <summary>
''' Returns an empty string for every cart id.
''' </summary>
Function getgooglecheckoutbutton(fcartid As String) As String
    Dim sButton As String = ""
    Return sButton
End Function
''' <summary>
''' Does nothing and ignores the cart id.
''' </summary>
Sub startGoogleCheckout(fcartid As String)
    Return
End Sub
''' <summary>
''' Returns False for every serial.
''' </summary>
Function doGoogleOrderNotification(fserial As String) As Boolean
    Dim ret As Boolean = False
    Return ret
End Function
''' <summary>
''' Returns an empty string without contacting the URL.
''' </summary>
Function googlehttppost(surl As String, sdata As String) As String
    Dim resp As String = ""
    Return resp
End Function
''' <summary>
''' Builds the admin menu stylesheet in the shared CssBuilder field and returns it wrapped in a
''' style element.
''' </summary>
Function getadminmenustyle() As String
    CssBuilder = New StringBuilder
    ' nav top menu
    CssBuilder.Append(vbCrLf & "<style type=""text/css"">")
    CssBuilder.Append(vbCrLf & ".menuContainer {position:relative; font-family:Arial, verdana, geneva, sans-serif; font-size:9pt; color:#000; padding:0px; margin:0px; width:960px;}")
    CssBuilder.Append(vbCrLf & ".menuContainer ul {margin:0; padding:0 10px 0 0;}")
    CssBuilder.Append(vbCrLf & ".menuContainer ul li {position:relative; z-index:9999; float:left; display:inline; background-color:#04AEEF; color:#FFF; }")
    CssBuilder.Append(vbCrLf & ".menuContainer ul li a {display:block; text-decoration:none;}")

    ' TOP LEVEL
    CssBuilder.Append(vbCrLf & ".menuContainer ul li a  span.topMenu {display:block; text-align:center; margin-left:1px; padding:4px 11px 4px 11px; background-color:#fff; font-size:13px; color:#272f60; cursor:pointer;}")
    CssBuilder.Append(vbCrLf & ".menuContainer ul li:hover > a span.topMenu {background-color:#ccc; color:#272f60;}")
    CssBuilder.Append(vbCrLf & ".menuContainer ul li:hover ul a {background-color:#fff; }")


    ' SUBMENU
    CssBuilder.Append(vbCrLf & ".menuContainer ul li a span.subMenu {display:block; margin-left:0px; padding:4px 4px 4px 10px; background-color:#04AEEF; font-size:11px; color:#fff; cursor:pointer;}")
    CssBuilder.Append(vbCrLf & ".menuContainer ul li a span.subMenu:hover {background-color:#fff; color:#272f60;}")


    ' LEVEL 1
    CssBuilder.Append(vbCrLf & ".menuContainer ul li ul {display:block; position:absolute; left:0; margin:0; padding:0; list-style:none; top:33px; left:0px;}")
    CssBuilder.Append(vbCrLf & ".menuContainer ul li ul li {display:block; position:relative; float:left; height:auto; background-color:#04AEEF;}")
    CssBuilder.Append(vbCrLf & ".menuContainer ul li ul li:hover > a span.subMenu {background-color:#ebebeb;}")
    CssBuilder.Append(vbCrLf & ".menuContainer ul li ul li:hover > a {background-color:#ebebeb;}")


    ' LEVEL 2
    CssBuilder.Append(vbCrLf & ".menuContainer ul li ul li ul {display:block; position:absolute; left:0   ; margin:0; padding:0; list-style:none; top:0px; z-index:-1; }")
    CssBuilder.Append(vbCrLf & ".menuContainer ul li ul li ul li {display:block; position:relative; float:left;; height:auto; background-color:#04AEEF;}")
    CssBuilder.Append(vbCrLf & ".menuContainer ul li ul li ul li:hover > a span.subMenu {background-color:#ebebeb;}")
    CssBuilder.Append(vbCrLf & ".menuContainer ul li ul li ul li:hover > a {background-color:#ebebeb;}")
    CssBuilder.Append(StringTable.GetString(220053))
    CssBuilder.Append(StringTable.GetString(243219))
    CssBuilder.Append(StringTable.GetString(243355))
    CssBuilder.Append(StringTable.GetString(220555))
    CssBuilder.Append(StringTable.GetString(220592))
    CssBuilder.Append(StringTable.GetString(220649))
    CssBuilder.Append(StringTable.GetString(243539))
    CssBuilder.Append(StringTable.GetString(221194))
    CssBuilder.Append(StringTable.GetString(244013))
    CssBuilder.Append(StringTable.GetString(244155))
    CssBuilder.Append(StringTable.GetString(220555))
    CssBuilder.Append(StringTable.GetString(221668))

    CssBuilder.Append(vbCrLf & "</style>")

    Dim ret As String = CssBuilder.ToString()
    ' Clearing the shared builder after copying its text leaves it empty for the next caller, and
    ' the returned string is unaffected.
    CssBuilder.Length = 0
    Return ret
End Function
Function getversionname() As String
    ' Joins pdvername directly to getversion() with no separator.
    Dim topline As String = pdvername & "" & getversion()
    Return topline
End Function
Function getUDaka(vfield As String) As String
    ' The language node is closed before the value is checked, so both return paths leave it
    ' closed.
    openlangnode("UDAKA/" & vfield)
    Dim ret As String = Readlangtag("udfielddisplay")
    closelangnode()
    ' A missing or empty caption returns an empty string rather than an empty bracket span.
    If checkNull(ret) = "" Then
        Return ""
    End If
    ' A caption "Size" becomes " <span style='color:#415364;'>[Size]</span> ", with a space on
    ' each side.
    ret = " <span style='color:#415364;'>[" & ret & "]</span> "
    Return ret
End Function
Function gettimestamp() As String
    ' Holds only the current local time in the culture's long time format, without the date.
    Dim ret As Object = Date.Now.ToLongTimeString
    Return ret
End Function
End Class
End Namespace
