Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.Page
Imports System.Web.UI
Imports System.Text
Imports System.Math
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    Public Sub getpdmenusubs1(ByVal tempid, ByVal nodot1)
        Dim holder As String
        Dim k As Integer, strv As String
        strv = ""
        ' The first pass only checks whether tempid has any child rows. This way a category with
        ' no children emits no empty list wrapper.
        For k = 0 To dscat.Tables(0).Rows.Count - 1
            If checkNullN(dscat.Tables(0).Rows(k)(StringTable.GetString(30104))) = tempid Then
                strv = StringTable.GetString(1408)
            End If
        Next
        ' The opening and closing wrapper are written only when at least one child row was found,
        ' so they always come in pairs.
        If strv = StringTable.GetString(1408) Then
            CssBuilder.Append(StringTable.GetString(227218))
            For k = 0 To dscat.Tables(0).Rows.Count - 1
                If checkNullN(dscat.Tables(0).Rows(k)(StringTable.GetString(30104))) = tempid Then
                    ' With URL rewriting off, the link is the base URL plus the category id. With
                    ' it on, getcategoryurl builds it from the id, the name and a third column.
                    If urlrewriteon = "" Then
                        holder = _baseUrl & StringTable.GetString(70586) & dscat.Tables(0).Rows(k)(StringTable.GetString(8928))
                    Else
                        holder = getcategoryurl(checkNullN(dscat.Tables(0).Rows(k)(StringTable.GetString(8928))), checkNull(dscat.Tables(0).Rows(k)(StringTable.GetString(22694))), checkNull(dscat.Tables(0).Rows(k)(StringTable.GetString(107272))))
                    End If
                    ' The category name is HTML-encoded before it goes into the markup.
                    CssBuilder.Append(StringTable.GetString(227092) & holder & StringTable.GetString(6448) & dohtmlencode(dscat.Tables(0).Rows(k)(StringTable.GetString(22694))) & StringTable.GetString(227123))
                    ' This recurses one level only. getpdmenusubs2 never calls further, so the
                    ' nesting depth is fixed at two levels below tempid.
                    getpdmenusubs2(dscat.Tables(0).Rows(k)(StringTable.GetString(8928)), nodot1 + 1)
                End If
            Next
            CssBuilder.Append(StringTable.GetString(227265))
        End If
    End Sub

    Public Sub getpdmenusubs2(ByVal tempidb, ByVal nodot2)
        Dim holder As String
        Dim k As Integer, strv As String
        strv = ""
        ' The same two-pass rule applies as in getpdmenusubs1: a category with no children emits
        ' nothing.
        For k = 0 To dscat.Tables(0).Rows.Count - 1
            If checkNullN(dscat.Tables(0).Rows(k)(StringTable.GetString(30104))) = tempidb Then
                strv = StringTable.GetString(1408)
            End If
        Next
        If strv = StringTable.GetString(1408) Then
            CssBuilder.Append(StringTable.GetString(227348))
            For k = 0 To dscat.Tables(0).Rows.Count - 1
                If checkNullN(dscat.Tables(0).Rows(k)(StringTable.GetString(30104))) = tempidb Then
                    If urlrewriteon = "" Then
                        holder = _baseUrl & StringTable.GetString(70586) & dscat.Tables(0).Rows(k)(StringTable.GetString(8928))
                    Else
                        holder = getcategoryurl(checkNullN(dscat.Tables(0).Rows(k)(StringTable.GetString(8928))), checkNull(dscat.Tables(0).Rows(k)(StringTable.GetString(22694))), checkNull(dscat.Tables(0).Rows(k)(StringTable.GetString(107272))))
                    End If
                    CssBuilder.Append(StringTable.GetString(227092) & holder & StringTable.GetString(6448) & dohtmlencode(dscat.Tables(0).Rows(k)(StringTable.GetString(22694))) & StringTable.GetString(227123))
                End If
            Next
            CssBuilder.Append(StringTable.GetString(227397))
        End If
    End Sub

    Function getimenuhtml() As String
        Dim k As Integer
        Dim iDataColumn As DataColumn
        Dim result As String
        Dim str4 As String, str5 As String, holder As String, html As String
        ' When the cache flag is set, the stored text is returned and no database query runs.
        If pdloadfromcache = StringTable.GetString(1408) Then
            result = checkNull(HttpContext.Current.Cache(StringTable.GetString(213563)))
        Else
            str4 = StringTable.GetString(222658) & CategoryId & StringTable.GetString(222790) & SortOrder
            If urlrewriteon <> "" Then
                If MasterFunctions.dbtype = StringTable.GetString(21771) Then
                    str5 = StringTable.GetString(227422) & CategoryId & StringTable.GetString(224255) & IntSlotSix & StringTable.GetString(224304)
                Else
                    str5 = StringTable.GetString(228638) & CategoryId & StringTable.GetString(224255) & IntSlotSix & StringTable.GetString(224304)
                End If
            Else
                str5 = StringTable.GetString(229866) & CategoryId & StringTable.GetString(224255) & IntSlotSix & StringTable.GetString(224304)
            End If
            ' A fresh DataSet is filled on every build, so the sub-menu builders see only the rows
            ' loaded for this menu. Table 0 holds category rows and table 1 holds menu-bar rows.
            dscat = New DataSet
            FillDataSet2(dscat, str4, StringTable.GetString(204546), str5, StringTable.GetString(226177))
            iDataColumn = New DataColumn(StringTable.GetString(204571), Type.GetType(StringTable.GetString(21615)))
            dscat.Tables(0).Columns.Add(iDataColumn)
            ' The sub-menu builders append to this builder, so it must be created here before any
            ' of them run.
            CssBuilder = New System.Text.StringBuilder
            CssBuilder.Append(StringTable.GetString(230174) & icolor1 & StringTable.GetString(230289) & imenuwidth1 & StringTable.GetString(230306) & icolor1 & StringTable.GetString(230506))
            For k = 0 To dscat.Tables(1).Rows.Count - 1

                ' Only menu-bar rows whose column contains the marker text become top-level
                ' entries. Other rows add nothing.
                If InStr(checkNull(dscat.Tables(1).Rows(k)(StringTable.GetString(30625))), StringTable.GetString(7285)) > 0 Then
                    ' The link type chooses the target. Unknown types, like type 1, fall back to
                    ' the base URL.
                    Select Case checkNullN(dscat.Tables(1).Rows(k)(StringTable.GetString(30584)))
                        Case 1
                            holder = _baseUrl & ""
                        Case 2
                            holder = _baseUrl & StringTable.GetString(60278)
                        Case 3
                            holder = _secureBaseUrl & StringTable.GetString(85368)
                        Case 4
                            holder = _baseUrl & StringTable.GetString(66919)
                        Case 5
                            If urlrewriteon = "" Then
                                holder = _baseUrl & StringTable.GetString(70586) & dscat.Tables(1).Rows(k)(StringTable.GetString(26608))
                            Else
                                holder = getcategoryurl(checkNullN(dscat.Tables(1).Rows(k)(StringTable.GetString(26608))), checkNull(dscat.Tables(1).Rows(k)(StringTable.GetString(85397))), checkNull(dscat.Tables(1).Rows(k)(StringTable.GetString(85412))))
                            End If
                        Case 6
                            If urlrewriteon = "" Then
                                holder = _baseUrl & StringTable.GetString(70648) & dscat.Tables(1).Rows(k)(StringTable.GetString(9286))
                            Else
                                holder = getitemurl(checkNullN(dscat.Tables(1).Rows(k)(StringTable.GetString(9286))), checkNull(dscat.Tables(1).Rows(k)(StringTable.GetString(85433))), checkNull(dscat.Tables(1).Rows(k)(StringTable.GetString(85450))))
                            End If
                        Case 7
                            If urlrewriteon = "" Then
                                holder = _baseUrl & StringTable.GetString(70708) & dscat.Tables(1).Rows(k)(StringTable.GetString(30716))
                            Else
                                holder = getcustomurl(checkNullN(dscat.Tables(1).Rows(k)(StringTable.GetString(30716))), checkNull(dscat.Tables(1).Rows(k)(StringTable.GetString(85473))), checkNull(dscat.Tables(1).Rows(k)(StringTable.GetString(85498))))
                            End If
                        Case 8
                            holder = _baseUrl & StringTable.GetString(85521)
                        Case 9
                            holder = dscat.Tables(1).Rows(k)(StringTable.GetString(85552))
                        Case 10
                            holder = _secureBaseUrl & StringTable.GetString(85569)
                        Case 11
                            holder = _baseUrl & StringTable.GetString(85596)
                        Case Else
                            holder = _baseUrl & ""
                    End Select
                    CssBuilder.Append(StringTable.GetString(230547) & imenuwidth2 & StringTable.GetString(230616) & holder & StringTable.GetString(230663) & dscat.Tables(1).Rows(k)(StringTable.GetString(30524)) & StringTable.GetString(63308))
                    ' Only category links (type 5) with a positive category id get a sub-menu. For
                    ' example, id 12 with type 5 nests, but id 12 with type 6 does not.
                    If checkNullN(dscat.Tables(1).Rows(k)(StringTable.GetString(26608))) > 0 And checkNullN(dscat.Tables(1).Rows(k)(StringTable.GetString(30584))) = 5 Then
                        getimenusubs(dscat.Tables(1).Rows(k)(StringTable.GetString(26608)), 0)
                    Else
                        ' Replace acts on everything in the builder so far, not only on the
                        ' current entry.
                        CssBuilder.Replace(StringTable.GetString(230688), "")
                    End If
                    CssBuilder.Append(StringTable.GetString(230709))
                End If
            Next
            CssBuilder.Append(StringTable.GetString(230724))
            html = CssBuilder.ToString
            ' ToString has already copied the text into html, so clearing the builder leaves the
            ' result intact.
            CssBuilder.Length = 0
            ' The cache is written only when cacheen is 0. It uses the same key the cached branch
            ' reads, so a later call with pdloadfromcache set gets this text back.
            If cacheen = 0 Then
                HttpContext.Current.Cache(StringTable.GetString(213563)) = html
            End If
            result = html
        End If
        getimenuhtml = result
    End Function

End Class
End Namespace
