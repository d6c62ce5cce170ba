Imports System.Data.SqlClient
Imports System.Web.Mail

Imports System.Web
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    Public Function fiximageurls(ByVal thetext As String) As String
        Dim newimageurl As String = "~/" & pdimagesfolder & "/"

        If Len(checkNull(pdsslurl)) > 5 Then
            thetext = Replace(thetext, pdsslurl & pdimagesfolder, newimageurl)
        End If

        If Len(checkNull(pdurl)) > 4 Then
            thetext = Replace(thetext, pdurl & pdimagesfolder, newimageurl)
        End If

        Return thetext

    End Function

    Public Sub signUserIn(ByVal tempcustid As String, ByVal temprefer As String)
        If Not IsNumeric(tempcustid) Then
            Exit Sub
        End If

        OpenDataReader("select * from customers where customerid=" & tempcustid)
        Dim tempextid As String
        Dim tempcustpricelevel As Double
        Dim tempcustpricedisc As Double
        If CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)) Then
            tempextid = ReadData("customerextid")

            tempcustpricelevel = ReadDataN("custpricelevel")
            tempcustpricedisc = ReadDataN2("custpricedisc")

            custpricelevel = tempcustpricelevel
            custpricedisc = tempcustpricedisc
        Else
            CloseData()
            Exit Sub
        End If

        CloseData()
        OpenDataWriter("customers where customerid=" & tempcustid)
        Dim tempsignIn_EncryptedValue As String = getrandseq()
        AddData(StringTable.GetString(113322), tempsignIn_EncryptedValue, StringTable.GetString(24288))
        Call SaveData()

        Me.removeCookie("lazyid")
        Me.removeCookie(StringTable.GetString(120460))
        Me.saveCookie("SignInId", tempsignIn_EncryptedValue, 0)
        Me.saveCookie("UserCustomerId", tempcustid, 0)
        Me.saveCookie("CustomerPriceLevel", "" & tempcustpricelevel, 0)
        Me.saveCookie("CustomerPriceDisc", "" & tempcustpricedisc, 0)

        Dim tempcartid As String = getcookie("cartid")
        If IsNumeric(tempcartid) Then
            Me.updatecartprices(tempcartid)
        End If

        If temprefer = "" Then
        Else
            If Me.shopurlsame = "y" Then
                pdRedirect(temprefer)
            Else
                Dim tempencryptedid As String = MasterFunctions.getSignIn_EncryptedValue(tempcustid & tempextid)
                Me.pdRedirect("signin.aspx?Val=" & tempencryptedid & "&UserCustomerId=" & tempcustid & "&refer=" & temprefer)
            End If
        End If

    End Sub

    Public Sub signInTransfer()
        If Me.shopurlsame = "y" Then
            Exit Sub
        End If

        Dim thesigninid As String = Me.getrequest(StringTable.GetString(231643))
        Dim thecustid As String = Me.getrequest("UserCustomerId")

        If thesigninid = "" Then
            Me.removeCookie("lazyid")
            Me.removeCookie(StringTable.GetString(120460))
            Me.removeCookie("SignInId")
            Me.removeCookie("UserCustomerId")
            Me.removeCookie("CustomerPriceLevel")
            Me.removeCookie("CustomerPriceDisc")
            Exit Sub
        End If

        If Not IsNumeric(thecustid) Then
            Exit Sub
        End If

        OpenDataReader("select * from customers where customerid=" & thecustid)
        Dim tempsignin As String
        Dim tempsignid As String
        Dim tempextid As String
        Dim temppricelevel As Double
        Dim tempcustpricedisc As Double
        If CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)) Then
            tempsignin = ReadData(StringTable.GetString(113322))
            tempextid = ReadData("customerextid")
            temppricelevel = ReadDataN("custpricelevel")
            tempcustpricedisc = ReadDataN2("custpricedisc")
        Else
            CloseData()
            Exit Sub
        End If

        CloseData()
        tempsignid = MasterFunctions.getSignIn_EncryptedValue(thecustid & tempextid)

        If tempsignid = thesigninid Then
            Me.removeCookie("lazyid")
            Me.removeCookie(StringTable.GetString(120460))

            Me.saveCookie("SignInId", tempsignin, 0)
            Me.saveCookie("UserCustomerId", thecustid, 0)
            Me.saveCookie("CustomerPriceLevel", "" & temppricelevel, 0)
            Me.saveCookie("CustomerPriceDisc", "" & tempcustpricedisc, 0)

        End If

    End Sub

    Public Sub signUserOut()
        Me.removeCookie("UserCustomerId")
        Me.removeCookie("SignInId")
        Me.removeCookie("CustomerPriceLevel")
        Me.removeCookie("CustomerPriceDisc")
        Me.removeCookie("lazyid")
        Me.removeCookie("cartid")

        removeCookie("pdcustomproductid")
        Me.removeCookie("pdcustomstatus")
        removeCookie(StringTable.GetString(120460))

        removeCookie("symbolrefer")
        Me.removeCookie("pdquotecuritem")

        If Me.shopurlsame = "y" Then
            Me.pdRedirect("products.aspx")
        Else
            Me.pdRedirect("signin.aspx")
        End If

    End Sub

    Public Function getorderlink(ByVal thesid As String) As String
        Return shopsslurl & "order.aspx?t=" & thesid & "&v=" & getOrderKey(thesid)

    End Function

    Public Function getadminorderlink(ByVal thesid As String) As String
        If urlen = "2" Or urlen = aspemtystring Then
            Return pdurl & pdadminfolder & "/shoporder.aspx?t=" & thesid
        Else
            Return pdsslurl & pdadminfolder & "/shoporder.aspx?t=" & thesid
        End If

    End Function

    Public Function passShopCaptcha(ByVal fcaptcha As String) As Boolean
        If shopcaptcha = "y" Then
            Dim capid1 As String = captchahash(fcaptcha)

            Select Case capid1
                Case Me.getcookie("thecapid")
                    Call Me.removeCookie("thecapid")
                    Return True
                Case Else
                    Call Me.removeCookie("thecapid")
                    Return False
            End Select

        Else
            Call removeCookie("thecapid")
            Return True
        End If

    End Function

    Public Function passAdminCaptcha(ByVal fcaptcha As String) As Boolean
        If admincaptcha = "y" Then
            Dim capid1 As String = captchahash(fcaptcha)

            If capid1 = getcookie("thecapid") Then
                Call Me.removeCookie("thecapid")
                Return True
            Else
                Call Me.removeCookie("thecapid")
                Return False
            End If

        End If

        Call Me.removeCookie("thecapid")

        Return True

    End Function

    Public Function signInPDadminuser(ByVal xusername As String, ByVal xpassword As String) As Boolean
        formerror = ""

        formerror = checkchr(xusername, "'")
        Dim tempuserid As Integer
        Dim tempfailedcount As Integer
        Dim tempfailedtimeout As String = ""
        Dim tempdayofyear As Integer = 0
        Dim tempnewdayofyear As Integer
        Dim tempsessionkey As String = ""

        Dim tempsincepasschange As Integer = 0

        Dim thesecnum As Integer
        Dim tempdemo As String = ""
        Dim tempsessiondemo As String = ""

        tempfailedcount = 0
        tempuserid = 0
        tempsincepasschange = 0
        thesecnum = 0
        tempdayofyear = 0
        tempsessionkey = ""

        If formerror = "" Then
            OpenDataReader("select * from adminusers where username=" & FormatSqlText(xusername) & StringTable.GetString(24349))
            If CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)) Then
                tempuserid = ReadDataN("adminuserid")
                tempfailedcount = ReadDataN("failedcount")
                tempfailedtimeout = ReadData("failedtimeout")
                tempdemo = ReadData("demouser")
                tempsincepasschange = ReadDataN("sincepasschange")

                adminuserid = tempuserid
                tempdayofyear = ReadDataN("dayofyear")
                tempsessionkey = ReadData(StringTable.GetString(113322))
            Else
                formerror = "An error has occurred. Please re-enter your information and try again."
                tempfailedtimeout = ""
            End If
            CloseData()

        End If

        If formerror = "" Then
            If Me.passwordverified("adminusers", adminuserid, xpassword) = False Then
                formerror = "An error has occurred. Please re-enter your information and try again."
                thesecnum = 1
                tempfailedcount = tempfailedcount + 1
            End If
        End If

        If formerror = "" And strongpasswords = "Y" And demomode <> "YES" And IsNumeric(tempuserid) Then
            If tempdemo = "" Then
                Dim tempfailedminutes As Integer = getCurrentMinutes() + 129600
                OpenDataWriter("adminusers where adminuserid=" & tempuserid)
                AddData("demouser", tempfailedminutes, StringTable.GetString(24288))
                SaveData()
            Else
                If IsNumeric(tempdemo) Then
                    If CInt(tempdemo) < getCurrentMinutes() Then
                        saveCookie("failedloginmsg", StringTable.GetString(1408), 0)
                    End If
                End If
            End If
        End If

        If admintimeout = "Y" And demomode <> "YES" And IsNumeric(tempuserid) Then
            If tempfailedtimeout <> "" Then
                If getCurrentMinutes() < CInt(tempfailedtimeout) Then
                    Dim tempdiff As Integer = CInt(tempfailedtimeout) - getCurrentMinutes()
                    formerror = "Your user name has been disabled. Please try again in " & tempdiff & " minutes."
                    Return False
                End If
            End If

            If thesecnum = 1 Then
                OpenDataWriter("adminusers where adminuserid=" & tempuserid)
                AddData("failedcount", tempfailedcount, StringTable.GetString(2182))
                SaveData()
            End If

            If tempfailedcount > 5 Then
                tempfailedtimeout = getCurrentMinutes() + 30
                OpenDataWriter("adminusers where adminuserid=" & tempuserid)
                AddData("failedtimeout", tempfailedtimeout, StringTable.GetString(24288))
                AddData("failedcount", 0, StringTable.GetString(2182))
                SaveData()
            End If
        End If

        If formerror = "" Then
            OpenDataWriter("adminusers where adminuserid=" & tempuserid)

            If demomode = "YES" Then
                tempsessiondemo = "y"
                tempnewdayofyear = tempdayofyear
            Else
                tempnewdayofyear = Date.Now.DayOfYear
            End If

            Dim tempsessionkey2 As String

            If tempsessionkey = "" Then
                tempsessionkey2 = getlongrandseq()
                AddData(StringTable.GetString(113322), tempsessionkey2, StringTable.GetString(24288))
            ElseIf tempdayofyear = tempnewdayofyear Then
                tempsessionkey2 = tempsessionkey
            Else
                tempsessionkey2 = getlongrandseq()
                AddData(StringTable.GetString(113322), tempsessionkey2, StringTable.GetString(24288))
            End If

            AddData("dayofyear", tempnewdayofyear, StringTable.GetString(2182))
            AddData("failedtimeout", "", StringTable.GetString(24288))
            AddData("failedcount", 0, StringTable.GetString(2182))
            If tempsessiondemo = "y" Then
                demomode = "n"
                Call SaveData()
                demomode = "YES"
            Else
                Call SaveData()
            End If

            saveCookie("adminuser", tempsessionkey2, 0)
            Me.saveCookie("pdadminuser", tempsincepasschange, 0)
            Return True
        Else
            Return False
        End If

    End Function

    Public Sub signOutPDadminuser()
        removeCookie("adminuser")
        Me.removeCookie("pdadminuser")
    End Sub

    Public Sub browserNoCache()
        System.Web.HttpContext.Current.Response.Expires = 60
        System.Web.HttpContext.Current.Response.AddHeader("Pragma", "no-cache")
        System.Web.HttpContext.Current.Response.AddHeader("cache-control", "no-cache, must-revalidate")

        System.Web.HttpContext.Current.Response.CacheControl = "no-cache"

    End Sub

End Class
End Namespace
