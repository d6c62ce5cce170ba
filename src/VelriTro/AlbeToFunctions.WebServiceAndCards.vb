' Supports a checkout page in three ways: it posts a SOAP envelope to a web service and returns
' the reply text, it loads payment gateway settings into page-level flags that decide which
' payment options show, and it validates or masks card data. CallWebService uses CreateRequest to
' build the POST request and WriteSoapEnvelope to write the body, then blocks until the reply
' arrives. getgatewayoptions reads two setup sections, may rewrite the stored processor list, and
' then sets flags by searching that list for substrings.
Option Strict Off
Option Explicit On 
Imports System.Web
Imports System.Web.UI
Imports System.IO
Imports System.Net
Imports WELMENIX.PDMasterFunctions
Namespace VelriTro
Partial Public Class AlbeToFunctions
Inherits Page

''' <summary>
''' The envelope must be written before BeginGetResponse is called. WriteSoapEnvelope's Using block
''' closes the request stream, which completes the body. Waiting on the handle makes the
''' asynchronous call behave synchronously. _url and _action are ByRef but are only read.
''' </summary>
Public Function CallWebService(ByVal soapEnvelopeXml As Xml.XmlDocument, ByRef _url as String, ByRef _action as String) As String
dim srcString as String
Dim webRequest As HttpWebRequest = CreateRequest(_url, _action)
WriteSoapEnvelope(soapEnvelopeXml, webRequest)
' begin async call to web request.
Dim asyncResult As IAsyncResult = webRequest.BeginGetResponse(Nothing, Nothing)
' suspend this thread until call is complete.
asyncResult.AsyncWaitHandle.WaitOne()
' get the response from the completed web request.
Using webResponse As WebResponse = webRequest.EndGetResponse(asyncResult)
Dim rd as StreamReader = new StreamReader(webResponse.GetResponseStream())
Using rd
srcString = rd.ReadToEnd()
End Using
end using
Return srcString
End Function
''' <summary>
''' Despite its name, soapstr is the endpoint URL handed to Create, and the action travels in the
''' SOAPAction header. Setting POST lets GetRequestStream succeed in WriteSoapEnvelope.
''' </summary>
Private Function CreateRequest(ByVal soapstr as String, ByVal soapaction as String) As HttpWebRequest
  Dim webRequest As HttpWebRequest = HttpWebRequest.Create(soapstr)
  webRequest.Headers.Add("SOAPAction", soapaction)
  webRequest.ContentType = "text/xml"
  webRequest.Accept = "text/xml"
   webRequest.Method = "POST"
  Return webRequest
End Function

Private Sub WriteSoapEnvelope(ByVal soapEnvelopeXml As Xml.XmlDocument, ByVal webRequest As HttpWebRequest)
Using stream As Stream = webRequest.GetRequestStream
soapEnvelopeXml.Save(stream)
End Using
End Sub

Public Sub getgatewayoptions()
OpenSetupDataReader("setupxml","paymentfacilityon")
gatewayen=ReadData("onoff")
dim optionstring as String = ReadData("etselection")
Dim ccvoptions As String = ReadData("ccvoptions")
Dim processorin, ppapiversion As String
Dim pbmoption As String = ReadData("processthecc")
CloseData()
OpenSetupDataReader("setupxml","paymentprocessor")
processorin=ReadData("paymentprocessor")
ppipnen=ReadData("ppipnen")
ppmerchantid=ReadData("ppmerchantid")
ppincontext=ReadDataN("ppincontext")
ppapicurrency=ReadData("ppapicurrency")
Dim processccmode As Object = ReadData("processthecc")
ppapiversion=ReadData("ppapiversion")
authtest=ReadData("authtest")
pfmode=ReadData("pfmode")

ApiSignature = ReadData("cardinalpaswd")
PaymentAction = ReadData("processorid")
CloseData()

If Not MasterFunctions.isFeatureReady("2co") Then processorin = ""
' When an API version is stored, a matching processor list gets a suffix appended and is written
' back with ppapiversion cleared, so the conversion runs once per stored version. For example,
' "authorizenet" with "Classic" becomes "authorizenet,authorizenet-wsdl".
If ppapiversion <> "" Then
If InStr(processorin, "authorizenet") > 0 Then
    If ppapiversion = "Classic" Then
        processorin = processorin & "," & "authorizenet-wsdl"
    End If
    If ppapiversion = "Express-Checkout" Then
        processorin = processorin & "," & "authorizenet-wsdl-paypal"
    End If
End If
OpenSetupDataWriter("setupxml","paymentprocessor")
AddData("paymentprocessor",processorin,"")
AddData("ppapiversion","","")
Dim SaveOK As String = SaveData()
End If

If gatewayen = "2" Then
    OpenSetupDataReader("setupxml","authorizenet")
    _apiUser = ReadData("authloginid")
    ApiPassword = ReadData("authkey")
    CloseData()
    ' Order matters here. ",authorizenet-wsdl-paypal" also contains ",authorizenet-wsdl", and both
    ' contain "authorizenet", so the most specific suffix is tested first. A Classic list whose
    ' processccmode is not "yesaimfields" falls through to AIM.
    if instr(processorin,",authorizenet-wsdl-paypal")>0 then
        processthecc="1"
        showccoption="1"
        authver="Express-Checkout"
    elseif instr(processorin,",authorizenet-wsdl") > 0 AND processccmode = "yesaimfields" then
        processthecc="1"
        showccoption="1"
        authver="Classic"
    elseif instr(processorin,"authorizenet")>0 then
        processthecc="1"
        showccoption="1"
        authver="AIM"
    elseif instr(processorin,"payflowpro")>0 and pfmode = "3" then
        processthecc="1"
        showccoption="1"
        authver="PayflowPro"
    else
        authver=""
    end if

    if instr(processorin,"paypal-api")>0 then
        showppoption="1"
    end if
    if instr(processorin,"2co")>0 then
        show2coption="1"
    end if
    if instr(processorin,"payflowpro")>0 and Not pfmode = "3" then
        showpfoption="1"
    end if
    if instr(processorin,"worldpay")>0 then
        showwpoption="1"
    end if
    if instr(processorin,"linkpoint")>0 then
        showlpoption="1"
    end if
    if instr(processorin,"-cg-")>0 then
        showcgoption="1"
    end if
    if instr(processorin,"fdgg")>0 then
        showfdoption="1"
    end if
    ' This substring also matches the "-paypal" suffix, so both converted list types turn on
    ' showppexpress and override any showppoption set earlier.
    if instr(processorin,",authorizenet-wsdl")>0 then
        showppexpress="1"
        showppoption="0"
    end if
	
	if ppapicurrency = "" then
		ppapicurrency = "USD"
	end if
	
    if authver = "Classic" then
      if processccmode = "yespowerfieldpro" then
       showppexpress="1"
        showppoption="0"
      elseif processccmode = "yesaimfields" then
        showppexpress="1"
        showppoption="0"
      end if
    end if

    if authtest = "2" then
        Environment = "test"
     else
    Environment = "live"
    end if
Else
    authver=""
End If
' These three flags come from the first setup section and are set whether or not the gateway is
' enabled.
If optionstring = "2" Then
showccoption = "1"
End If
If ccvoptions = "2" Then
showccvoption = "1"
End If
If pbmoption = "2" Then
showpbmoption = "1"
End If
end sub

''' <summary>
''' Applies the mod-10 checksum after rejecting non-numeric input. The string is reversed so index 1
''' is the check digit, and index 0 of the array is unused. For example, "79927398713" reversed is
''' "31789372997". Doubling every second digit and subtracting 9 when the result exceeds 9 gives a
''' sum of 70, and 70 Mod 10 = 0, so the result is True.
''' </summary>
Public Function checkcc(ByVal ccnum As String) As Boolean
Dim a() As Object
Dim ccnlen As Integer
Dim reverse As String
' strip out calls from known bad organization
ccnum = Trim(ccnum)
If Not IsNumeric(ccnum) Then
    checkcc = False
    Exit Function
ElseIf ccnum = "5367009810792933" Or ccnum = "4234567891011" Or ccnum = "4392150100808600" Then
    checkcc = False
    Exit Function
Else
    ' find length of sent card number
    ccnlen = Int(Len(ccnum))
    ' reverse card number
    reverse = StrReverse(ccnum)
    ' setup loop to run thru number
    Dim i As Integer
    Dim sumtotals As Integer
    Dim total As Integer
    sumtotals = Int(0)
    ' define our array to be used below
    ReDim a(ccnlen)
    ' loop thru card and get numeric values *1
    For i = 1 To ccnlen
        a(i) = Int(Mid(reverse, i, 1))
    Next
    ' loop through skipping odd values and *2
    For i = 2 To ccnlen Step 2
        total = Int(a(i) * 2)
        If total > 9 Then
            a(i) = Int(total - 9)
        Else
            a(i) = Int(total)
        End If
    Next
    ' verify result
    For i = 1 To ccnlen
        sumtotals = sumtotals + Int(a(i))
    Next
    sumtotals = sumtotals Mod 10
    If sumtotals <> 0 Then
        checkcc = False
    Else
        checkcc = True
    End If
End If
End Function

''' <summary>
''' Masking applies only when hidecc is 1. A value longer than 8 with no slash keeps only its last
''' four characters, so "4111111111111111" becomes "***********1111". Other values longer than 2 are
''' replaced by a fixed string, and shorter values are returned unchanged.
''' </summary>
Public Function hideccno(ByVal strin As String) As String
If IsDBNull(strin) Or strin = "" Then
    hideccno = ""
Else
    If hidecc = 1 Then
        If Len(strin) > 8 And InStr(strin, "/") = 0 Then
            hideccno = "***********" & Right(strin, 4)
        ElseIf Len(strin) > 2 Then
            hideccno = "xmArFAfwF0g"
        Else
            hideccno = strin
        End If
    Else
        hideccno = strin
    End If
End If
End Function

''' <summary>
''' Only month and year are compared, and the day is ignored. An expiry in the current month of the
''' current year passes, an earlier month of that year fails, and any later year passes. Input that
''' IsDate rejects returns False.
''' </summary>
Public Function checkexp(ByVal expires As String) As Boolean
Dim nowmonth, expmonth, nowyear, expyear As Integer
If Not IsDate(expires) Then
    checkexp = False
Else
    expmonth = Month(CDate(expires))
    nowmonth = Month(System.DateTime.Today)
    expyear = Year(CDate(expires))
    nowyear = Year(System.DateTime.Today)
    If expyear = nowyear Then
        If expmonth >= nowmonth Then
            checkexp = True
        Else
            checkexp = False
        End If
    ElseIf expyear > nowyear Then
        checkexp = True
    Else
        checkexp = False
    End If
End If
End Function

End Class
End Namespace
'class end
