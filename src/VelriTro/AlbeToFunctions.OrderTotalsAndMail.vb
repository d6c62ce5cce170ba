Imports System
Imports System.Text
Imports System.Web
Imports System.Web.UI
Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page


    Public Function getordertotals(ByVal stype As String, ByVal stempcustomerid As String, ByVal ztemporderid As String, ByVal stempcartid As String) As Boolean
        If stype = "C" Then
            OpenDataReader("select * from PDTCART where CARTID=" & checksqlT(stempcartid) & " order by PRODUCTSORT asc")
        Else
            OpenDataReader("select * from PDTCART where TYPEID=" & checksqlN(ztemporderid))
        End If
        Dim iDeleteid As Integer
        iItemcount = 0
        dOrderweight = 0
        dTaxablesub = 0
        dOrdersub = 0
        dOrdertotal = 0
        dOrdergrandtotal = 0
        Do While ReadDataItem.Read
            Dim dQuantity, dWeight As Double
            dQuantity = ReadDataN2("QUANTITY")
            If dQuantity > 999999 Then
                If stype = "C" Then
                    dQuantity = 1
                    iDeleteid = ReadDataN2("CARTID")
                    formerror = "Product not available in the quantity desired.  Item was removed from your cart."
                Else
                    dQuantity = 1
                End If
            End If
            dWeight = ReadDataN2("PRODWEIGHT")
            dOrderweight += (dWeight * dQuantity)
            dOrdersub += Math.Round(dQuantity * ReadDataN2("PRODPRICE"), 2)
            If ReadData("TAXABLE") = "Y" Or ReadData("TAXABLE") = "" Then
                dTaxablesub += Math.Round(dQuantity * ReadDataN2("PRODPRICE"), 2)
            End If
            If ReadDataN2("NOCOUNT") = 0 Then
                iItemcount += dQuantity
            End If
        Loop

        If stype = "C" Then
            If getcookie("discountcodesarray") <> "" Then
                Dim arrDiscounts As Array
                arrDiscounts = Split(getcookie("discountcodesarray"), "|")
                dDiscpct = Convert.ToDecimal(arrDiscounts(2))
                dDiscamt = Convert.ToDecimal(arrDiscounts(1))
                sDisccode = arrDiscounts(0)
            End If
        End If

        If stype = "C" Then
            If getcookie("bpmv") <> "" Then
                Dim arrGift As Array
                arrGift = Split(getcookie("bpmv"), ";")
                dGiftamt = Convert.ToDecimal(arrGift(1))
                sGiftcode = arrGift(0)
            End If
        End If

        If IsDBNull(dSalestax) Then dSalestax = 0
        If IsDBNull(dSalestaxamt) Then dSalestaxamt = 0
        If IsDBNull(dDiscpct) Then dDiscpct = 0
        If IsDBNull(dDiscamt) Then dDiscamt = 0
        If IsDBNull(dCarrierrate) Then dCarrierrate = 0
        If IsDBNull(dGiftamt) Then dGiftamt = 0

        If dGiftamt < 0 Then dGiftamt = 0

        Dim dAmount As Double


        dAmount = Math.Round(dOrdersub * (dDiscpct * 0.01), 2)
        dDiscounts = dAmount + dDiscamt

        dTaxablesub = dTaxablesub - dDiscounts
        If dTaxablesub < 0 Then dTaxablesub = 0

        If sTaxship = "Y" Then
            dOrdertaxtotal = (dTaxablesub + dCarrierrate) * (dSalestax * 0.01)
        Else
            dOrdertaxtotal = dTaxablesub * (dSalestax * 0.01)
        End If
        dOrdertaxtotal = Math.Round(dOrdertaxtotal, 2)
        dOrdertaxtotal = Math.Round(dOrdertaxtotal, 2) + dSalestaxamt

        dOrdertotal = dOrdersub - dDiscounts + dCarrierrate + dOrdertaxtotal

        If dGiftamt > dOrdertotal Then dGiftamt = dOrdertotal

        dOrdergrandtotal = dOrdertotal - dGiftamt
        dOrdergrandtotal = Math.Round(dOrdergrandtotal, 2)
        CloseData()

        If stype = "C" And minicarten = "Y" And updateminicart = "Y" Then
            saveCookie("minicartitems", iItemcount, 30)
            saveCookie("minicarttotal", dOrdergrandtotal, 30)
        End If

        If stype = "C" And iDeleteid > 0 Then
            deletecartitem(iDeleteid)
        End If

        getordertotals = True
    End Function


    Public Function checkinventory(ByVal scartid As String) As String
        Dim sinvOK As String
        If stopoos = "Y" Then
        Else
            checkinventory = ""
            Exit Function
        End If
        sinvOK = ""
        inverrordetail = "Insufficient inventory for the following: "
        OpenDataReader("select p.PRODUCTID, p.PRODNAME, c.QUANTITY as CARTQTY, p.QUANTITY, p.DISABLE from PDTCART c, PDTPRODUCT p where c.SITEID = p.SITEID and c.PRODUCTID = p.PRODUCTID and c.CARTID=" & checksqlT(scartid) & " order by p.PRODUCTID")
        Dim iProdid, iCheckinv As Integer
        Dim dInvleft, dQuantity As Double
        iProdid = 0
        dInvleft = 0
        Do While ReadDataItem.Read
            iCheckinv = ReadDataN2("PRODUCTID")
            If ReadData("DISABLE") <> "Y" Then
                If iCheckinv = iProdid Then
                    dInvleft += ReadDataN2("CARTQTY")
                Else
                    dInvleft = ReadDataN2("CARTQTY")
                End If
                dQuantity = ReadDataN2("QUANTITY")
                If dQuantity - dInvleft < oosthresh Then
                    sinvOK = "Y"
                    inverrordetail &= ":" & ReadDataN2("PRODUCTID") & ":"
                End If
            End If
            iProdid = iCheckinv
        Loop
        CloseData()
        OpenDataReader("select p.PRODUCTID, p.PRODNAME, c.QUANTITY as CARTQTY, p.QUANTITY, p.DISABLE from PDTCARTITEM c, PDTPRODUCT p where c.SITEID = p.SITEID and c.PRODUCTID = p.PRODUCTID and c.CARTID=" & checksqlT(scartid) & " and c.TYPEVALUE='-1'")
        iProdid = 0
        dInvleft = 0
        Do While ReadDataItem.Read
            iCheckinv = ReadDataN2("PRODUCTID")
            If ReadData("DISABLE") <> "Y" Then
                If iCheckinv = iProdid Then
                    dInvleft += ReadDataN2("CARTQTY")
                Else
                    dInvleft = ReadDataN2("CARTQTY")
                End If
                dQuantity = ReadDataN2("QUANTITY")
                If dQuantity - dInvleft < oosthresh Then
                    sinvOK = "Y"
                    inverrordetail &= ":" & ReadDataN2("PRODUCTID") & ":"
                End If
            End If
            iProdid = iCheckinv
        Loop
        CloseData()
        checkinventory = sinvOK
    End Function

    Public Function Sendemail(ByVal semailto As String, ByVal semailcc As String, ByVal semailfrom As String, ByVal semailfromname As String, ByVal semailsubject As String, ByVal semailbody As String, ByVal semailformat As String, ByVal semailattachment As String) As String
        If pderror = "Y" Then
        Else
            If MasterFunctions.isFeatureReady("Class:AlbeToFunctions|Function:Sendemail|" + "d26f5929-d37c-4eaa-af48-34f09fd2eb29") = False Then
                formaterror = "<b>There was a problem with your shopping cart software.  Your account is not setup properly for email.  Please contact your webmaster.</b><br><br>" + MasterFunctions.notreadymessage
                Return formaterror
            End If
        End If
        Dim OLmsg As New System.Net.Mail.MailMessage()
        If semailfrom = "" Then semailfrom = emailadmin
        If semailfromname <> "" And IsDBNull(semailfromname) = 0 Then
            OLmsg.From = New System.Net.Mail.MailAddress(semailfrom, semailfromname)
        Else
            OLmsg.From = New System.Net.Mail.MailAddress(semailfrom)
        End If

        OLmsg.To.Add(semailto)
        If semailcc <> "" Then
            OLmsg.CC.Add(semailcc)
        End If
        OLmsg.Subject = semailsubject

        If getWebConfigSetting("newHTMLemail") = "Y" Then
            semailbody = Replace(semailbody, vbCrLf, "<br>")
            OLmsg.Body = semailbody
            OLmsg.IsBodyHtml = True
            OLmsg.SubjectEncoding = System.Text.Encoding.GetEncoding("iso-8859-1")
            OLmsg.BodyEncoding = System.Text.Encoding.GetEncoding("iso-8859-1")
        Else
            OLmsg.Body = semailbody
            If LCase(semailformat) = "html" Then OLmsg.IsBodyHtml = True
        End If


        If semailattachment <> "" Then
            OLmsg.Attachments.Add(New Net.Mail.Attachment(semailattachment))
        End If

        If InStr(emailserver, ":") > 0 Then
            emailport = Right(emailserver, Len(emailserver) - InStr(emailserver, ":"))
            emailserver = Left(emailserver, InStr(emailserver, ":") - 1)
        ElseIf emailport = "" Then
            emailport = "25"
        End If

        Dim sc As New System.Net.Mail.SmtpClient
        sc.Port = emailport
        sc.Host = emailserver


        If emailssl = "Y" Then
            sc.EnableSsl = True
        End If

        sc.UseDefaultCredentials = False
        If smtpauthen = "Y" Then
            sc.Credentials = New System.Net.NetworkCredential(smtpauthuser, smtpauthpass)
        End If

        Me.formaterror = "From: " & semailfrom & "<br>To: " & semailto & "<br>Copy To: " & semailcc & "<br>"
        Dim error2 As String
        Try
            error2 = ""
            sc.Send(OLmsg)
            formaterror &= "<br><br><span style=""color:#004080"">Message sent successfully</span>"
        Catch excp As Exception

            formaterror &= "<br><br><span style=""color:#C00000"">There was a problem with your shopping cart software or email settings.  Please contact your webmaster.  "
            formaterror &= "<br></span><br>"
            error2 = excp.Message & ""

            error2 = Replace(error2, ":25:", "")

            formaterror &= "<br>" & error2 & "<br>"
        Finally
            OLmsg.Dispose()
        End Try
        Return error2

    End Function
End Class
End Namespace
