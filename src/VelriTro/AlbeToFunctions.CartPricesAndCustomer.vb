Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    Public Sub updatecartprices(ByVal cartid As String)
        Dim sitems As Array

        Dim scriptstring As String

        scriptstring = StringTable.GetString(112741) & FormatSqlText(cartid) & StringTable.GetString(112822)

        Dim dscart As New DataSet
        FillDataSet(dscart, scriptstring, StringTable.GetString(112849))

        Dim dsindex As Integer
        For dsindex = 0 To dscart.Tables(0).Rows.Count - 1
            Dim sHigh As String
            Dim dblLow As Double
            Dim dblHigh As Double
            Dim quantity As Integer
            Dim itemid As String
            Dim pricelevel As String
            Dim updatecart As String
            Dim strsql As String
            Dim strid As String
            Dim comboprice As String
            strid = checkNullN(dscart.Tables(0).Rows(dsindex).Item(StringTable.GetString(8928)))
            quantity = checkNullN(dscart.Tables(0).Rows(dsindex).Item(StringTable.GetString(31334)))
            itemid = checkNullN(dscart.Tables(0).Rows(dsindex).Item(StringTable.GetString(31168)))
            comboprice = ""
            If quantity > 0 Then
                dblLow = 0
                dblHigh = 0
                sHigh = ""
                updatecart = ""
                OpenDataReader(StringTable.GetString(108937) & itemid)

                If ReadDataItem.read() Then
                    pricelevel = ReadData(StringTable.GetString(107446))
                    If pricelevel = StringTable.GetString(486) And custpricelevel = StringTable.GetString(29362) Then
                        sHigh = ReadData(StringTable.GetString(107465))
                        dblLow = ReadDataN2(StringTable.GetString(107501))
                        dblHigh = ReadDataN2(StringTable.GetString(107480))
                    ElseIf pricelevel = StringTable.GetString(486) And custpricelevel = StringTable.GetString(29365) Then
                        sHigh = ReadData(StringTable.GetString(107514))
                        dblLow = ReadDataN2(StringTable.GetString(107550))
                        dblHigh = ReadDataN2(StringTable.GetString(107529))
                    Else
                        sHigh = ReadData(StringTable.GetString(31321))
                        dblLow = ReadDataN2(StringTable.GetString(31276))
                        dblHigh = ReadDataN2(StringTable.GetString(31302))
                    End If
                    If custpricedisc > 0 Then
                        dblLow = dblLow - Math.Round(dblLow * (custpricedisc * 0.01), 2)
                        dblHigh = dblHigh - Math.Round(dblHigh * (custpricedisc * 0.01), 2)
                    End If
                    If sHigh = StringTable.GetString(491) Then
                        dblLow = dblHigh
                    Else
                        dblLow = dblLow
                    End If
                Else
                    updatecart = StringTable.GetString(2182)
                End If
                CloseData()
                If disc2en = 1 Then
                    Dim optionsadder1 As String = getitemprice(itemid, quantity, dblLow, dblHigh, sHigh)
                    dblLow = pdqtydiscountprice
                End If
                strsql = StringTable.GetString(111522) & FormatSqlText(cartid) & StringTable.GetString(111603) & strid
                Dim dsmods As New DataSet
                FillDataSet(dsmods, strsql, StringTable.GetString(21699))
                Dim qty2 As Integer = 0
                Dim qtylist As New System.Collections.ArrayList
                Dim dsindex2 As Integer

                For dsindex2 = 0 To dsmods.Tables(0).Rows.Count - 1
                    Dim optionid As Integer
                    optionid = checkNullN(dsmods.Tables(0).Rows(dsindex2).Item(StringTable.GetString(108856)))

                    If optionid = 0 Then
                        qty2 = 1
                    Else
                        OpenDataReader(StringTable.GetString(111628) & optionid)
                        If ReadDataItem.read() Then
                            qty2 = ReadDataN(StringTable.GetString(111163))
                        Else
                            qty2 = 0
                        End If
                        CloseData()
                    End If
                    Dim tempresult As String
                    tempresult = Decimal.Multiply(qty2, Convert.ToDecimal(quantity))
                    sql = StringTable.GetString(112424) & SaveNum(tempresult) & StringTable.GetString(21678) & dsmods.Tables(0).Rows(dsindex2).Item(StringTable.GetString(8928))
                    qtylist.Add(sql)
                Next
                For dsindex2 = 0 To qtylist.Count - 1
                    sqlexecute(qtylist(dsindex2))
                Next

                If updatecart = StringTable.GetString(2182) Then
                    sqlexecute(StringTable.GetString(112424) & SaveNum(quantity) & StringTable.GetString(21678) & strid & StringTable.GetString(112479) & FormatSqlText(cartid) & StringTable.GetString(112506))

                Else
                    sqlexecute(StringTable.GetString(112424) & SaveNum(quantity) & StringTable.GetString(112575) & SaveNumInSql(dblLow) & StringTable.GetString(21678) & strid & StringTable.GetString(112479) & FormatSqlText(cartid) & StringTable.GetString(112506))

                End If
            Else
                sqlexecute(StringTable.GetString(112592) & strid & StringTable.GetString(112479) & FormatSqlText(cartid) & StringTable.GetString(24349))
                sqlexecute(StringTable.GetString(112659) & strid & StringTable.GetString(112479) & FormatSqlText(cartid) & StringTable.GetString(24349))
            End If
        Next
        ResetOrderShipping()
        updateminicart = StringTable.GetString(491)
        Dim sOk As Boolean
        sOk = getordertotals(StringTable.GetString(21642), "", "", cartid)

        'applydiscounts
        If getcookie(StringTable.GetString(112732)) <> "" Then
            sitems = Split(getcookie(StringTable.GetString(112732)), StringTable.GetString(45309))
            applydiscounts(cartid, sitems(0))

        End If


    End Sub
    Public Sub ResetOrderShipping()
        Dim sql As String
        Dim serr As String = getcookie(StringTable.GetString(112868))
        Dim sCartID As String
        sCartID = getcookie(StringTable.GetString(108890))

        If IsNumeric(serr) And IsNumeric(sCartID) Then
            sql = StringTable.GetString(112883) & serr & StringTable.GetString(112479) & sCartID & StringTable.GetString(24349)

            sqlexecute(sql)
        End If

    End Sub
    Public Sub deletecartitem(ByVal srecid As String)

        Dim iCartRecID As String
        iCartRecID = srecid
        Dim sCartID As String
        sCartID = getcookie(StringTable.GetString(108890))

        If IsNumeric(iCartRecID) = False Then Exit Sub

        Dim tempcartid As Object
        tempcartid = checksqlT(sCartID)
        Dim sitems As Array

        sqlexecute(StringTable.GetString(113047) & FormatSqlText(sCartID) & StringTable.GetString(113124) & iCartRecID & StringTable.GetString(108739) & iCartRecID & StringTable.GetString(24408))

        ResetOrderShipping()
        If getcookie(StringTable.GetString(112732)) <> "" Then
            sitems = Split(getcookie(StringTable.GetString(112732)), StringTable.GetString(45309))
            applydiscounts(sCartID, sitems(0))

        End If


    End Sub
    Public Sub deletewishlistitem(ByVal srecid As String)

        Dim iCartRecID As String
        iCartRecID = srecid
        Dim sCartID As String
        sCartID = getcookie(StringTable.GetString(9839))

        If IsNumeric(iCartRecID) = False Then Exit Sub

        sqlexecute(StringTable.GetString(113145) & FormatSqlText(sCartID) & StringTable.GetString(113124) & iCartRecID & StringTable.GetString(108739) & iCartRecID & StringTable.GetString(24408))


    End Sub

    Public Function FormatSqlText(ByVal strin As String) As String
        FormatSqlText = Replace(strin, StringTable.GetString(24349), StringTable.GetString(24766))
        FormatSqlText = Replace(FormatSqlText, StringTable.GetString(24771), "")
    End Function
    Public Function FixcryptAP(ByVal strin As String) As String
        FixcryptAP = Replace(strin, StringTable.GetString(24349), StringTable.GetString(24766))
        If MasterFunctions.dbtype = StringTable.GetString(898) Then
            FixcryptAP = Replace(FixcryptAP, StringTable.GetString(24771), StringTable.GetString(24774))
        ElseIf MasterFunctions.dbtype = StringTable.GetString(21771) Then
            FixcryptAP = Replace(FixcryptAP, StringTable.GetString(24771), StringTable.GetString(24803))
        End If
    End Function
    Public Function getCustomerVariables(ByVal scustomerid As String) As Boolean
        If IsNumeric(scustomerid) Then

        Else
            Return 0
        End If
        OpenDataReader(StringTable.GetString(113222) & scustomerid)
        If ReadDataItem.read() Then
            If demomode = StringTable.GetString(491) And adminlevel > -1 Then
                sEmail = StringTable.GetString(22356)
                sPhone = StringTable.GetString(22201)
                sName = StringTable.GetString(22171)
                sCompany = StringTable.GetString(113287)
                sStreet1 = StringTable.GetString(22533)
                sStreet2 = ""
                sCity = StringTable.GetString(22599)
                sState = StringTable.GetString(22629)
                sZip = StringTable.GetString(22641)
                sCountry = StringTable.GetString(22667)
            Else
                sEmail = ReadData(StringTable.GetString(23106))
                sPhone = ReadData(StringTable.GetString(22190))
                sName = ReadData(StringTable.GetString(22694))
                sCompany = ReadData(StringTable.GetString(22468))
                sStreet1 = ReadData(StringTable.GetString(22518))
                sStreet2 = ReadData(StringTable.GetString(22564))
                sCity = ReadData(StringTable.GetString(22590))
                sState = ReadData(StringTable.GetString(22618))
                sZip = ReadData(StringTable.GetString(22634))
                sCountry = ReadData(StringTable.GetString(22652))
            End If
            sPassword = ReadDataX(StringTable.GetString(10456))
            iCustomerid = ReadDataN2(StringTable.GetString(8928))
            sTempkey = ReadData(StringTable.GetString(113322))
            Dim sfarray As Integer
            sfarray = InStr(sName, StringTable.GetString(20465))
            If sfarray > 0 Then
                sFirstName = Left(sName, sfarray - 1)
                sLastName = Replace(sName, sFirstName & StringTable.GetString(20465), "")
            Else
                sLastName = sName
            End If
        Else
            CloseData()
            Return 0
        End If
        CloseData()
        Return 1
    End Function

End Class
End Namespace
