' Builds nested link markup for a category image menu in the shared CssBuilder. It reads rows from
' the first table of dscat, where each row's oi_parentid points to its parent's oi_categoryid.
' getimenusubs writes the level below a given category, and getimenusubs1 and getimenusubs2 then
' call each other to go deeper. Each level adds a positioning rule, one link per child and a
' closing div, and the descent stops at a category with no children. getversion turns the
' executing assembly's version into a short display string.
Imports System.Text
Imports System.Reflection
Imports System.Web
Imports System.Web.UI

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page
#Region "Global Variables"
#End Region
    ''' <summary>
    ''' Makes two passes over the rows: the first finds whether tempid has any children and the
    ''' second emits them. nodot1 is only passed on, increased by one.
    ''' </summary>
    Public Sub getimenusubs(ByVal tempid, ByVal nodot1)
        Dim i As Integer
        Dim thelink As String
        Dim finddot2 As String
        finddot2 = ""
        For i = 0 To dscat.Tables(0).Rows.Count - 1
            ' The loop sets a flag and keeps going, so every row is scanned even after the first
            ' match.
            If checkNullN(dscat.Tables(0).Rows(i).Item("oi_parentid")) = tempid Then
                finddot2 = "x"
            End If
        Next
        If finddot2 = "x" Then
            ' Replace acts on every "submenu{" in the whole builder, not only this level's text.
            ' The new text no longer holds "submenu{", so later calls do not match it again.
            CssBuilder.Replace("submenu{", "submenu {display:block;}")
            ' This level is offset imenuwidth2 pixels to the right and 1px down, while the deeper
            ' levels are shifted upward instead.
            CssBuilder.Append("#products.submenu2 {position:relative;display:block;background-color: transparent;left:" & imenuwidth2 & "px;top:1px;}")
            For i = 0 To dscat.Tables(0).Rows.Count - 1
                If checkNullN(dscat.Tables(0).Rows(i).Item("oi_parentid")) = tempid Then
                    ' An empty urlrewriteon gives a plain query-string link. Any other value
                    ' builds the link with getcategoryurl from the row's id, name and status.
                    If urlrewriteon = "" Then
                        thelink = _baseUrl & "category.aspx?categoryid=" & dscat.Tables(0).Rows(i).Item("oi_categoryid")
                    Else
                        thelink = getcategoryurl(CInt(checkNullN(dscat.Tables(0).Rows(i).Item("oi_categoryid"))), checkNull(dscat.Tables(0).Rows(i).Item("oc_name")), checkNull(dscat.Tables(0).Rows(i).Item("oi_status")))
                    End If
                    ' The category name is HTML-encoded, but the link is written exactly as built.
                    CssBuilder.Append("<a href=""" & thelink & """ class=imenu>" & dohtmlencode(dscat.Tables(0).Rows(i).Item("oc_name")) & "</a>")
                    getimenusubs1(dscat.Tables(0).Rows(i).Item("oi_categoryid"), nodot1 + 1)
                End If
            Next
            CssBuilder.Append("</div>")
        Else
            ' With no children, the "submenu{" placeholder is removed rather than expanded, yet a
            ' closing div is still added, so each call appends exactly one "</div>".
            CssBuilder.Replace("submenu{", "")
            CssBuilder.Append("</div>")
        End If
    End Sub
    Public Sub getimenusubs1(ByVal tempid, ByVal nodot1)
        Dim i As Integer
        Dim thelink As String
        Dim finddot2 As String
        finddot2 = ""
        For i = 0 To dscat.Tables(0).Rows.Count - 1
            If checkNullN(dscat.Tables(0).Rows(i).Item("oi_parentid")) = tempid Then
                finddot2 = "x"
            End If
        Next
        If finddot2 = "x" Then
            CssBuilder.Replace("submenu{", "submenu {display:block;}")
            ' Deeper levels move up by imenuwidth2 minus 30; for example, imenuwidth2 = 150 gives
            ' left:150px;top:-120px.
            CssBuilder.Append("#products.submenu2 {position:relative;display:block;background-color: transparent;left:" & imenuwidth2 & "px;top:-" & (imenuwidth2 - 30) & "px;}")
            For i = 0 To dscat.Tables(0).Rows.Count - 1
                If checkNullN(dscat.Tables(0).Rows(i).Item("oi_parentid")) = tempid Then
                    If urlrewriteon = "" Then
                        thelink = _baseUrl & "category.aspx?categoryid=" & dscat.Tables(0).Rows(i).Item("oi_categoryid")
                    Else
                        thelink = getcategoryurl(CInt(checkNullN(dscat.Tables(0).Rows(i).Item("oi_categoryid"))), checkNull(dscat.Tables(0).Rows(i).Item("oc_name")), checkNull(dscat.Tables(0).Rows(i).Item("oi_status")))
                    End If
                    CssBuilder.Append("<a href=""" & thelink & """ class=imenu>" & dohtmlencode(dscat.Tables(0).Rows(i).Item("oc_name")) & "</a>")
                    ' Control passes to getimenusubs2, which calls back into this method, so the
                    ' pair goes one level deeper per call until a category has no children.
                    getimenusubs2(dscat.Tables(0).Rows(i).Item("oi_categoryid"), nodot1 + 1)
                End If
            Next
            CssBuilder.Append("</div>")
        Else
            CssBuilder.Replace("submenu{", "")
            CssBuilder.Append("</div>")
        End If
    End Sub
    ''' <summary>
    ''' Identical to getimenusubs1 except that it recurses into getimenusubs1, so the two alternate
    ''' down the tree.
    ''' </summary>
    Public Sub getimenusubs2(ByVal tempidb, ByVal nodot2)
        Dim i As Integer
        Dim thelink As String
        Dim finddot As String
        finddot = ""
        For i = 0 To dscat.Tables(0).Rows.Count - 1
            If checkNullN(dscat.Tables(0).Rows(i).Item("oi_parentid")) = tempidb Then
                finddot = "x"
            End If
        Next
        If finddot = "x" Then
            CssBuilder.Replace("submenu{", "submenu {display:block;}")
            CssBuilder.Append("#products.submenu2 {position:relative;display:block;background-color: transparent;left:" & imenuwidth2 & "px;top:-" & (imenuwidth2 - 30) & "px;}")
            For i = 0 To dscat.Tables(0).Rows.Count - 1
                If checkNullN(dscat.Tables(0).Rows(i).Item("oi_parentid")) = tempidb Then
                    If urlrewriteon = "" Then
                        thelink = _baseUrl & "category.aspx?categoryid=" & dscat.Tables(0).Rows(i).Item("oi_categoryid")
                    Else
                        thelink = getcategoryurl(CInt(checkNullN(dscat.Tables(0).Rows(i).Item("oi_categoryid"))), checkNull(dscat.Tables(0).Rows(i).Item("oc_name")), checkNull(dscat.Tables(0).Rows(i).Item("oi_status")))
                    End If
                    CssBuilder.Append("<a href=""" & thelink & """ class=imenu>" & dohtmlencode(dscat.Tables(0).Rows(i).Item("oc_name")) & "</a>")
                    getimenusubs1(dscat.Tables(0).Rows(i).Item("oi_categoryid"), nodot2 + 1)
                End If
            Next
            CssBuilder.Append("</div>")
        Else
            CssBuilder.Replace("submenu{", "")
            CssBuilder.Append("</div>")
        End If
    End Sub
    Public Function getversion() As String
        Dim st1 As String
        Dim sp1 As String
        Dim sm1 As String
        Dim pstr As String
        Try
            sp1 = Assembly.GetExecutingAssembly().GetName().Version.ToString()
        Catch objException As Exception
            ' "N/A" then goes through the same steps: Right gives "N/A" and Left with length 0
            ' gives "", so the result is ".N/A".
            sp1 = "N/A"
        End Try
        sp1 = Replace(sp1, ".", "")
        sm1 = Right(sp1, 3)
        pstr = Left(sp1, Len(sp1) - 3)
        sp1 = pstr & "." & sm1
        st1 = sp1
        If Len(TextSlotZero) > 0 Then
            st1 = st1
        End If
        getversion = st1
    End Function
End Class
End Namespace
