' Sends an order's taxable lines to a tax service and records the result on the order.
' dotaxcloudauth authorizes and captures in one request, and dotaxcloudreturn reports the same
' lines as returned. Both read credentials from the tbladmintaxcloud row with id = 1. They then
' call getOrderVariables, so the shared page fields (xmlid, xmlprice, ItemQuantities,
' dCarrierrate, iOrderno and others) hold the order's lines before the request body is built. The
' body is built by string concatenation and posted with taxcloudhttppost, and the reply is read as
' XML for its responseType and cartID; every path returns 0, so outcomes show only in formerror
' and the order row.
Imports System
Imports System.Web
Imports System.Web.HttpContext
Imports System.Text
Imports System.Net.Mail
imports System.Web.UI.WebControls
imports system.Math
imports System.Web.Mail
Imports System.Text.RegularExpressions
Imports System.Web.UI
Imports App.Resources
Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns early, writing nothing, when tcen is 0, when an adminlevel -1 call has tccap = 0,
    ''' when the feature check fails, when the ship country is neither US nor CA, or when no line is
    ''' taxable. Otherwise it sets porder.status to 3 whatever the reply contains.
    ''' </summary>
    Public Function dotaxcloudauth(ByVal forderid as integer) as double
        if tcen = 0 then
            dotaxcloudauth = 0
            exit function
        end if
        if adminlevel = -1 And tccap = 0 then
            'error in orderdetails function if authorizing a cart, so if were capturing at same time and tccap is = 0, then get out
            dotaxcloudauth = 0
            exit function
        end if
        if MasterFunctions.isFeatureReady(StringTable.GetString(116350)) = False then
            dotaxcloudauth = 0
            exit function
        end if

        ' Settings come from the row with id = 1, and the default TIC used for items without a tax
        ' code is read from the LoginID column.
        OpenSetupDataReader("tbladmintaxcloud","id = 1")
        	Dim sapiloginid as string = readdata("apiloginid")
        	Dim sapikey as string = readdata("apikey")
        	Dim sorigstate as string = readdata("origstate")
        	Dim sorigcity as string = readdata("origcity")
        	Dim sorigzip as string = readdata("origzip")
        	Dim sorig4zip as string = readdata("origfourzip")
        	Dim sorigaddress as string = readdata("origaddress")
        	Dim sdefaulttic as string = readdata("LoginID")
        CloseData()

        ' Fills the shared order fields read below. The loop indexes xmltaxable, xmlitemno,
        ' xmltaxcode, xmlprice and ItemQuantities by position in xmlid, so each needs at least
        ' xmlid.Count entries.
        Dim b As Boolean = getOrderVariables("", forderid, "")
        Dim order As DataView = bindorderdetail("", forderid)

        Dim cartid as string = sCartid
        Dim customerid as integer = iCustomerid
        Dim scountrycode as string = GetCountryCode(sShipcountry)

        ' Only US and CA shipments continue. Any other code, including an empty one, returns 0
        ' before a request is built.
        if scountrycode = "US" = False and scountrycode = "CA" = False then
            dotaxcloudauth = 0
            exit function
        end if

        Dim cloudstring As New StringBuilder
        cloudstring.Append("{")
        cloudstring.Append(StringTable.GetString(256136))
        cloudstring.Append(StringTable.GetString(256480))
        cloudstring.Append(StringTable.GetString(257650))
        cloudstring.Append("""apiLoginID"": """ & sapiloginid & """,")
        cloudstring.Append("""apiKey"": """ & sapikey & """,")
        cloudstring.Append("""customerID"": """ & customerid & """,")
        cloudstring.Append("""cartID"": """ & cartid & """,")
        dim i as integer
        cloudstring.Append("	""cartItems"": [")
        Dim stay as String = "n"
        ' Each item's index is its position in xmlid, not a running count, so skipped lines leave
        ' gaps. With three lines where the second has xmltaxable "0", indexes 0 and 2 are sent.
        For i = 0 To xmlid.Count - 1 'start index at 0
            If xmltaxable.Item(i) <> "0" Then
                cloudstring.Append("	{")
                cloudstring.Append("		""index"": """ & i & """,")
                cloudstring.Append("		""itemID"": """ & xmlitemno.Item(i) & """,")
                ' An item with no tax code sends the default TIC, as the tax lookup does.
                if (checkNull(xmltaxcode.Item(i))) = "" Then
                    cloudstring.Append("		""TIC"": """ & sdefaulttic & """,")
                else
                    cloudstring.Append("		""TIC"": """ & xmltaxcode.Item(i) & """,")
                end if
                cloudstring.Append("		""price"": """ & xmlprice.Item(i) & """,")
                cloudstring.Append("		""quantity"": """ & ItemQuantities.Item(i) & """")
                cloudstring.Append("  },")
                stay = "y"
            End If
        Next
        ' stay becomes "y" on the first taxable line. With none, there is nothing to authorize, so
        ' the function returns before posting.
        If stay = "n" Then
            dotaxcloudauth = 0
            exit function
        End If
        ' After the loop, i equals xmlid.Count, so the shipping line gets index Count + 1; with
        ' three item lines it is 4. It is sent only for a positive carrier rate, as one unit at
        ' that rate.
        if dCarrierrate > 0 then
            cloudstring.Append("	{")
            cloudstring.Append("		""index"": """ & i+1 & """,")
            cloudstring.Append("		""itemID"": ""SHIPPING_CHARGES"",")
            cloudstring.Append("		""TIC"": ""11010"",") 'shipping and delivery
            cloudstring.Append("		""price"": """ & dCarrierrate & """,")
            cloudstring.Append("		""quantity"": ""1""")
            cloudstring.Append("  },")
        end if
        ' Removes the trailing comma after the last item object before the array is closed. This
        ' needs at least one item appended, which the stay check guarantees.
        cloudstring.Length -= 1
        cloudstring.Append("	],")
        cloudstring.Append("	""orderID"": """ & iOrderno & """,")
        ' One local timestamp with no offset is sent as both the authorization and the capture
        ' date.
        Dim datetimenow = now.toString("yyyy-MM-dd'T'HH:mm:ss")
        cloudstring.Append("	""dateAuthorized"": """ & datetimenow & """,")
        cloudstring.Append("	""dateCaptured"": """ & datetimenow & """")
        cloudstring.Append(StringTable.GetString(257960))
        cloudstring.Append("}")
        cloudstring.Append(StringTable.GetString(257458))
        Dim receiveData As String = taxcloudhttppost(StringTable.GetString(257495), cloudstring.ToString)
        Dim xmlrespdoc As New System.Xml.XmlDocument
        ' With no resolver, loading does not fetch external DTDs or entities. LoadXml throws if
        ' the reply is not well-formed XML.
        xmlrespdoc.XmlResolver = Nothing
        xmlrespdoc.LoadXml(receiveData)
        Dim xnode As System.Xml.XmlNode
        Dim serrormessage As String = ""
        Dim sresponsecartid As String = ""
        Dim xnodes As System.Xml.XmlNodeList = xmlrespdoc.GetElementsByTagName("responseType")
        ' If several responseType elements appear, the last one wins. With none, serrormessage
        ' stays empty and is treated as not OK.
        For Each xnode In xnodes
            serrormessage = checkNull(xnode.InnerText)
        Next
        xnodes = xmlrespdoc.GetElementsByTagName("cartID")
        For Each xnode In xnodes
            sresponsecartid = checkNull(xnode.InnerText)
        Next
        ' The error goes to formerror only when adminlevel is not -1, and its text carries the
        ' returned cartID rather than a service message.
        If serrormessage <> "OK" AndAlso adminlevel <> -1 Then
            formerror = "tax capture error: " & sresponsecartid
        end if
        ' Both branches set status 3, so the order is updated whether or not the reply was OK.
        if adminlevel = -1 then
            OpenDataWriter("porder where pkey = " & forderid)
                AddData("status", 3, "n")
            dim b17 as String = SaveData()
        else
            OpenDataWriter("porder where pkey = " & forderid)
                AddData("status", 3, "n")
            dim b11 as String = SaveData()
        end if
        dotaxcloudauth = 0
    End Function
    ''' <summary>
    ''' Applies dotaxcloudauth's tcen check and feature check, but neither the tccap check nor the
    ''' country check, and builds the same item list. The body puts orderID before the items and
    ''' ends with dateReturned and a zero deprecationAmount, with no customerID or cartID. It then
    ''' zeroes taxtotal and sets status 4.
    ''' </summary>
    Public Function dotaxcloudreturn(ByVal forderid as integer) as double
        if tcen = 0 then
            dotaxcloudreturn = 0
            exit function
        end if
        if MasterFunctions.isFeatureReady(StringTable.GetString(116350)) = False then
            dotaxcloudreturn = 0
            exit function
        end if

        OpenSetupDataReader("tbladmintaxcloud","id = 1")
        	Dim sapiloginid as string = readdata("apiloginid")
        	Dim sapikey as string = readdata("apikey")
        	Dim sorigstate as string = readdata("origstate")
        	Dim sorigcity as string = readdata("origcity")
        	Dim sorigzip as string = readdata("origzip")
        	Dim sorig4zip as string = readdata("origfourzip")
        	Dim sorigaddress as string = readdata("origaddress")
        	Dim sdefaulttic as string = readdata("LoginID")
        CloseData()
        Dim b As Boolean = getOrderVariables("", forderid, "")
        Dim order As DataView = bindorderdetail("", forderid)

        Dim cartid as string = sCartid
        Dim customerid as integer = iCustomerid
        Dim cloudstring As New StringBuilder
        cloudstring.Append("{")
        cloudstring.Append(StringTable.GetString(256136))
        cloudstring.Append(StringTable.GetString(256480))
        cloudstring.Append(StringTable.GetString(258009))
        cloudstring.Append("""apiLoginID"": """ & sapiloginid & """,")
        cloudstring.Append("""apiKey"": """ & sapikey & """,")
        cloudstring.Append("	""orderID"": """ & iOrderno & """,")
        dim i as integer
        cloudstring.Append("	""cartItems"": [")
        Dim stay as String = "n"
        For i = 0 To xmlid.Count - 1 'start index at 0
            If xmltaxable.Item(i) <> "0" Then
                cloudstring.Append("	{")
                cloudstring.Append("		""index"": """ & i & """,")
                cloudstring.Append("		""itemID"": """ & xmlitemno.Item(i) & """,")
                ' As in the authorization, an empty tax code falls back to the default TIC.
                if (checkNull(xmltaxcode.Item(i))) = "" Then
                    cloudstring.Append("		""TIC"": """ & sdefaulttic & """,")
                else
                    cloudstring.Append("		""TIC"": """ & xmltaxcode.Item(i) & """,")
                end if
                cloudstring.Append("		""price"": """ & xmlprice.Item(i) & """,")
                cloudstring.Append("		""quantity"": """ & ItemQuantities.Item(i) & """")
                cloudstring.Append("  },")
                stay = "y"
            End If
        Next
        If stay = "n" Then
            dotaxcloudreturn = 0
            exit function
        End If
        if dCarrierrate > 0 then
            cloudstring.Append("	{")
            ' Shipping again takes index xmlid.Count + 1, following the last item position.
            cloudstring.Append("		""index"": """ & i+1 & """,")
            cloudstring.Append("		""itemID"": ""SHIPPING_CHARGES"",")
            cloudstring.Append("		""TIC"": ""11010"",") 'shipping and delivery
            cloudstring.Append("		""price"": """ & dCarrierrate & """,")
            cloudstring.Append("		""quantity"": ""1""")
            cloudstring.Append("  },")
        end if
        cloudstring.Length -= 1
        cloudstring.Append("	],")
        ' The return is dated with the current local time, in the same format as the authorization
        ' dates.
        Dim datetimenow = now.toString("yyyy-MM-dd'T'HH:mm:ss")
        cloudstring.Append("	""dateReturned"": """ & datetimenow & """,")
        cloudstring.Append("	""deprecationAmount"": ""0""")
        cloudstring.Append("}")
        cloudstring.Append(StringTable.GetString(257458))
        Dim receiveData As String = taxcloudhttppost(StringTable.GetString(257495), cloudstring.ToString)
        Dim xmlrespdoc As New System.Xml.XmlDocument
        xmlrespdoc.XmlResolver = Nothing
        xmlrespdoc.LoadXml(receiveData)
        Dim xnode As System.Xml.XmlNode
        Dim serrormessage As String = ""
        Dim sresponsecartid As String = ""
        Dim xnodes As System.Xml.XmlNodeList = xmlrespdoc.GetElementsByTagName("responseType")
        ' As above, the last responseType element found decides whether the reply counts as OK.
        For Each xnode In xnodes
            serrormessage = checkNull(xnode.InnerText)
        Next
        xnodes = xmlrespdoc.GetElementsByTagName("cartID")
        For Each xnode In xnodes
            sresponsecartid = checkNull(xnode.InnerText)
        Next
        If serrormessage <> "OK" AndAlso adminlevel <> -1 Then
            formerror = "tax capture error: " & sresponsecartid
        end if
        ' Both branches zero taxtotal and set status 4 regardless of responseType, so a failed
        ' reply still marks the order returned.
        if adminlevel = -1 then
            OpenDataWriter("porder where pkey = " & forderid)
                AddData("taxtotal", 0, "n")
                AddData("status", 4, "n")
            dim b17 as String = SaveData()
        else
            OpenDataWriter("porder where pkey = " & forderid)
                AddData("taxtotal", 0, "n")
                AddData("status", 4, "n")
            dim b11 as String = SaveData()
        end if
        dotaxcloudreturn = 0
    End Function
End Class
End Namespace
