Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Net.Mail
Imports System.Math
Imports App.Resources

Namespace VelriTro
    Partial Public Class AlbeToFunctions
        Inherits System.Web.UI.Page

        ''' <summary>
        ''' Works out a shipping charge for an order. When saddon is non-empty, it looks up svccode
        ''' in the parallel xmlservice and xmlcharge lists. Otherwise it chooses by smethod: a rate
        ''' row whose smin..smax band holds the subtotal, weight or item count; a sum over rows for
        ''' the visitor's zip cookie; or handling alone for any other method. Each successful path
        ''' adds the handling fee and raises the result to the minimum smin. Failure is signalled by
        ''' -9 when no add-on service matches and -8 when nothing can be charged.
        ''' </summary>
        Public Function getshippingrate(ByVal sordersub As Double, ByVal sweight As Double, ByVal snoofitems As Double, ByVal sid As Double, ByVal smethod As String, ByVal smin As Double, ByVal shand As Double, ByVal saddon As String, ByVal svccode As String) As Double

            Dim j As Integer
            Dim temp2 As String
            Dim totalfreight, sfreightper1, sfreightper2 As Double

            'saddon is for other shipping service. For example USPS Parcel
            If saddon <> "" Then

                ' Entry j of xmlcharge and entry j of xmlservice describe the same service, and
                ' the first code match wins.
                For j = 0 To xmlcharge.Count - 1

                    If UCase(svccode) = Mid(xmlservice(j), 1) Then
                        ' For example, a charge of 7.50 plus 2.00 handling gives 9.50, and an smin
                        ' of 10 raises it to 10.
                        totalfreight = xmlcharge(j) + shand
                        If totalfreight < smin Then
                            totalfreight = smin
                        End If

                        getshippingrate = totalfreight
                        Exit Function
                    End If
                Next

                ' This is reached only when no service code matched.
                Return -9.0

            End If

            If smethod = "qty" Then
                ' Only the first row returned is read, further down.
                OpenDataReader("select * from shipping where sid=" & sid & " AND smax >=" & SaveNumInSql(sordersub) & " AND smin <= " & SaveNumInSql(sordersub) & StringTable.GetString(158315))
            ElseIf smethod = "weight" Then
                OpenDataReader("select * from shipping where sid=" & sid & " AND smax >=" & SaveNumInSql(sweight) & " AND smin <= " & SaveNumInSql(sweight) & StringTable.GetString(158515))
            ElseIf smethod = "items" Then
                OpenDataReader("select * from shipping where sid=" & sid & " AND smax >=" & snoofitems & " AND smin <= " & snoofitems & StringTable.GetString(158515))
            ElseIf smethod = "Zip" Then
                OpenDataReader(StringTable.GetString(158661) & Replace(getcookie("zip"), "'", "''") & StringTable.GetString(24349))

                ' Each row adds sfreight times sfreightper, skipping rows whose sfreight is not
                ' positive, so rows 2 × 3.5 and 1 × 4 total 11.
                Do While ReadDataItem.Read()
                    sfreightper1 = ReadDataN2("sfreight")
                    sfreightper2 = ReadDataN2("sfreightper")
                    If sfreightper1 > 0 Then
                        totalfreight += sfreightper1 * sfreightper2
                    End If
                Loop

                totalfreight = totalfreight + shand
                If totalfreight < smin Then
                    totalfreight = smin
                End If
                CloseData()

                getshippingrate = totalfreight
                Exit Function
            Else
                ' Methods with no branch of their own charge handling only, still subject to the
                ' minimum.
                totalfreight = shand
                If totalfreight < smin Then
                    totalfreight = smin
                End If
                getshippingrate = totalfreight
                Exit Function
            End If

            If ReadDataItem.Read() Then

                temp2 = ReadData("stype1")

                ' A "%" row scales by the measure. For qty, sfreightper is a percentage of the
                ' subtotal plus a flat sfreight, so 200 at 5% plus 3 gives 13.
                If temp2 = "%" Then
                    If smethod = "qty" Then
                        totalfreight = Round(sordersub * (ReadDataN2("sfreightper") * 0.01), 2) + ReadDataN2("sfreight")
                    ElseIf smethod = "weight" Then
                        totalfreight = Round(sweight * ReadDataN2("sfreight"), 2)
                    ElseIf smethod = "items" Then
                        totalfreight = Round(snoofitems * ReadDataN2("sfreight"), 2)
                    Else
                        totalfreight = -8.0
                    End If
                Else
                    ' Any other row type treats sfreightper as a flat charge.
                    totalfreight = ReadDataN2("sfreightper")
                End If

                totalfreight = totalfreight + shand
                If totalfreight < smin Then
                    totalfreight = smin
                End If

            ElseIf shand > 0 Or smin > 0 Then
                ' With no band row, the larger of handling and minimum is charged. When the two
                ' are equal, both tests assign the same value.
                If shand <= smin Then
                    totalfreight = smin
                End If
                If shand >= smin Then
                    totalfreight = shand
                End If
            Else
                totalfreight = -8.0
            End If

            ' This closes the reader opened by the band query, since the Zip and fallback branches
            ' have already returned.
            CloseData()

            getshippingrate = totalfreight

        End Function
    End Class
End Namespace
