' Builds DataViews for page controls from SQL queries: the items of a category, a paged list of
' item reviews, and gift certificates with a given status. Each method checks its numeric inputs
' and returns Nothing when they fail, so only numeric text is joined into the SQL. It fills a
' DataSet through the shared FillDataSet or FillDataSetPaged helpers, then adds columns and
' rewrites values row by row, HTML-encoding text before returning the table's view. The review
' method also reads the sort and page from the request and sets recordcount and paginglinks, so
' callers read those members after calling it.
Imports System
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports WELMENIX
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Returns Nothing for an empty or non-numeric category id. Otherwise each row's text column is
    ''' HTML-encoded in place, and the added column holds a fixed string when checkNull of the
    ''' checked column matches a given value, or is left empty.
    ''' </summary>
    Public Function bindcategoryitemssimple(ByVal scatid As String) As DataView

        If scatid = "" Or Not IsNumeric(scatid) Then
            Return Nothing
        End If

        Dim sqlstr As String
        sqlstr = StringTable.GetString(129338) & scatid & StringTable.GetString(129672)

        Dim ds As New DataSet
        FillDataSet(ds, sqlstr, StringTable.GetString(107060))

        ' The column is added after the fill so that it exists on every row before the loop writes
        ' to it.
        Dim dc As DataColumn = New DataColumn(StringTable.GetString(129703), Type.GetType(StringTable.GetString(21615)))
        ds.Tables(0).Columns.Add(dc)

        Dim rc As Integer

        rc = ds.Tables(0).Rows.Count()

        Dim i As Integer

        For i = 0 To rc - 1
            ds.Tables(0).Rows(i)(StringTable.GetString(22694)) = dohtmlencode(ds.Tables(0).Rows(i)(StringTable.GetString(22694)))
            If checkNull(ds.Tables(0).Rows(i)(StringTable.GetString(31194))) = StringTable.GetString(2096) Then
                ds.Tables(0).Rows(i)(StringTable.GetString(129703)) = StringTable.GetString(129720)
            Else
                ds.Tables(0).Rows(i)(StringTable.GetString(129703)) = ""
            End If
        Next

        ' The table is looked up by the same name passed to FillDataSet, so the two names must
        ' match.
        Dim myDataView As New DataView(ds.Tables(StringTable.GetString(107060)))
        Return myDataView

    End Function

    ''' <summary>
    ''' One special fitemid value skips both numeric checks and selects the all-items queries, which
    ''' don't include fitemid. fpagesize sets both the rows fetched and the page count.
    ''' </summary>
    Function binditemreviews(ByVal fitemid As String, ByVal fstatus As String, ByVal fpagesize As Integer) As DataView

        If fitemid = StringTable.GetString(121255) Then
        Else
            If Not IsNumeric(fitemid) Then
                Return Nothing
            End If
            If Not IsNumeric(fstatus) Then
                Return Nothing
            End If
        End If

        Dim reviews As String
        Dim sqlstr3 As String
        Dim startrow, curpage, i, rcount As Integer
        Dim rowcount As Double
        Dim sortby As String

        ' The raw sort key goes through FormatSqlText and is kept unmapped in sortvalue for the
        ' paging links. fi maps one value unchanged and two others to fixed fragments, and any
        ' other value, empty included, falls to the default fragment.
        Dim fi As String = getrequest(StringTable.GetString(121343))
        fi = FormatSqlText(fi)

        Dim sortvalue As String
        sortvalue = fi
        Dim Site As String
        If sortvalue = "" Then Site = StringTable.GetString(1408)

        If fi = StringTable.GetString(51945) Then
        ElseIf fi = StringTable.GetString(90967) Then
            fi = StringTable.GetString(129743)
        ElseIf fi = StringTable.GetString(129782) Then
            fi = StringTable.GetString(129791)
        Else
            fi = StringTable.GetString(129838)
        End If

        ' A status of -1 means no single status, and reviewapp picks between two fixed filters.
        ' For any other status the value is appended, so "2" becomes the fragment followed by 2.
        If fstatus = -1 Then
            If reviewapp = StringTable.GetString(1408) Then
                sortby = StringTable.GetString(129869)
            Else
                sortby = StringTable.GetString(129902)
            End If
        Else
            sortby = StringTable.GetString(129979) & fstatus
        End If

        ' When this setting matches, the per-item queries leave out fitemid. In the other branch
        ' it is appended to both the row query and the count query, so the two agree.
        If getWebConfigSetting(StringTable.GetString(469)) = StringTable.GetString(486) Then

            If fitemid = StringTable.GetString(121255) Then
                reviews = StringTable.GetString(130010) & sortby & StringTable.GetString(130564) & fi
                sqlstr3 = StringTable.GetString(130627) & sortby & StringTable.GetString(130698)
            Else
                reviews = StringTable.GetString(130725) & sortby & StringTable.GetString(131273) & fi
                sqlstr3 = StringTable.GetString(131320) & sortby & StringTable.GetString(130698)
            End If

        Else

            If fitemid = StringTable.GetString(121255) Then
                reviews = StringTable.GetString(130010) & sortby & StringTable.GetString(130564) & fi
                sqlstr3 = StringTable.GetString(130627) & sortby & StringTable.GetString(130698)
            Else
                reviews = StringTable.GetString(130725) & sortby & StringTable.GetString(131500) & fitemid & StringTable.GetString(99959) & fi
                sqlstr3 = StringTable.GetString(131320) & sortby & StringTable.GetString(131500) & fitemid

            End If

        End If

        Dim pagevalue As String
        pagevalue = getrequest(StringTable.GetString(128149))

        ' A non-numeric page is replaced with a fixed value. An empty value becomes page 1, and
        ' any converted value below 1 is raised to 1, so "0" or "-3" both give page 1.
        If Not IsNumeric(pagevalue) Then
            pagevalue = StringTable.GetString(29362)

        End If

        If pagevalue = "" Then
            curpage = 1
        Else
            curpage = Convert.ToInt32(pagevalue)
            If curpage < 1 Then
                curpage = 1
            End If
        End If

        ' The total comes from the count query, not from the fetched rows, because the paged fill
        ' returns only one page.
        rcount = getScalar(sqlstr3)
        recordcount = rcount

        ' Either branch limits the query to curpage*fpagesize rows. For page 3 with size 10 it
        ' asks for 30 rows, and FillDataSetPaged then takes 10 from startrow 20. One database type
        ' appends the limit, and the other swaps it in for a placeholder fragment.
        If MasterFunctions.dbtype = StringTable.GetString(21842) Then

            reviews = reviews & StringTable.GetString(100830) & (curpage * fpagesize) & ""

        Else

            Dim spagecalc As String
            spagecalc = StringTable.GetString(8825) & (curpage * fpagesize) & StringTable.GetString(20465)
            reviews = Replace(reviews, StringTable.GetString(21650), spagecalc)

        End If

        Dim ds2 As New DataSet
        startrow = (curpage - 1) * fpagesize
        FillDataSetPaged(ds2, reviews, StringTable.GetString(128158), startrow, fpagesize)

        ' Computes the page count as a ceiling. 25 rows at size 10 give 2.5, which becomes Int 2
        ' plus 1, so 3 pages, while 20 rows give exactly 2.
        rowcount = rcount / fpagesize
        If rowcount > Int(rcount / fpagesize) Then
            rowcount = Int(rcount / fpagesize) + 1
        End If

        ' Adds the date, markup and encoded-text columns that the loop fills in on every row.
        Dim dc As DataColumn
        dc = New DataColumn(StringTable.GetString(131525), Type.GetType(StringTable.GetString(21615)))
        ds2.Tables(0).Columns.Add(dc)

        dc = New DataColumn(StringTable.GetString(131564), Type.GetType(StringTable.GetString(21615)))
        ds2.Tables(0).Columns.Add(dc)

        dc = New DataColumn(StringTable.GetString(22694), Type.GetType(StringTable.GetString(21615)))
        ds2.Tables(0).Columns.Add(dc)

        ' When the setting matches, the text fields get fixed encoded strings in place of row
        ' data. Otherwise the row's own values are encoded in place, and a flag value of 1 blanks
        ' two columns.
        For i = 0 To ds2.Tables(0).Rows.Count() - 1
            If getWebConfigSetting(StringTable.GetString(469)) = StringTable.GetString(486) Then
                If fitemid <> StringTable.GetString(121255) Then
                    If ds2.Tables(0).Rows(i)(StringTable.GetString(91033)) = 1 Then
                        ds2.Tables(0).Rows(i)(StringTable.GetString(91052)) = dohtmlencode(StringTable.GetString(90873))
                        ds2.Tables(0).Rows(i)(StringTable.GetString(22618)) = ""
                        ds2.Tables(0).Rows(i)(StringTable.GetString(22652)) = ""
                    Else
                        ds2.Tables(0).Rows(i)(StringTable.GetString(22618)) = dohtmlencode(StringTable.GetString(22629))
                        ds2.Tables(0).Rows(i)(StringTable.GetString(22652)) = dohtmlencode(StringTable.GetString(22667))
                    End If
                    ds2.Tables(0).Rows(i)(StringTable.GetString(91052)) = dohtmlencode(StringTable.GetString(22171))
                End If
                ds2.Tables(0).Rows(i)(StringTable.GetString(90993)) = dohtmlencode(StringTable.GetString(90356))
                ds2.Tables(0).Rows(i)(StringTable.GetString(91010)) = dohtmlencode(StringTable.GetString(90478))

            Else
                If fitemid <> StringTable.GetString(121255) Then
                    If ds2.Tables(0).Rows(i)(StringTable.GetString(91033)) = 1 Then
                        ds2.Tables(0).Rows(i)(StringTable.GetString(91052)) = dohtmlencode(getsystext(StringTable.GetString(91069)))
                        ds2.Tables(0).Rows(i)(StringTable.GetString(22618)) = ""
                        ds2.Tables(0).Rows(i)(StringTable.GetString(22652)) = ""
                    Else
                        ds2.Tables(0).Rows(i)(StringTable.GetString(22618)) = dohtmlencode(ds2.Tables(0).Rows(i)(StringTable.GetString(22618)))
                        ds2.Tables(0).Rows(i)(StringTable.GetString(22652)) = dohtmlencode(ds2.Tables(0).Rows(i)(StringTable.GetString(22652)))
                    End If
                    ds2.Tables(0).Rows(i)(StringTable.GetString(91052)) = dohtmlencode(ds2.Tables(0).Rows(i)(StringTable.GetString(91052)))
                End If
                ds2.Tables(0).Rows(i)(StringTable.GetString(90993)) = dohtmlencode(ds2.Tables(0).Rows(i)(StringTable.GetString(90993)))
                ds2.Tables(0).Rows(i)(StringTable.GetString(91010)) = dohtmlencode(ds2.Tables(0).Rows(i)(StringTable.GetString(91010)))
            End If
            ' Formats the date column through showdate, and builds the markup column from the
            ' encoded text, pdimgurl and another column's value.
            ds2.Tables(0).Rows(i)(StringTable.GetString(131525)) = dohtmlencode(showdate(ds2.Tables(0).Rows(i)(StringTable.GetString(131583))))
            ds2.Tables(0).Rows(i)(StringTable.GetString(131564)) = StringTable.GetString(131598) & dohtmlencode(ds2.Tables(0).Rows(i)(StringTable.GetString(90993))) & StringTable.GetString(131637) & pdimgurl & StringTable.GetString(90946) & ds2.Tables(0).Rows(i)(StringTable.GetString(131652)) & StringTable.GetString(90980)

        Next

        Dim myDataView As DataView = ds2.Tables(StringTable.GetString(128158)).DefaultView

        Dim links As String
        links = ""

        ' Adds a previous link only after page 1. Like every link, it carries fitemid and the
        ' URL-encoded original sort value, so the chosen order stays the same across pages.
        If curpage <> 1 Then
            links = StringTable.GetString(131671) & fitemid & StringTable.GetString(129041) & (curpage - 1) & StringTable.GetString(131706) & dourlencode(sortvalue) & StringTable.GetString(131723)
        End If

        Dim endpage As Integer

        '	if paging needs to be displayed show paging links (1, 2, 3...)

        If rowcount > 1 Then
            ' Numbered links run from 1 to at most curpage+19. With 50 pages on page 5 that shows
            ' links 1 to 24, and the current page appears as plain text with no link.
            endpage = rowcount

            If endpage - curpage > 19 Then
                endpage = curpage + 19
            End If

            Dim startpage As Integer
            startpage = 1

            For i = 1 To endpage
                If i = curpage Then
                    links = links & StringTable.GetString(129084) & i
                Else
                    links = links & StringTable.GetString(131768) & fitemid & StringTable.GetString(129041) & i & StringTable.GetString(131706) & dourlencode(sortvalue) & StringTable.GetString(6448) & i & StringTable.GetString(63308)
                End If
            Next

        End If

        '	if there is a next link

        If curpage < rowcount Then
            ' Adds a next link only when later pages exist.
            links = links & StringTable.GetString(131817) & fitemid & StringTable.GetString(129041) & curpage + 1 & StringTable.GetString(131706) & dourlencode(sortvalue) & StringTable.GetString(131878)
        End If

        ' The value is assigned even when empty, which replaces links left over from an earlier
        ' call.
        paginglinks = links

        Return myDataView

    End Function


    ''' <summary>
    ''' Returns Nothing for a non-numeric status and otherwise appends it to the query. When the
    ''' setting matches, one column on every row is replaced with a fixed encoded string, and
    ''' otherwise rows are returned unchanged.
    ''' </summary>
    Function bindgiftcerts(ByVal fstatus As String) As DataView

        If Not IsNumeric(fstatus) Then
            Return Nothing
        End If

        Dim sqlstr As String
        sqlstr = StringTable.GetString(131911) & fstatus

        Dim i As Integer
        Dim ds2 As New DataSet
        FillDataSet(ds2, sqlstr, StringTable.GetString(128158))

        For i = 0 To ds2.Tables(0).Rows.Count() - 1
            If getWebConfigSetting(StringTable.GetString(469)) = StringTable.GetString(486) Then
                ds2.Tables(0).Rows(i)(StringTable.GetString(22305)) = dohtmlencode(StringTable.GetString(22356))

            End If
        Next

        Dim myDataView As DataView = ds2.Tables(StringTable.GetString(128158)).DefaultView
        Return myDataView

    End Function

End Class
End Namespace
