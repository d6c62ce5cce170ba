' Builds the HTML for one page column from a "^"-separated list of content tokens, and resizes the
' page's column widths to match the content that is present. getcoldata walks the tokens in order
' and appends one rendered block for each token that matches a known column-prefixed name, using
' the shared tempcolumdata_html buffer. setpagewidths changes the shared width fields leftcolw,
' middlecolw, rightcolw, spacercolw and spacercolw2 in place. It drops the side columns whose
' marker strings do not appear in the layout string and gives their width to the middle column.
Option Strict Off
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.HttpContext
Imports System.Web.Mail
Imports System.Web.UI.WebControls
Imports System.Web
Imports App.Resources


Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

#Region "templatefile parsing of columns and picture matching"
    ''' <summary>
    ''' Returns the concatenated HTML for column tempcol. A token adds output only when it equals
    ''' tempcol followed by a known suffix, so tokens meant for other columns in the same list are
    ''' skipped.
    ''' </summary>
    Public Function getcoldata(ByVal temppg As String, ByVal tempcol As String) As String
        ' The shared buffer is cleared first, so the result holds only this call's output and not
        ' what an earlier column left behind.
        tempcolumdata_html = ""
        Dim thistemppagedesc, singlerow As String
        ' An empty page descriptor yields an empty string and renders nothing.
        If IsDBNull(temppg) = True Or temppg = "" Then
            thistemppagedesc = ""
        Else
            ' When thisismobilepage is 1, all column content is suppressed and the empty buffer is
            ' returned.
            If thisismobilepage = 1 Then
                thistemppagedesc = ""
            Else
                ' Output order follows token order, and a repeated token renders twice. For
                ' example, "col2_html_topmenu^col2_html_custommenu" with tempcol "col2" gives the
                ' top-level categories followed by custom_menu HTML.
                Dim thispageecho() As String = Split(temppg, "^")
                For b = 0 To UBound(thispageecho)
                    ' Trimming lets spaces around the "^" separators still match exactly; the
                    ' comparison is otherwise case- and space-sensitive.
                    singlerow = Trim(thispageecho(b))
                    thistemppagedesc = tempcol & "_leftfeatureditems"
                    If singlerow = tempcol & "_leftfeatureditems" Then
                        ' The col2 and col2main_l columns take featured items from their own
                        ' col2-specific lists, and every other column uses the general lists.
                        If tempcol = "col2" Or tempcol = "col2main_l" Then
                            tempcolumdata_html &= getpdHeading(StringTable.GetString(95542), "", getfeatureditems("col2left_featureditems"), tempcol)
                        Else
                            tempcolumdata_html &= getpdHeading(StringTable.GetString(95542), "", getfeatureditems("middle_featureditems"), tempcol)
                        End If
                    End If
                    If singlerow = tempcol & "_rightfeatureditems" Then
                        If tempcol = "col2" Or tempcol = "col2main_l" Then
                            tempcolumdata_html &= getpdHeading(StringTable.GetString(95557), "", getfeatureditems("right_col2_featureditems"), tempcol)
                        Else
                            tempcolumdata_html &= getpdHeading(StringTable.GetString(95557), "", getfeatureditems("side_featureditems"), tempcol)
                        End If
                    End If
                    If singlerow = tempcol & "_centerfeatureditems" Then
                        If tempcol = "col2" Or tempcol = "col2main_l" Then
                            tempcolumdata_html &= getpdHeading(StringTable.GetString(95572), "", getfeatureditems("center_col2_featureditems"), tempcol)
                        Else
                            tempcolumdata_html &= getpdHeading(StringTable.GetString(95572), "", getfeatureditems("center_featureditems"), tempcol)
                        End If
                    End If
                    thistemppagedesc = tempcol & "_html_topcats"
                    If singlerow = tempcol & "_html_topcats" Then
                        tempcolumdata_html &= getcurrentcat()
                    End If
                    ' Reviews render only when itemreviewen is "1" and the itemid request value is
                    ' numeric, so a missing or non-numeric id adds nothing.
                    If itemreviewen = "1" Then
                        thistemppagedesc = tempcol & "_html_cattopdesc"
                        If singlerow = tempcol & "_html_cattopdesc" And IsNumeric(getrequest("itemid")) Then
                            tempcolumdata_html &= getpdHeading(StringTable.GetString(95759), "", getItemReviews(getrequest("itemid")), tempcol)
                        End If
                    End If
                    thistemppagedesc = tempcol & "_html_topmenu"
                    If singlerow = tempcol & "_html_topmenu" Then
                        tempcolumdata_html &= gettoplevelcats()
                    End If
                    thistemppagedesc = tempcol & "_html_custommenu"
                    If singlerow = tempcol & "_html_custommenu" Then
                        tempcolumdata_html &= custommenu_html
                    End If
                    thistemppagedesc = tempcol & StringTable.GetString(29373)
                    If singlerow = tempcol & StringTable.GetString(29373) Then
                        If tempcol = "col2" Then
                            tempcolumdata_html &= getpdHeading(StringTable.GetString(33008), "", getfeatureditems("col2_featureditems"), tempcol)
                        ElseIf tempcol = "col2main_l" Then
                            tempcolumdata_html &= getpdHeading(StringTable.GetString(33008), "", getfeatureditems("col2_featureditems"), tempcol)
                        Else
                            tempcolumdata_html &= getpdHeading(StringTable.GetString(95523), "", getfeatureditems(StringTable.GetString(21642)), tempcol)
                        End If
                    End If
                    thistemppagedesc = tempcol & StringTable.GetString(21642)
                    If singlerow = thistemppagedesc Then
                        tempcolumdata_html &= getpdHeading(StringTable.GetString(95786), "", htmlud1, tempcol)
                    End If
                    thistemppagedesc = tempcol & "_html_toppagedesc"
                    If singlerow = thistemppagedesc Then
                        tempcolumdata_html &= getpdHeading(StringTable.GetString(95797), "", htmlud2, tempcol)
                    End If
                    ' User-defined slots 1 to 8 map in order to htmlud3 through htmlud10, and
                    ' htmlud1 and htmlud2 are used above. The token must include the space, as in
                    ' "col2_html_user defined1".
                    If singlerow = tempcol & "_html_user defined1" Then
                        tempcolumdata_html &= getpdHeading(StringTable.GetString(95808), "", htmlud3, tempcol)
                    End If
                    If singlerow = tempcol & "_html_user defined2" Then
                        tempcolumdata_html &= getpdHeading(StringTable.GetString(95819), "", htmlud4, tempcol)
                    End If
                    If singlerow = tempcol & "_html_user defined3" Then
                        tempcolumdata_html &= getpdHeading(StringTable.GetString(95830), "", htmlud5, tempcol)
                    End If
                    If singlerow = tempcol & "_html_user defined4" Then
                        tempcolumdata_html &= getpdHeading(StringTable.GetString(95841), "", htmlud6, tempcol)
                    End If
                    If singlerow = tempcol & "_html_user defined5" Then
                        tempcolumdata_html &= getpdHeading(StringTable.GetString(95855), "", htmlud7, tempcol)
                    End If
                    If singlerow = tempcol & "_html_user defined6" Then
                        tempcolumdata_html &= getpdHeading(StringTable.GetString(95869), "", htmlud8, tempcol)
                    End If
                    If singlerow = tempcol & "_html_user defined7" Then
                        tempcolumdata_html &= getpdHeading(StringTable.GetString(95880), "", htmlud9, tempcol)
                    End If
                    If singlerow = tempcol & "_html_user defined8" Then
                        tempcolumdata_html &= getpdHeading(StringTable.GetString(95891), "", htmlud10, tempcol)
                    End If
                Next
            End If
        End If
        Return tempcolumdata_html
    End Function
#End Region

    ''' <summary>
    ''' Reads the current width fields as its starting point and writes the adjusted widths back to
    ''' them. A second call therefore starts from widths that have already been changed.
    ''' </summary>
    Public Sub setpagewidths(ByVal zpage As String)
        ' The original side widths are saved because the fields are zeroed below, and the middle
        ' column later needs the widths it absorbs.
        Dim origleftw As Integer = leftcolw
        Dim origrightw As Integer = rightcolw
        ' Total layout width, which the adjusted columns should add back up to. Example: 150 + 10
        ' + 500 + 10 + 150 = 820.
        Dim ztw As Integer = leftcolw + spacercolw + middlecolw + spacercolw2 + rightcolw
        Dim lcp, rcp As String
        ' With no layout string, the page becomes a single middle column of the full width, with
        ' no side columns or spacers.
        If zpage = "" Or IsDBNull(zpage) Then
            leftcolw = 0
            middlecolw = ztw
            rightcolw = 0
            spacercolw = 0 : spacercolw2 = 0
        Else
            ' The left column is kept if any one of these marker strings appears in the layout. If
            ' none appears, the left column is removed and its spacer width moves into the middle
            ' column.
            If InStr(zpage, StringTable.GetString(29368)) = 0 And InStr(zpage, StringTable.GetString(29376)) = 0 And InStr(zpage, StringTable.GetString(29381)) = 0 And InStr(zpage, StringTable.GetString(29386)) = 0 And InStr(zpage, StringTable.GetString(29391)) = 0 And InStr(zpage, StringTable.GetString(95904)) = 0 And InStr(zpage, StringTable.GetString(95909)) = 0 And InStr(zpage, StringTable.GetString(95914)) = 0 And InStr(zpage, StringTable.GetString(95919)) = 0 And InStr(zpage, StringTable.GetString(95924)) = 0 And InStr(zpage, StringTable.GetString(95929)) = 0 And InStr(zpage, StringTable.GetString(95934)) = 0 And InStr(zpage, StringTable.GetString(95939)) = 0 And InStr(zpage, StringTable.GetString(95944)) = 0 And InStr(zpage, StringTable.GetString(95949)) = 0 And InStr(zpage, StringTable.GetString(95954)) = 0 And InStr(zpage, StringTable.GetString(95959)) = 0 And InStr(zpage, StringTable.GetString(95964)) = 0 Then
                leftcolw = 0
                middlecolw += spacercolw
                spacercolw = 0
                lcp = StringTable.GetString(95969)
            End If
            ' Same test for the right column with its own set of markers; its spacer moves into
            ' the middle column when no marker appears.
            If InStr(zpage, StringTable.GetString(96022)) = 0 And InStr(zpage, StringTable.GetString(96027)) = 0 And InStr(zpage, StringTable.GetString(96032)) = 0 And InStr(zpage, StringTable.GetString(96037)) = 0 And InStr(zpage, StringTable.GetString(96042)) = 0 And InStr(zpage, StringTable.GetString(96047)) = 0 And InStr(zpage, StringTable.GetString(96052)) = 0 And InStr(zpage, StringTable.GetString(96057)) = 0 And InStr(zpage, StringTable.GetString(96062)) = 0 And InStr(zpage, StringTable.GetString(96067)) = 0 And InStr(zpage, StringTable.GetString(96072)) = 0 And InStr(zpage, StringTable.GetString(96077)) = 0 And InStr(zpage, StringTable.GetString(96082)) = 0 And InStr(zpage, StringTable.GetString(96087)) = 0 And InStr(zpage, StringTable.GetString(96092)) = 0 And InStr(zpage, StringTable.GetString(96097)) = 0 And InStr(zpage, StringTable.GetString(96102)) = 0 And InStr(zpage, StringTable.GetString(96107)) = 0 Then
                rightcolw = 0
                middlecolw += spacercolw2
                spacercolw2 = 0
                rcp = StringTable.GetString(95969)
            End If
            ' When both side columns are gone, the middle column is set directly to the full
            ' total. This replaces the partial additions made above.
            If leftcolw = 0 And rightcolw = 0 Then
                middlecolw = ztw
                spacercolw = 0 : spacercolw2 = 0
            End If
            ' Only the left column was removed, so the middle column also takes the original left
            ' width. If the left block ran, spacercolw is already 0 here. Example: 500 + 10 + 150
            ' = 660, and 660 + 10 + 150 = 820.
            If leftcolw = 0 And rightcolw <> 0 Then
                middlecolw += origleftw + spacercolw
            End If
            ' Mirror case: only the right column was removed, so the middle column takes the
            ' original right width plus spacercolw2. spacercolw2 is 0 if the right block ran.
            If leftcolw <> 0 And rightcolw = 0 Then
                middlecolw += origrightw + spacercolw2
            End If
        End If
    End Sub
End Class
End Namespace
