' Asks a remote rate service for shipping quotes on the current order and turns its XML reply into
' rows of parallel result lists. FetchShippingRates2 reads its settings from a setup record and
' looks up country codes for the origin and destination. It then builds a request string and posts
' it, optionally logging the request and response to a file. Each quote with a positive charge is
' appended to the shared xml* lists, and error elements from the reply are gathered into
' intererror. DoFormatZipCode normalises the destination postal code before it goes into the
' request.
Imports System.Web
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns False only when the feature check fails or the post throws. Any other outcome
    ''' returns True, even with no rates added, so callers must inspect the lists and intererror.
    ''' Exceptions from LoadXml, CDbl or CInt are not caught here and reach the caller.
    ''' </summary>
    Private Function FetchShippingRates2() As Boolean
        ' When the feature is not ready, the message is appended to formerror and no lookup, post
        ' or list change happens.
        If MasterFunctions.isFeatureReady(StringTable.GetString(158919)) = False Then
            formerror = formerror + StringTable.GetString(158926) + MasterFunctions.notreadymessage
            Return False
        End If

        OpenSetupDataReader(StringTable.GetString(1497), StringTable.GetString(29246))

        Dim dRateSetting1 As Double = ReadDataN2(StringTable.GetString(156118))
        Dim sOriginZip As String = ReadData(StringTable.GetString(156133))
        Dim dRateSetting2 As Double = ReadDataN2(StringTable.GetString(156158))
        Dim sOriginCountryName As String = ReadData(StringTable.GetString(156183))
        Dim sOriginCity As String = ReadData(StringTable.GetString(156216))
        Dim sOriginState As String = ReadData(StringTable.GetString(156243))
        Dim dUseOrderTotal As Double = ReadDataN2(StringTable.GetString(156272))
        Dim dDeclaredValue As Double
        If dUseOrderTotal = 1 Then
            dDeclaredValue = dOrdersub
        End If
        Dim sRateSetting1 As String = ReadData(StringTable.GetString(156295))
        Dim sRateSetting2 As String = ReadData(StringTable.GetString(156314))
        Dim sRateSetting3 As String = ReadData(StringTable.GetString(156333))
        Dim sRateSetting4 As String = ReadData(StringTable.GetString(156356))
        Dim dRateSetting3 As Double = ReadDataN2(StringTable.GetString(156375))
        Dim dRateSetting4 As Double = ReadDataN2(StringTable.GetString(156388))
        Dim dRateSetting5 As Double = ReadDataN2(StringTable.GetString(156401))
        Dim sRateSetting5 As String = ReadData(StringTable.GetString(156414))
        CloseData()

        Dim dOrderValue As Double
        If dUseOrderTotal = 1 Then
            dOrderValue = dOrdersub
        Else
            dOrderValue = 0
        End If

        ' Rounds to two places, then strips two table strings from the number's text form before
        ' converting back. For example, 12.5 becomes "12.50" and then 12.5.
        dDeclaredValue = CDbl(FormatNumber(dOrderValue, 2))
        dDeclaredValue = CDbl(Replace(CStr(dDeclaredValue), StringTable.GetString(9823), ""))
        dDeclaredValue = CDbl(Replace(CStr(dDeclaredValue), StringTable.GetString(24834), ""))

        Dim dWeight As Double = dOrderweight
        ' A zero or negative order weight is raised to 0.1 so the request never carries a weight
        ' of 0.
        If dWeight <= 0.0 Then
            dWeight = 0.1
        End If

        Dim sOriginCountryCode As String = ""
        Dim sDestCountryCode As String = ""
        ' The SQL is built by wrapping the escaped country name in two table strings. If no row is
        ' returned, the code stays "" and is still sent.
        OpenDataReader(StringTable.GetString(159027) + FormatSqlText(sOriginCountryName) + StringTable.GetString(24349))
        ' Calls the member named by the table string on ReadDataItem and coerces the result to
        ' Boolean to decide whether a row is present.
        If CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)) Then
            sOriginCountryCode = ReadData(StringTable.GetString(35640))
        End If
        CloseData()
        OpenDataReader(StringTable.GetString(159027) + FormatSqlText(sShipcountry) + StringTable.GetString(24349))
        If CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)) Then
            sDestCountryCode = ReadData(StringTable.GetString(35640))
        End If
        CloseData()

        Dim sCustomerID As String
        ' Uses a fixed table string as the customer id when iOrderid is DBNull, otherwise the
        ' order id as text.
        If IsDBNull(iOrderid) Then
            sCustomerID = StringTable.GetString(159100)
        Else
            sCustomerID = CStr(iOrderid)
        End If

        Dim sReference As String = ""
        ' The request is one long string whose segment order follows this sequence. Fixed segments
        ' come from the table, and free-text address parts are URL-encoded.
        Dim requeststring As String = StringTable.GetString(159117) + HttpContext.Current.Server.UrlEncode(StringTable.GetString(159134))
        requeststring = requeststring + StringTable.GetString(159149) + sReference
        requeststring = requeststring + StringTable.GetString(159174) + sCustomerID
        requeststring = requeststring + StringTable.GetString(159193) + sRateSetting1
        requeststring = requeststring + StringTable.GetString(159214) + sRateSetting2
        requeststring = requeststring + StringTable.GetString(159235)
        requeststring = requeststring + StringTable.GetString(159268)
        requeststring = requeststring + StringTable.GetString(159303)
        requeststring = requeststring + StringTable.GetString(159338)
        requeststring = requeststring + StringTable.GetString(159377)
        requeststring = requeststring + StringTable.GetString(159412)
        requeststring = requeststring + StringTable.GetString(159447)
        requeststring = requeststring + StringTable.GetString(159486)
        requeststring = requeststring + StringTable.GetString(159521)
        requeststring = requeststring + StringTable.GetString(159556)
        requeststring = requeststring + StringTable.GetString(159595)
        requeststring = requeststring + StringTable.GetString(159630)
        requeststring = requeststring + StringTable.GetString(159665)
        requeststring = requeststring + StringTable.GetString(159704)
        requeststring = requeststring + StringTable.GetString(159739)
        requeststring = requeststring + StringTable.GetString(159774)
        requeststring = requeststring + StringTable.GetString(159813)
        requeststring = requeststring + StringTable.GetString(159848)
        requeststring = requeststring + StringTable.GetString(159883)
        requeststring = requeststring + StringTable.GetString(159922)
        requeststring = requeststring + StringTable.GetString(159953)
        requeststring = requeststring + StringTable.GetString(159984)
        requeststring = requeststring + StringTable.GetString(160015)
        requeststring = requeststring + StringTable.GetString(160046)
        requeststring = requeststring + StringTable.GetString(160077)
        ' A residential-delivery flag of 1 picks one fixed segment, and any other value picks the
        ' other.
        If iShipresdel = 1 Then
            requeststring = requeststring + StringTable.GetString(160108)
        Else
            requeststring = requeststring + StringTable.GetString(160143)
        End If
        requeststring = requeststring + StringTable.GetString(160178) + sRateSetting3
        requeststring = requeststring + StringTable.GetString(160203) + HttpContext.Current.Server.UrlEncode(sOriginCity)
        requeststring = requeststring + StringTable.GetString(160238) + HttpContext.Current.Server.UrlEncode(sOriginState)
        requeststring = requeststring + StringTable.GetString(160275) + HttpContext.Current.Server.UrlEncode(sOriginZip)
        requeststring = requeststring + StringTable.GetString(160314) + HttpContext.Current.Server.UrlEncode(sOriginCountryCode)
        requeststring = requeststring + StringTable.GetString(160355) + HttpContext.Current.Server.UrlEncode(sShipcity)
        requeststring = requeststring + StringTable.GetString(160390) + HttpContext.Current.Server.UrlEncode(sShipstate)
        ' The destination code is passed along so DoFormatZipCode can shorten the postal code for
        ' one specific country.
        requeststring = requeststring + StringTable.GetString(160427) + HttpContext.Current.Server.UrlEncode(DoFormatZipCode(sDestCountryCode, sShipzip))
        requeststring = requeststring + StringTable.GetString(160466) + HttpContext.Current.Server.UrlEncode(sDestCountryCode)
        requeststring = requeststring + StringTable.GetString(160507)
        requeststring = requeststring + StringTable.GetString(160534)
        requeststring = requeststring + StringTable.GetString(160567)
        requeststring = requeststring + StringTable.GetString(160608) + CStr(dWeight)
        ' When useoz is 1, one unit segment is appended; otherwise the other one is.
        If useoz = 1 Then
            requeststring = requeststring + StringTable.GetString(160627)
        Else
            requeststring = requeststring + StringTable.GetString(160658)
        End If
        requeststring = requeststring + StringTable.GetString(160689) + CStr(dRateSetting3)
        requeststring = requeststring + StringTable.GetString(160708) + CStr(dRateSetting4)
        requeststring = requeststring + StringTable.GetString(160725) + CStr(dRateSetting5)
        requeststring = requeststring + StringTable.GetString(160744) + sRateSetting5
        requeststring = requeststring + StringTable.GetString(160781) + sRateSetting4
        requeststring = requeststring + StringTable.GetString(160806)
        requeststring = requeststring + StringTable.GetString(160835)
        ' A declared value of 0, which always happens when the order-total flag is not 1, takes
        ' the else branch.
        If dDeclaredValue > 0 Then
            requeststring = requeststring + StringTable.GetString(160850) + CStr(dDeclaredValue)
        Else
            requeststring = requeststring + StringTable.GetString(160875)
        End If

        ' When the config setting equals table string 486, the request is written to a file named
        ' by another config setting. This happens before the post, so it is logged even if the
        ' post fails.
        If getWebConfigSetting(StringTable.GetString(160902)) = StringTable.GetString(486) Then
            WriteDataToFile(StringTable.GetString(160935), getWebConfigSetting(StringTable.GetString(161006)), requeststring)
        End If
        Dim rateresponse As String
        Try
            rateresponse = httppost(StringTable.GetString(161029), requeststring)
        Catch ex As Exception
            intererror = StringTable.GetString(161169) + ex.Message
            Return False
        End Try
        If getWebConfigSetting(StringTable.GetString(160902)) = StringTable.GetString(486) Then
            WriteDataToFile(StringTable.GetString(161210), getWebConfigSetting(StringTable.GetString(161006)), rateresponse)
        End If

        ' Keeps everything from the marker onward. For example, with length 100 and the marker at
        ' 11, Right keeps 90 characters starting at the marker. With no marker, InStr gives 0, the
        ' length asked for is 101, and Right returns the whole reply.
        Dim lenString As Integer = Len(rateresponse)
        Dim pos As String = CStr(InStr(rateresponse, StringTable.GetString(161283)))
        rateresponse = Right(rateresponse, CInt(lenString - (CDbl(pos) - 1)))

        Dim doc As Xml.XmlDocument
        Dim nodeList As System.Xml.XmlNodeList
        Dim elem As Xml.XmlNode

        doc = New Xml.XmlDocument
        ' With no resolver, external DTDs or entities named in the reply are not fetched during
        ' LoadXml.
        doc.XmlResolver = Nothing
        doc.LoadXml(rateresponse)
        nodeList = doc.SelectNodes(StringTable.GetString(161294))
        If Not IsDBNull(nodeList) Then
            ' Each selected node is one quoted service and can add at most one row to the lists.
            For Each elem In nodeList
                Dim passcharge As String = elem.SelectSingleNode(StringTable.GetString(161402)).InnerText
                ' The last two characters are split from the rest with a separator between them,
                ' e.g. "1234" becomes "12", separator, "34"; a one-character charge such as "0"
                ' keeps nothing before the separator.
                Dim charge As Double = CDbl(Left(passcharge, Math.Max(Len(passcharge) - 2, 0)) + StringTable.GetString(9823) + Right(passcharge, 2))

                ' Every list gets an entry only when the charge is above zero, so they stay
                ' parallel. CInt throws on non-numeric text.
                If CInt(passcharge) > 0 Then
                    Dim carrier As Integer = xmlcarrier.Add(StringTable.GetString(157439))
                    Dim service As Integer = xmlservice.Add(StringTable.GetString(161339) + elem.SelectSingleNode(StringTable.GetString(161352)).InnerText)
                    Dim servicename As Integer = xmlservicename.Add(elem.SelectSingleNode(StringTable.GetString(161377)).InnerText)
                    Dim pricenode As Integer = xmlcharge.Add(charge)
                    ' xmldays takes the text of the same child node used for xmlservicename.
                    Dim dayselect As Integer = xmldays.Add(elem.SelectSingleNode(StringTable.GetString(161377)).InnerText)
                    ' Empty strings keep these three lists the same length as the others.
                    xmltime.Add("")
                    Dim optionstring As Integer = xmloptions.Add("")
                    Dim transitstring As Integer = xmltrans.Add("")
                End If
            Next
        End If

        ' For each error element, the prefix is put before the text gathered so far. Starting from
        ' an empty intererror, errors A and B give prefix+A and then prefix+prefix+A+B.
        nodeList = doc.GetElementsByTagName(StringTable.GetString(149270))
        For Each elem In nodeList
            intererror = StringTable.GetString(161169) + intererror + elem.InnerText
        Next

        Return True
    End Function

    ''' <summary>
    ''' Returns "" unchanged after checkNull. Otherwise it trims the code and removes every
    ''' occurrence of a table string. When the country code equals table string 42595 and more than
    ''' five characters remain, it keeps the first five, so "123456789" becomes "12345". Other
    ''' countries get the trimmed, stripped code at its full length.
    ''' </summary>
    Public Function DoFormatZipCode(ByVal fcountrycode As String, ByVal fzipcode As String) As String
        fzipcode = checkNull(fzipcode)
        If fzipcode = "" Then
            Return fzipcode
        End If
        fzipcode = Trim(fzipcode)
        fzipcode = Replace(fzipcode, StringTable.GetString(9745), "")
        If fcountrycode = StringTable.GetString(42595) And Len(fzipcode) > 5 Then
            Return Left(fzipcode, 5)
        End If
        Return fzipcode
    End Function
End Class

End Namespace
