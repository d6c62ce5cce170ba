Imports System.Math
Imports System.Data.SqlClient
Imports System.Web
Imports System.Text
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic.CallType
Imports App.Resources


Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page


    Function AddDatatocarts(ByVal scartid As String, ByVal xtype As String) As Integer
        setPDshopculture()
        checksqlT(scartid)

        Dim optionsavailable As String, optionsadded As String, xv As Integer, optionforced As Object
        Dim vitemid As String = getrequest(StringTable.GetString(9286))
        Dim qty As String = getrequest(StringTable.GetString(31334))
        Dim custom As String = getrequest(StringTable.GetString(108903))
        If custom = "" Then custom = StringTable.GetString(9299)

        If IsNumeric(qty) = False Or IsNumeric(vitemid) = False Or IsNumeric(custom) = False Then
            pdRedirect(_baseUrl & StringTable.GetString(70648) & vitemid & StringTable.GetString(108920))
            Return 0
        End If
        If Int(qty) < 1 Then qty = 1
        If qty > 999999 Then
            'limit to 999999 per line
            pdRedirect(_baseUrl & StringTable.GetString(70648) & vitemid & StringTable.GetString(108920))
            Return 0
        End If
        qty = Int(qty) : optionsavailable = "" : optionsadded = ""

        'check if item is available
        OpenDataReader(StringTable.GetString(108937) & vitemid)
        Dim vprice As Double, vweight As Double, vtitle As String, vimageurl As String, pricelevel As String, iteminv As Double, itemdiscounted As String
        If CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
            vweight = ReadDataN2(StringTable.GetString(31373))
            pricelevel = ReadData(StringTable.GetString(107446))
            If pricelevel = StringTable.GetString(486) And custpricelevel = StringTable.GetString(29362) Then
                itemdiscounted = ReadData(StringTable.GetString(107465))
                vprice = ReadDataN2(StringTable.GetString(107501))
                iteminv = ReadDataN2(StringTable.GetString(107480))
            ElseIf pricelevel = StringTable.GetString(486) And custpricelevel = StringTable.GetString(29365) Then
                itemdiscounted = ReadData(StringTable.GetString(107514))
                vprice = ReadDataN2(StringTable.GetString(107550))
                iteminv = ReadDataN2(StringTable.GetString(107529))
            Else
                itemdiscounted = ReadData(StringTable.GetString(31321))
                vprice = ReadDataN2(StringTable.GetString(31276))
                iteminv = ReadDataN2(StringTable.GetString(31302))
            End If

            If custpricedisc > 0 Then
                vprice = vprice - Round(vprice * (custpricedisc * 0.01), 2)
                iteminv = iteminv - Round(iteminv * (custpricedisc * 0.01), 2)
            End If

            If itemdiscounted = StringTable.GetString(491) Then
                vprice = iteminv
            Else
                vprice = vprice
            End If

            vtitle = ReadData(StringTable.GetString(107613))
            vimageurl = ReadData(StringTable.GetString(108841))
        Else
            CloseData()
            Return 0
        End If
        CloseData()

        OpenDataReader(StringTable.GetString(109243) & vitemid & StringTable.GetString(109318))
        Dim optionslist As ArrayList, ac As Integer, optionvalue As String, newoptionsprice As String
        Dim xx As Object
        xx = 0 : optionforced = 0
        While CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)
            xx = xx + 1
            If ReadDataN(StringTable.GetString(109353)) = 1 Then
                If getrequest(StringTable.GetString(109364) & xx) = "" Or getrequest(StringTable.GetString(109364) & xx) = StringTable.GetString(109377) Then
                    optionforced = 1
                End If
            End If
        End While
        CloseData()

        If optionforced = 1 Then
            pdRedirect(_baseUrl & StringTable.GetString(70648) & vitemid & StringTable.GetString(109386))
            Return 0
        End If
        'End check options


        If disc2en = 1 Then
            Dim itemsoldas As String = getitemprice(vitemid, qty, vprice, iteminv, itemdiscounted)
            vprice = pdqtydiscountprice     'assign the bulk rate as the price
        End If

        If xtype = StringTable.GetString(108659) Then
            OpenDataWriter(StringTable.GetString(108867))
        Else
            OpenDataWriter(StringTable.GetString(109427))
        End If

        AddData(StringTable.GetString(108890), scartid, StringTable.GetString(24288))
        AddData(StringTable.GetString(31168), vitemid, StringTable.GetString(24288))
        AddData(StringTable.GetString(31276), vprice, StringTable.GetString(21645))
        AddData(StringTable.GetString(31334), qty, StringTable.GetString(2182))
        AddData(StringTable.GetString(31373), vweight, StringTable.GetString(21645))
        AddData(StringTable.GetString(108799), "", StringTable.GetString(24288))
        AddData(StringTable.GetString(30104), 0, StringTable.GetString(2182))
        AddData(StringTable.GetString(107613), vtitle, StringTable.GetString(24288))
        AddData(StringTable.GetString(108841), vimageurl, StringTable.GetString(24288))

        xv = SaveData()
        'Add ADD Ons

        Dim retval2 As Long
        Dim x As Integer
        retval2 = getScalar(StringTable.GetString(109450) & vitemid)
        If retval2 > 0 Then
            optionsavailable = StringTable.GetString(491)
            If custom = StringTable.GetString(9299) Then
                optionsavailable = StringTable.GetString(109539)
                optionslist = New ArrayList
                OpenDataReader(StringTable.GetString(109562) & vitemid)
                While CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)
                    optionslist.Add(ReadDataN2(StringTable.GetString(8928)))
                End While
                CloseData()
                For ac = 0 To optionslist.Count - 1
                    OpenDataReader(StringTable.GetString(109639) & optionslist(ac))
                    If CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
                        optionslist(ac) = ReadDataN2(StringTable.GetString(8928))
                    Else
                        optionslist(ac) = 0
                    End If
                    CloseData()
                Next
                For ac = 0 To optionslist.Count - 1
                    If optionslist(ac) > 0 Then
                        newoptionsprice = addoption(scartid, vitemid, qty, vimageurl, xv, optionslist(ac), "", xtype)
                        If newoptionsprice = 1 Then
                            optionsadded = StringTable.GetString(1408)
                        End If
                    End If
                Next
            End If
        End If

        'This will loop from 1 to x depending on the custom fields enabled in setup page
        If optionsavailable = StringTable.GetString(491) Then
            For ac = 1 To Convert.ToDecimal(custom)
                optionvalue = getrequest(StringTable.GetString(109364) & CStr(ac))
                If optionvalue = StringTable.GetString(9299) Or IsDBNull(optionvalue) Or optionvalue = "" Then
                Else
                    optionvalue = Replace(optionvalue, StringTable.GetString(20465), "")
                    If InStr(optionvalue, StringTable.GetString(24834)) <> 0 Then
                        Dim optionssplit As Array
                        Dim lastsplit As Integer
                        optionssplit = Split(optionvalue, StringTable.GetString(24834))
                        lastsplit = UBound(optionssplit)
                        For x = 0 To lastsplit
                            newoptionsprice = addoption(scartid, vitemid, qty, vimageurl, xv, optionssplit(x), getrequest(StringTable.GetString(109744) & optionssplit(x)), xtype)
                            If newoptionsprice = 1 Then
                                optionsadded = StringTable.GetString(1408)
                            End If
                        Next
                    Else
                        newoptionsprice = addoption(scartid, vitemid, qty, vimageurl, xv, optionvalue, getrequest(StringTable.GetString(109744) & optionvalue), xtype)
                        If newoptionsprice = 1 Then
                            optionsadded = StringTable.GetString(1408)
                        End If
                    End If
                End If
            Next
        End If

        If optionsadded = StringTable.GetString(1408) Then
            pdRedirect(_baseUrl & StringTable.GetString(70648) & vitemid & StringTable.GetString(109763) & qty & StringTable.GetString(109790) & xv & StringTable.GetString(109815) & scartid)
            Return 0
        Else
            Return xv
        End If
    End Function

End Class
End Namespace
