' Two checks against outside services run here. verifyuspsaddress posts a USPS address-validation
' request and turns the reply into a message kept in uspserror. It returns True only when that
' message stays empty. dotaxcloudlookup reads TaxCloud settings, order fields and line-item
' arrays, posts a lookup request, sums the returned tax and writes it to the order row. Both
' methods return a pass-through result (True or 0) without calling the service when tcaven or tcen
' is 0, the feature check fails, or the country code is neither US nor USA.
Option Explicit On
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports WELMENIX.PDMasterFunctions
Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page


#Region "       SHIPPER"

    ''' <summary>
    ''' Returns True whenever validation is skipped, so callers see skipped and passed alike. A
    ''' False result leaves its reason text in uspserror for the caller to show.
    ''' </summary>
    Public Function verifyuspsaddress(ByVal faddr1 As String, ByVal faddr2 As String, ByVal fcity As String, ByVal fstate As String, ByVal fzip As String, ByVal fcountry As String) As Boolean
        If (tcaven = 0) Then Return True
        If MasterFunctions.isFeatureReady("US Addresses") = False Then Return True

        Dim fcountrycode As String
        fcountrycode = GetCountryCode(fcountry)
        If fcountrycode <> "US" And fcountrycode <> "USA" Then Return True

        Dim uspsreq As String
        Dim axml As String
        Dim doserver As Integer
        doserver = 0
        ' The request is built by string concatenation. Each caller-supplied value passes through
        ' dohtmlencode before it is placed between tags.
        uspsreq = "<AddressValidateRequest USERID=""YOUR_USPS_USERID"">" _
         & "<Revision />" _
         & "<Address ID=""0"">" _
         & "<Address1>" & dohtmlencode(faddr2) & "</Address1>" _
         & "<Address2>" & dohtmlencode(faddr1) & "</Address2>" _
         & "<Address3>" & dohtmlencode(faddr2) & "</Address3>" _
         & "<Address4 />" _
         & "<City>" & dohtmlencode(fcity) & "</City>" _
         & "<State>" & dohtmlencode(fstate) & "</State>" _
         & "<Zip5>" & dohtmlencode(fzip) & "</Zip5>" _
         & "<Zip4 />" _
         & "</Address>" _
         & "</AddressValidateRequest>"
        ' Cleared before the call so that text left by an earlier validation on the same page
        ' object cannot make this one fail. Every later step only appends to it.
        uspserror = ""
        ' A transport failure returns False at once, with the exception text as the message,
        ' before any reply parsing.
        If doserver = 1 Then
            Try
                axml = MasterFunctions.httppost("http://testserver.example/shipping/uspstestserver.aspx", uspsreq)
            Catch ex As Exception
                uspserror = "ERROR: " & ex.Message
                Return False
            End Try
        Else
            Try
                axml = MasterFunctions.httppost("http://production.shippingapis.com/ShippingAPI.dll", uspsreq)
            Catch ex As Exception
                uspserror = "ERROR: " & ex.Message
                Return False
            End Try
        End If

        Dim nodes As XmlNodeList
        Dim xmlDoc As New XmlDocument
        ' External entity resolution is switched off before the reply is parsed.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(axml)
        Dim node As XmlNode
        nodes = xmlDoc.GetElementsByTagName("AddressValidateResponse")
        For Each node In nodes
            uspserror = uspserror & "USPSERROR:" & node.InnerText & "<br />"
        Next

        ' Starts from the caller's state so that a reply with no State element causes no mismatch.
        ' If several State elements come back, the last one wins. For example, fstate NJ with a
        ' reply State of NY appends the correction text, and the method returns False.
        Dim verstate As String = fstate
        nodes = xmlDoc.GetElementsByTagName("State")
        For Each node In nodes
            verstate = node.InnerText & ""
        Next
        If verstate <> fstate Then
            uspserror = uspserror & "The state on the address should actually be: " & dohtmlencode(verstate) & "<br />Please use the state indicated by USPS, press CANCEL and add an address line two if addressing an apartment or suite."
        End If

        nodes = xmlDoc.GetElementsByTagName("ReturnText")
        For Each node In nodes
            uspserror = uspserror & node.InnerText
        Next
        ' The text is lowercased before matching, so the phrase is found whatever its
        ' capitalisation. The guidance is placed in front of the text already gathered.
        If InStr(LCase(uspserror), "multiple addresses were found") > 0 Then
            uspserror = "The exact address could not be verified. Please add address line two for apartment. Press Edit Address, verify address and press Add Address to enter this address anyway.<br /><br />" & uspserror
        End If

        ' Any text gathered above makes the address count as unverified. That text can come from
        ' response nodes, a state mismatch or ReturnText.
        If uspserror = "" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the total tax rounded to two places. It returns 0 without updating the order when
    ''' tcen is 0, the feature is not ready, the ship-to country is not US or USA, or no item is
    ''' taxable.
    ''' </summary>
    Public Function dotaxcloudlookup(ByVal forderid As Integer) As Double
        If tcen = 0 Then Return 0
        If MasterFunctions.isFeatureReady("TaxCloud") = False Then Return 0
        ' Setup values are copied into locals before CloseData. The LoginID value serves as the
        ' TIC for items that have no tax code of their own.
        OpenSetupDataReader("Taxcloud", "Y")
        Dim taxtoken As String = ReadData("apiloginid")
        Dim taxapikey As String = ReadData("apikey")
        Dim sdefaulttic As String = ReadData("LoginID")
        Dim sfromstreet As String = ReadData("origaddress")
        Dim sfromcity As String = ReadData("origcity")
        Dim sfromstate As String = ReadData("origstate")
        Dim sfromzip As String = ReadData("origzip")
        CloseData()
        ' getOrderVariables and bindorderdetail run before sCartid, iCustomerid, the ship-to
        ' fields and the item arrays are read below. With adminlevel -1 the detail is bound by
        ' cart id alone; otherwise it is bound by cart id and order id.
        Call getOrderVariables("", forderid, "")
        Dim scartid As String = sCartid
        Dim cid As Integer = iCustomerid
        If adminlevel = -1 Then
            Call bindorderdetail(scartid, "")
        Else
            Dim dv As DataView
            dv = bindorderdetail(scartid, forderid)
        End If
        Dim fcountrycode As String
        fcountrycode = GetCountryCode(sShipcountry)
        If fcountrycode <> "US" And fcountrycode <> "USA" Then Return 0

        Dim sxml As New Text.StringBuilder()
        sxml.Append("<TaxSvcTxRequest><SvcHead>")
        sxml.Append("<PartnerNumber></PartnerNumber>")
        sxml.Append("<CustomerUsageType />")
        sxml.Append("<ClientTracking />")
        sxml.Append("<Userid>" & taxtoken & "</Userid>")
        sxml.Append("<Passwd>" & taxapikey & "</Passwd>")
        sxml.Append("<CustomerID>PD" & cid & "</CustomerID>")
        sxml.Append("</SvcHead><SvcBody><RqUID>PD-T-" & scartid & "</RqUID>")
        sxml.Append("<CartItems>")
        Dim staxitems As String = "N"
        Dim xi As Integer
        ' Only items whose taxable flag is not N are sent, each tagged with its array index.
        ' staxitems records whether at least one was sent.
        For xi = 0 To xmlid.Count - 1
            If xmltaxable(xi) <> "N" Then
                sxml.Append("<CartItem>")
                sxml.Append("<Index>" & xi & "</Index>")
                sxml.Append("<ItemId>" & xmlitemno(xi) & "</ItemId>")
                If checkNull(xmltaxcode(xi)) = "" Then
                    sxml.Append("<TIC>" & sdefaulttic & "</TIC>")
                Else
                    sxml.Append("<TIC>" & xmltaxcode(xi) & "</TIC>")
                End If
                sxml.Append("<Price>" & xmlprice(xi) & "</Price>")
                sxml.Append("<Qty>" & ItemQuantities(xi) & "</Qty>")
                sxml.Append("</CartItem>")
                staxitems = "Y"
            End If
        Next
        If staxitems = "N" Then Return 0

        ' After the For loop, xi equals xmlid.Count, so the shipping line's Index is Count + 1.
        ' With three items it is Index 4, which cannot clash with an item index. Shipping is only
        ' added once at least one item is taxable.
        If dCarrierrate > 0 Then
            sxml.Append("<CartItem>")
            sxml.Append("<Index>" & xi + 1 & "</Index>")
            sxml.Append("<ItemId>SHIP</ItemId>")
            sxml.Append("<TIC>11010</TIC>")
            sxml.Append("<Price>" & dCarrierrate & "</Price>")
            sxml.Append("<Qty>1</Qty>")
            sxml.Append("</CartItem>")
        End If

        sxml.Append("</CartItems>")
        sxml.Append("<ShipFrom>")
        ' The address values are passed through SecurityElement.Escape, which replaces the XML
        ' special characters &, <, >, quote and apostrophe.
        sxml.Append("<Addr1>" & System.Security.SecurityElement.Escape(sfromstreet) & "</Addr1>")
        sxml.Append("<City>" & System.Security.SecurityElement.Escape(sfromcity) & "</City>")
        sxml.Append("<State>" & System.Security.SecurityElement.Escape(sfromstate) & "</State>")
        sxml.Append("<Zip>" & System.Security.SecurityElement.Escape(sfromzip) & "</Zip>")
        sxml.Append("</ShipFrom>")
        sxml.Append("<ShipTo>")
        sxml.Append("<Addr1>" & System.Security.SecurityElement.Escape(sShipstreet1) & "</Addr1>")
        sxml.Append("<City>" & System.Security.SecurityElement.Escape(sShipcity) & "</City>")
        sxml.Append("<State>" & System.Security.SecurityElement.Escape(sShipstate) & "</State>")
        sxml.Append("<Zip>" & System.Security.SecurityElement.Escape(sShipzip) & "</Zip>")
        sxml.Append("</ShipTo>")
        sxml.Append("<ExemptionNo />")
        sxml.Append("<DetailLevel>2</DetailLevel><DeliveredBySeller>false</DeliveredBySeller>")
        sxml.Append("<Commit>Y</Commit></SvcBody></TaxSvcTxRequest>")
        Dim taxcloudresults As String
        taxcloudresults = taxcloudhttppost("https://api.taxcloud.net/1.0/taxcloud/Lookup", sxml.ToString)

        Dim nodes As XmlNodeList
        Dim xmlDoc As New XmlDocument
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(taxcloudresults)
        Dim node As XmlNode

        Dim ttax As Double
        ttax = 0
        nodes = xmlDoc.GetElementsByTagName("TaxAmt")
        For Each node In nodes
            ' Each TaxAmt is rounded before it is added, and the sum is rounded again. Under
            ' Math.Round's default round-to-even rule, two amounts of 0.125 become 0.12 each, for
            ' a total of 0.24.
            ttax = ttax + Math.Round(checkNullN(node.InnerText), 2)
        Next
        ' Assigning to the function name sets the return value without leaving the function, so
        ' the same figure is written to the order below.
        dotaxcloudlookup = Math.Round(ttax, 2)
        Dim staxstatus, staxmessage As String
        staxstatus = ""
        staxmessage = ""
        nodes = xmlDoc.GetElementsByTagName("ResponseType")
        For Each node In nodes
            staxstatus = checkNull(node.InnerText)
        Next
        nodes = xmlDoc.GetElementsByTagName("Messages")
        For Each node In nodes
            staxmessage = checkNull(node.InnerText)
        Next
        ' Only the last ResponseType and Messages values are kept. A non-Success status sets
        ' formerror when adminlevel is not -1, but the tax figure is still saved.
        If staxstatus <> "Success" Then
            If adminlevel <> -1 Then
                formerror = "TaxCloud error: " & staxmessage
            End If
        End If
        ' Writes tax as 0, the looked-up amount into taxcloud and taxmanual as 1. With adminlevel
        ' -1 the row is also matched on cartid, passed through FormatSqlText.
        If adminlevel = -1 Then
            OpenDataWriter("orders where orderid=" & forderid & " and cartid='" & FormatSqlText(scartid) & "'")
            AddData("tax", 0, "d")
            AddData("taxcloud", dotaxcloudlookup, "d")
            AddData("taxmanual", 1, "d")
            SaveData()
        Else
            OpenDataWriter("orders where orderid=" & forderid)
            AddData("tax", 0, "d")
            AddData("taxcloud", dotaxcloudlookup, "d")
            AddData("taxmanual", 1, "d")
            SaveData()
        End If

    End Function

#End Region


End Class
End Namespace
