Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    Function addoption(ByVal pcartid As String, ByVal pitemid As String, ByVal pqty As String, ByVal ptaxable As String, ByVal precid As String, ByVal theid As String, ByVal addtxt As String, ByVal ztype As String) As Integer

        addtxt = addtxt & ""
        Dim addtxt1 As String = addtxt
        Dim id As Integer = 0
        Dim showtxt As String
        Dim taxable As String
        Dim attachtxt As String
        Dim additional As Double
        Dim showprice As Double = 0
        Dim showprice2 As Double
        Dim showadditional As Double
        Dim showoption As String = ""
        Dim showoption2 As String
        Dim attachtxt2 As String
        Dim itemid As Integer
        Dim showprice1 As Double
        Dim buyprice1 As Double
        Dim quantityrequired As Double
        Dim attachtxt1 As String
        Dim attachtxt2customer As String
        Dim buyprice As Double
        Dim additional2 As Double
        Dim optionminchar As Double
        Dim optionmaxchar As Double
        Dim swatchid As Integer
        Dim adprice As Double
        Dim cartitemid As Integer

        Dim nscode As Object
        'check error
        nscode = checksqlN(theid)
        If IsNumeric(theid) = False Then
            GoTo error1
        End If


        OpenDataReader("select * from [itemextra] where id=" & theid)


        If ReadDataItem.Read Then

            itemid = ReadData("pid_")
            showprice1 = ReadDataN2("showprice")
            buyprice1 = ReadDataN2("buyprice")
            quantityrequired = ReadDataN2("quantityrequired")
            attachtxt1 = ReadData("attachtxt")
            attachtxt2customer = ReadData("attachtxt2customer")

            taxable = ReadData("taxable")
            If taxable = "Custom" And custpricelevel = "levelb" Then
                showtxt = ReadData("showtxtb")
                showprice = ReadDataN2("showpriceb")
                additional = ReadDataN2("additionalb")
            ElseIf taxable = "Custom" And custpricelevel = "levelc" Then
                showtxt = ReadData("showtxtc")
                showprice = ReadDataN2("showpricec")
                additional = ReadDataN2("additionalc")
            Else
                showtxt = ReadData("showtxt")
                showprice = ReadDataN2("showprice")
                additional = ReadDataN2("additional")
            End If
            If custpricedisc > 0 Then
                showprice = showprice - (Math.Round((showprice * (custpricedisc * 0.01)), 2))
                additional = additional - (Math.Round((additional * (custpricedisc * 0.01)), 2))
            End If
            If showtxt = "hide" Then
                showprice = additional
            Else
                showprice = showprice
            End If

            taxable = ReadData("taxable")
            If taxable = "hide" Then
            Else
                taxable = ptaxable
            End If


            buyprice = ReadDataN2("buyprice")
            additional2 = ReadDataN2("additional2")
            showoption = ReadData("showoption")
            showoption2 = ReadData("showoption2")
            optionminchar = ReadDataN2("optionminchar")
            optionmaxchar = ReadDataN2("optionmaxchar")
            If optionmaxchar = 0 Then
                optionmaxchar = 49
            End If
            swatchid = ReadData("swatchid")
        Else
            CloseData()
            GoTo error1
        End If

        'get swatch images
        CloseData()

        attachtxt2 = ""
        attachtxt = ""
        OpenDataReader("select * from [itemoptions] where id=" & swatchid)
        If ReadDataItem.Read Then
            attachtxt2 = ReadData("attachtxt2")
            attachtxt = ReadData("imgname")
        End If
        CloseData()
        If attachtxt2 = "1" Then
            'checklength
            If Len(addtxt) < optionminchar Or Len(addtxt) > optionmaxchar Then
                id = 1
            End If
        End If
        If attachtxt2 = "1" Then
            'check value
            If IsNumeric(savecurr(addtxt1)) = False Then
                id = 1
            End If
        End If


        'showprice
        If attachtxt1 = "levelb" Then
            showprice2 = buyprice
        ElseIf attachtxt1 = "levelc" Then
            showprice2 = "+" & buyprice
        ElseIf attachtxt1 = "1" Then
            showprice2 = 0
        Else
            showprice2 = showprice
        End If
        If attachtxt2 = "1" Then
            showprice2 = savecurr(addtxt1)
        End If

        If IsNumeric(showprice2) = False Then
            showprice2 = 0
        End If

        'additional price
        If attachtxt2customer = "levelb" Then
            showadditional = additional2
        ElseIf attachtxt2customer = "levelc" Then
            showadditional = "+" & additional2
        ElseIf attachtxt1 = "1" Then
            showadditional = 0
        Else
            showadditional = checkNullN(showprice1)
        End If

        If IsNumeric(showadditional) = False Then
            showadditional = 0
        End If

        adprice = quantityrequired * CDbl(pqty)


        If id = 0 Then
            If ztype = "cart" Then
                OpenDataWriter("cart")
            Else
                OpenDataWriter("cartorder")
            End If

            AddData("cartid", pcartid, "text")
            AddData("itemid", itemid, "d")
            AddData("price", showprice2, "d")
            AddData("quantityrequired", adprice, "d")
            AddData("additional", showadditional, "d")
            AddData("discounted", precid, "d")
            AddData("showoption2", showoption2, "text")
            AddData("itemcode", Left(attachtxt & vbCrLf & showoption, 255), "text")
            AddData("showoptiondata", theid, "d")
            AddData("attachtxt2", addtxt, "text")
            AddData("taxable", taxable, "text")
            cartitemid = SaveData()
        End If

error1:
        Return id
    End Function


    Sub updatecartitems(ByVal cartid As String)
        Dim id As Integer
        Dim id2 As Object = getrequest("numberitems")
        Dim taxable As String
        Dim codesarray As Array

        If IsNumeric(id2) = False Then
            Exit Sub
        End If

        If id2 > 100 Then
            id2 = 100
        End If

        For id = 1 To id2

            Dim vitemid As String
            Dim itemqty As String
            Dim cartitemid As String
            cartitemid = getrequest("itemid_" & id)
            itemqty = getrequest("itemqty_" & id)
            vitemid = getrequest("pid_" & id)
            Dim showoption As String = ""

            If IsNumeric(itemqty) And IsNumeric(vitemid) And IsNumeric(cartitemid) Then

                itemqty = Int(itemqty)
                If itemqty > 999999 Then itemqty = 1


                If itemqty > 0 Then

                    Dim showprice As Double = 0
                    Dim additional As Double = 0
                    Dim showtxt As String = ""
                    Dim buyprice As String = ""
                    OpenDataReader("select * from [cartorder] where cartid='" & FormatSqlText(cartid) & "' and cartitemid=" & cartitemid)

                    If ReadDataItem.Read Then
                        taxable = ReadData("taxable")
                        If taxable = "Custom" And custpricelevel = "levelb" Then
                            showtxt = ReadData("showtxtb")
                            showprice = ReadDataN2("showpriceb")
                            additional = ReadDataN2("additionalb")
                        ElseIf taxable = "Custom" And custpricelevel = "levelc" Then
                            showtxt = ReadData("showtxtc")
                            showprice = ReadDataN2("showpricec")
                            additional = ReadDataN2("additionalc")
                        Else
                            showtxt = ReadData("showtxt")
                            showprice = ReadDataN2("price")
                            additional = ReadDataN2("additional")
                        End If


                        If custpricedisc > 0 Then

                            showprice = showprice - (Math.Round((showprice * (custpricedisc * 0.01)), 2))
                            additional = additional - (Math.Round((additional * (custpricedisc * 0.01)), 2))
                        End If
                        If showtxt = "hide" Then
                            showprice = additional
                        Else
                            showprice = showprice
                        End If
                    Else
                        buyprice = "You have found a hidden item."
                    End If

                    CloseData()

                    If disc2en = 1 Then
                        getitemprice(vitemid, itemqty, showprice, additional, showtxt)
                        showprice = pdqtydiscountprice
                    End If

                    Dim s1 As String = "select * from [cartorder] where cartid='" & FormatSqlText(cartid) & "' and (cartitemid=" & cartitemid & " or discounted=" & cartitemid & ")"
                    Dim ds As New DataSet
                    FillDataSet(ds, s1, "c")
                    Dim pquantityrequired As Integer
                    Dim id4 As Integer
                    Dim id3 As Integer = 0
                    Dim pdsql As New ArrayList
                    Dim total As String

                    For id4 = 0 To ds.Tables(0).Rows.Count - 1

                        pquantityrequired = checkNullN(ds.Tables(0).Rows(id4)("showoptiondata"))
                        If pquantityrequired = 0 Then
                            id3 = 1
                        Else
                            'item exists
                            OpenDataReader("select quantityrequired from [itemextra] where id=" & pquantityrequired)
                            If ReadDataItem.Read Then
                                id3 = ReadDataN("quantityrequired")
                            Else
                                id3 = 0
                            End If
                            CloseData()
                        End If


                        total = CStr(CDec(id3) * Convert.ToDecimal(itemqty))
                        sql = "update [cartorder] set quantityrequired=" & SaveNum(total) & " where cartitemid=" & ds.Tables(0).Rows(id4)("cartitemid")
                        pdsql.Add(sql)

                    Next

                    'update item
                    Dim ct As Integer


                    For ct = 0 To pdsql.Count - 1
                        sqlexecute(pdsql(ct))
                    Next


                    If buyprice = "You have found a hidden item." Then
                        sqlexecute("update [cartorder] set quantityrequired=" & SaveNum(itemqty) & " where cartitemid=" & cartitemid & " and cartid='" & FormatSqlText(cartid) & "'")
                    Else
                        sqlexecute("update [cartorder] set quantityrequired=" & SaveNum(itemqty) & ", buyprice=" & SaveNumInSql(showprice) & " where cartitemid=" & cartitemid & " and cartid='" & FormatSqlText(cartid) & "'")
                    End If


                Else
                    'delete item
                    sqlexecute("update [cartorder] set quantityrequired=0 where cartitemid=" & cartitemid & " and cartid='" & FormatSqlText(cartid) & "'")
                    sqlexecute("update [cartorder] set quantityrequired=0 where cartitemid=" & cartitemid & " and cartid='" & FormatSqlText(cartid) & "'")
                End If

            End If
        Next

        ResetOrderShipping()
        If getcookie("discountcodesarray") <> "" Then
            codesarray = Split(getcookie("discountcodesarray"), "|")
            applydiscounts(cartid, codesarray(0))
        End If

    End Sub
End Class
End Namespace
