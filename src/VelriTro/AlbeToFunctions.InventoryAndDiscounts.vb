' Adjusts stock after an order, finalises gift-certificate order lines and emails their
' recipients, and checks a discount code against a shopping cart. Each routine reads rows through
' the shared OpenDataReader, ReadDataItem and CloseData calls and queues UPDATE statements in an
' ArrayList. The queued statements run through sqlexecute only after CloseData. The routines also
' share page-level state: sql, giftauto, discvalid, discountmessage, dDiscamt, dDiscpct and
' sDisccode.
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports System.Security.Cryptography
Imports System.Web
Imports System.Text
Imports System.IO
Imports System.Web.HttpServerUtility

Namespace VelriTro

Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    Sub updateinventory(ByVal zorderid As String)
        Dim ztemp As String
        Dim sqlarray As New ArrayList
        Dim oitemarray As New ArrayList
        Dim oqtyarray As New ArrayList
        Dim oamtarray As New ArrayList
        Dim otypearray As New ArrayList
        Dim nitemarray As New ArrayList
        Dim nqtyarray As New ArrayList
        Dim namtarray As New ArrayList
        Dim zcount As Integer

        Dim ll As Integer
        Dim newamt As Double
        Dim qty As Integer

        ' CLng throws on a non-numeric id and normalises a numeric one, so "0042" becomes "42"
        ' before it is concatenated into the queries.
        zorderid = CLng(zorderid).ToString()

        'find duplicates for inventory
        qty = 1
        OpenDataReader("select ZProductid,ZType,ZInventory,ZQty,Zcode,Zorderid from OrderDetail where ZOrderid = " & zorderid)
        While ReadDataItem.Read
            oitemarray.Add(ReadDataN2("ZProductid"))
            oamtarray.Add(ReadDataN2("ZInventory"))
            otypearray.Add(ReadDataN2("Ztype"))
            oqtyarray.Add(ReadDataN2("ZQty"))
            If ReadData("Zcode") = "T" Then
                ' Zpsid is getrandseq's result followed by the 1-based row counter qty, so the
                ' first detail row appends 1 and the second appends 2.
                ztemp = "update inventory set Zdisp=1,ZQty=" & ReadDataN2("ZQty") & ",Zpsid='" & getrandseq() & "" & qty & "',Zipaddress='" & HttpContext.Current.Request.ServerVariables("REMOTE_ADDR") & "' where ZOrderNo=" & zorderid & " and Zorderid=" & ReadDataN2("Zorderid")
                sqlarray.Add(ztemp)
            End If
            qty = qty + 1
        End While
        CloseData()

        'update duplicates
        For zcount = 0 To oitemarray.Count - 1
            ' Merges rows that share a product id. The first occurrence adds up the quantities of
            ' every matching row and sets their ids to 0 so they are skipped later. For example,
            ' rows for product 7 with qty 2 and qty 3 give a single update with newamt 5. Rows
            ' whose id is 0 or less produce no update.
            newamt = oqtyarray.Item(zcount)
            If oitemarray.Item(zcount) > 0 Then
                For ll = 0 To oitemarray.Count - 1
                    If oitemarray.Item(zcount) = oitemarray.Item(ll) And Not ll = zcount Then
                        newamt = newamt + oqtyarray.Item(ll)
                        oitemarray.Item(ll) = 0
                    End If
                Next
                ' & binds more loosely than + and -, so the arithmetic runs first. With ZInventory
                ' 20, ZType 0 and newamt 5, the statement sets ZQty = 15 and Zdisp = 5 on the row
                ' whose zorderid equals the product id.
                sql = "update inventory set ZQty = " & oamtarray.Item(zcount) - newamt & ", Zdisp = " & otypearray.Item(zcount) + newamt & " where zorderid=" & oitemarray.Item(zcount)
                sqlarray.Add(sql)
            End If
        Next

        'find duplicates in inventory
        OpenDataReader("select ZRepcode,ZInventory,ZQty from inventory where Zorderid = " & zorderid)
        While ReadDataItem.Read
            nitemarray.Add(ReadDataN2("ZRepcode"))
            namtarray.Add(ReadDataN2("ZInventory"))
            nqtyarray.Add(ReadDataN2("ZQty"))
        End While
        CloseData()
        ' The same merge runs over inventory rows grouped by ZRepcode. Their summed ZQty is
        ' subtracted from ZInventory. These rows are read before any statement queued above has
        ' executed, so they show values from before this call.
        For zcount = 0 To nitemarray.Count - 1
            newamt = nqtyarray.Item(zcount)
            If nitemarray.Item(zcount) > 0 Then
                For ll = 0 To nitemarray.Count - 1
                    If nitemarray.Item(zcount) = nitemarray.Item(ll) And Not ll = zcount Then
                        newamt = newamt + nqtyarray.Item(ll)
                        nitemarray.Item(ll) = 0
                    End If
                Next
                sql = "update inventory set ZInventory = " & namtarray.Item(zcount) - newamt & " where zorderid=" & nitemarray.Item(zcount)
                sqlarray.Add(sql)
            End If
        Next

        'update inventory file
        For zcount = 0 To sqlarray.Count - 1
            ' Statements run in the order they were queued: the Zcode "T" updates first, then the
            ' product merges, then the ZRepcode merges.
            sqlexecute(sqlarray.Item(zcount))
        Next
    End Sub

    Sub finalizegc(ByVal zorderid As String)
        Dim ozname As String
        Dim oztype As String
        Dim zamt As String
        Dim outstr As String
        Dim zcount As Integer
        Dim realstr As String
        Dim dd As String

        Dim zdd As String
        zorderid = CLng(zorderid).ToString()
        OpenDataReader("select * from orderdetail where zorderid=" & zorderid)
        Dim strarr As New ArrayList
        Dim ngift As New ArrayList
        Dim rr As RandomNumberGenerator = RandomNumberGenerator.Create()
        Dim rbytes(3) As Byte
        Dim doy As DateTime
        Dim doynum As Integer

        Dim ztot As Integer

        While ReadDataItem.Read
            ' Only when giftauto is 0 does a ZGift row get ZQty 2 and a place in ngift for the
            ' email loop. Every other row gets ZQty 1.
            If giftauto = 0 And ReadDataN("ZGift") = 1 Then
                ztot = 2
                ngift.Add(ReadDataN2("ZOrderid"))
            Else
                ztot = 1
            End If

            doy = DateTime.Now
            doynum = doy.DayOfYear
            rr.GetBytes(rbytes)
            ' Zitemnum is the day of the year, a dash, then a random 32-bit value mod 500000. On
            ' day 45 with a random value of 1234567, this gives "45-234567".
            zdd = (doynum.ToString) & "-" & (BitConverter.ToUInt32(rbytes, 0) Mod 500000UI).ToString
            sql = "update orderdetail set Zgcorder=" & zorderid & ",Zitemnum='" & zdd & "',ZQty=" & ztot & " where zorderid=" & ReadDataN2("ZOrderid")
            strarr.Add(sql)
        End While
        CloseData()

        'executing sql
        For zcount = 0 To strarr.Count - 1
            sqlexecute(strarr.Item(zcount))
        Next

        'get info for gc email
        If giftauto = 0 Then
            ' The setup template is read again for each gift row because Replace overwrites
            ' outstr. Without the reload, the second email would start from a body whose
            ' placeholders are already filled.
            For zcount = 0 To ngift.Count - 1
                realstr = ngift.Item(zcount)
                OpenSetupDataReader("setupxml", "setup")
                ozname = ReadData("GCEmailSUBJECT")
                oztype = ReadData("GCSubject")
                dd = ReadData("GCFROMADDRESS")
                outstr = ReadData("GCMAILBODY")
                CloseData()

                'send to giftee
                OpenDataReader("select * from orderdetail where zorderid = " & realstr)
                If ReadDataItem.Read Then
                    zamt = ReadData("Zcustomerid")
                    outstr = Replace(outstr, "<day>", ReadData("GCDAYS"))
                    outstr = Replace(outstr, "<num>", ReadData("GCNUMBER"))
                    outstr = Replace(outstr, "<to>", ReadData("ZToname"))
                    outstr = Replace(outstr, "<amt>", showcurr(ReadDataN2("ZPrice")))
                    outstr = Replace(outstr, "<from>", ReadData("ZName"))
                    ' The recipient is the row's Zcustomerid and the sender is GCFROMADDRESS. The
                    ' body has <day>, <num>, <to>, <amt> and <from> filled from the same detail
                    ' row.
                    Sendemail(zamt, "", dd, oztype, ozname, outstr, "html", "")
                End If
                CloseData()
            Next
        End If
    End Sub

    Sub applydiscounts(ByVal scartid As String, ByVal zdisccode As String)
        Dim discamt As Double
        Dim discpct As Double
        Dim zdateto As String
        Dim zdatefrom As String
        Dim zlimit As Integer
        Dim minamt As Double
        Dim reuse As Integer
        Dim zused As Long
        Dim sqlstr As String

        ' Appending "" turns Nothing into "", so both a null and an empty code remove the discount
        ' and stop here.
        If zdisccode & "" = "" Then
            removediscount()
            Exit Sub
        End If

        ' A non-empty result from checkchr against the system text rejects the code. The result of
        ' the second checkchr call is not used.
        If checkchr(zdisccode, getsystext("999")) <> "" Then
            checkchr(zdisccode, getsystext("998"))
            discvalid = "0"
            Exit Sub
        End If

        'Does discount code have characters other letters and numbers ?

        Dim totamt As Double
        Dim zpsqty As Double
        Dim zpsamt As Double
        Dim znohst As String
        totamt = 0
        znohst = ""
        ' The cart total is the sum of amount times quantity, so 2 × 10 plus 1 × 5.5 gives 25.5.
        ' Any row with ZOrderid above 0 sets znohst, which later rejects the code whatever the
        ' other checks found.
        OpenDataReader("select zpsqty,zpsamt,zpsid,zorderid from ShoppingCarts where Scartid='" & FormatSqlText(scartid) & "'")
        While ReadDataItem.Read
            zpsqty = ReadDataN2("ZpsQty")
            zpsamt = ReadDataN2("ZpsAmt")
            totamt = totamt + (zpsamt * zpsqty)

            If ReadDataN2("ZOrderid") > 0 Then
                znohst = "1"
            End If


        End While
        CloseData()

        OpenDataReader("select zdiscid,zdatefrom,zdateto,zamt,zpct,zdisctype,zmoq,ZLimit,zminamt,zminpurchaseamt,zminpurchaseqty,zmulflag from Discounts where ucase(ZCode)='" & FormatSqlText(zdisccode) & "'")
        If Not ReadDataItem.Read Then
            discountmessage = geterrtext("667")
            discvalid = "0"
            discamt = 0
            discpct = 0
            zdatefrom = ""
            zdateto = ""
            minamt = 0
            zlimit = 0
            reuse = 0
        Else
            discvalid = "1"
            discamt = ReadDataN2("ZAmt")
            discpct = ReadDataN2("ZPct")
            zdatefrom = ReadData("ZDateFrom")
            zdateto = ReadData("ZDateTo")
            minamt = ReadDataN2("ZMINPURCHASEAMT")
            zlimit = ReadDataN2("Zlimit")
            ' The reuse flag is read from the Zminamt column, while the minimum purchase comes
            ' from ZMINPURCHASEAMT.
            reuse = ReadDataN2("Zminamt")
        End If
        CloseData()

        If zdisccode = "" Then
            discountmessage = ""
            discvalid = "2"
        End If

        'now get dates validated

        If discvalid = "1" Then
            ' Only a time strictly outside the window rejects the code. A date-only ZDateTo parses
            ' to midnight, so any later time on that day counts as after it. Convert.ToDateTime
            ' throws on text it cannot parse.
            If DateTime.Now < Convert.ToDateTime(zdatefrom) Or DateTime.Now > Convert.ToDateTime(zdateto) Then
                discountmessage = geterrtext("668")
                discvalid = "0"
            End If
        End If

        If discvalid = "1" Then
            ' A 25.5 cart with minamt 30 is rejected.
            If totamt < minamt Then
                discountmessage = geterrtext("669")
                discvalid = "0"
            End If
        End If

        If discvalid = "1" Then
            ' The usage limit applies only when reuse is 1. With zlimit 5, five earlier orders
            ' using the code are enough to reject it.
            If reuse = 1 Then
                zused = getScalar("Select count(*) from orders where (zdisccode = '" & FormatSqlText(zdisccode) & "')")
                If zused >= zlimit Then
                    discountmessage = geterrtext("670")
                    discvalid = "0"
                End If
            End If
        End If

        ' This check comes after all the others, so it can overturn a code that had passed them.
        If znohst = "1" Then
            discvalid = "0"
            discountmessage = geterrtext("671")
        End If

        If discvalid = "1" Then
            'Successful discount redemption
            discountmessage = geterrtext("672")
            ' The cookie value takes the form code|amount|percent, for example "CODE|5|0".
            saveCookie("discountcodesarray", zdisccode & "|" & discamt & "|" & discpct, 0)
            ' The cookie above is set whether or not the cart id is numeric.
            If IsNumeric(scartid) Then
                sqlstr = "update shoppingcarts set Zdiscamt = " & discamt & ",Zdiscpct = " & discpct & ",zdisccode='" & FormatSqlText(zdisccode) & "' where scartid = '" & FormatSqlText(scartid) & "'"
                sqlexecute(sqlstr)
            End If
            ' These page fields are set only on success; the failure branch below leaves them
            ' unchanged.
            dDiscamt = discamt
            dDiscpct = discpct
            sDisccode = zdisccode
        End If

        'disc code not correct
        If discvalid = "0" Or discvalid = "2" Then
            ' On failure the cookie is removed, and a numeric cart has its amount and percent
            ' reset to 0 and its code set to a single space.
            removeCookie("discountcodesarray")
            If IsNumeric(scartid) Then
                sqlstr = "update Shoppingcarts set Zdiscamt = 0, Zdiscpct = 0,zdisccode=' ' where scartid = '" & FormatSqlText(scartid) & "'"
                sqlexecute(sqlstr)
            End If
        End If
    End Sub

End Class

End Namespace
