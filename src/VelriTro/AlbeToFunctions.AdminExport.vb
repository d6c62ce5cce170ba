' Builds one export file on the server for an admin request and returns its file name. adminexport
' reads its options through getrequest and picks a delimiter and a file-name suffix. It then runs
' whichever of eight branches matches the value read into xstartdate, each guarded by a different
' table entry. Every branch writes a header, runs one or more queries through FillDataSet and
' writes one line per row. The class field formerror reports failures, and once it is set every
' branch skips writing. Some branches read per-order values that getOrderVariables leaves in class
' fields, so that call must come before those values are used for each row.
Imports System
Imports System.Math
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO
Imports System.Web.Mail
Imports App.Resources
Namespace VelriTro
Partial Public Class AlbeToFunctions : Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns the name of the written file, relative to the folder in xoutpath. It returns an
    ''' empty string when the feature gate fails, when no branch matches, when formerror is already
    ''' set, or when a branch throws; in the failure cases formerror carries the message. Callers
    ''' should test the returned name for emptiness rather than assume a file exists.
    ''' </summary>
    Function adminexport() As String
        ' The gate runs before any request value is read, so a disabled feature writes nothing.
        ' formerror is left holding the table message followed by MasterFunctions.notreadymessage.
        If MasterFunctions.isFeatureReady(StringTable.GetString(158919)) = False Then
            formerror = StringTable.GetString(184107) & MasterFunctions.notreadymessage
            Return ""
        End If
        ' All five inputs come straight from getrequest. Nothing here validates them except the
        ' two dates below, and those are checked only for the branches that splice them into SQL.
        Dim xstatus As String = getrequest(StringTable.GetString(25268))
        Dim xstartdate As String = getrequest(StringTable.GetString(184162))
        Dim xenddate As String = getrequest(StringTable.GetString(184173))
        Dim strExpiredate As String = getrequest(StringTable.GetString(184192))
        Dim xformat As String = getrequest(StringTable.GetString(184207))
        ' MapPath turns the table path into a physical folder. Later code joins it to strOutfile
        ' by plain string concatenation, so the file lands inside that folder only when the mapped
        ' path ends with a separator or the file name begins with one.
        Dim xoutpath As String = HttpContext.Current.Server.MapPath(StringTable.GetString(27512))
        ' Only the three xstartdate values whose branches place xenddate and strExpiredate into
        ' query text are checked here; the other branches ignore both dates. VB And and Or do not
        ' short-circuit, so every comparison in this condition is evaluated.
        If xstatus = StringTable.GetString(8497) And (xstartdate = StringTable.GetString(46966) Or xstartdate = StringTable.GetString(108867) Or xstartdate = StringTable.GetString(186112)) Then
            ' A failed date check sets formerror and replaces xstatus, and every branch also
            ' requires formerror to be empty, so no file is opened and the method returns an empty
            ' name. For example, an end date of "abc" fails IsDate even when the expire date is
            ' valid.
            If IsDate(xenddate) = False Or IsDate(strExpiredate) = False Then
                formerror = StringTable.GetString(184224)
                xstatus = StringTable.GetString(149270)
            End If
        End If
        ' mycoupons is replaced with a new DataSet before each FillDataSet call, so a branch that
        ' runs several queries never reads rows left over from an earlier query.
        Dim mycoupons As DataSet
        Dim mysql As String
        Dim strSearchtext As String = ""
        ' mydelim stays empty unless xformat matches one of the two table values. When neither
        ' matches, the fields in the delimited branches are joined with nothing between them.
        Dim mydelim As String = ""
        Dim strOutfile As String = ""
        Dim counter As Integer
        ' The delimiter is also stored in the class field pubdelimchar, which persists beyond this
        ' call. Each format pairs its delimiter with its own file-name suffix, prefixed by the
        ' value getrandseq returns.
        If xformat = StringTable.GetString(184297) Then
            mydelim = StringTable.GetString(20891)
            pubdelimchar = StringTable.GetString(20891)
            strSearchtext = getrandseq() & StringTable.GetString(46570)
        End If
        If xformat = StringTable.GetString(184304) Then
            mydelim = StringTable.GetString(24834)
            pubdelimchar = StringTable.GetString(24834)
            strSearchtext = getrandseq() & StringTable.GetString(184315)
        End If
        ' This check runs after the two format checks, so for this xstartdate value its suffix
        ' replaces whichever format suffix was set; that branch writes plain lines and never uses
        ' mydelim. When no check matches, strSearchtext stays empty and each output name is just
        ' its table prefix.
        If xstartdate = StringTable.GetString(184324) Then
            strSearchtext = getrandseq() & StringTable.GetString(27570)
        End If

        ' Writes one line per row of a date-bounded query, with 41 header labels and 41 row
        ' fields, each joined by mydelim except the last. The header appends and the row appends
        ' must keep the same order and count, or values shift under the wrong labels.
        If xstatus = StringTable.GetString(8497) And xstartdate = StringTable.GetString(46966) Then
            If formerror = "" Then
                Dim mycc As String
                strOutfile = StringTable.GetString(184339) & strSearchtext
                Dim strWriter As StreamWriter = Nothing
                Try
                    ' Opening with append set to False overwrites any existing file of the same
                    ' name. Encoding.ASCII writes each character outside ASCII as a question mark,
                    ' so accented letters or symbols in the data do not survive into the file.
                    strWriter = New StreamWriter(xoutpath & strOutfile, False, System.Text.Encoding.ASCII)
                    Dim mybuffer As New StringBuilder
                    ' Seven of the labels after the first six reappear unchanged later in this
                    ' header. Both copies are separate columns and count toward the 41.
                    mybuffer.Append(StringTable.GetString(184354) & mydelim)
                    mybuffer.Append(StringTable.GetString(184375) & mydelim)
                    mybuffer.Append(StringTable.GetString(184396) & mydelim)
                    mybuffer.Append(StringTable.GetString(184415) & mydelim)
                    mybuffer.Append(StringTable.GetString(184440) & mydelim)
                    mybuffer.Append(StringTable.GetString(184465) & mydelim)
                    mybuffer.Append(StringTable.GetString(184490) & mydelim)
                    mybuffer.Append(StringTable.GetString(184505) & mydelim)
                    mybuffer.Append(StringTable.GetString(184520) & mydelim)
                    mybuffer.Append(StringTable.GetString(184535) & mydelim)
                    mybuffer.Append(StringTable.GetString(184544) & mydelim)
                    mybuffer.Append(StringTable.GetString(184555) & mydelim)
                    mybuffer.Append(StringTable.GetString(184562) & mydelim)
                    mybuffer.Append(StringTable.GetString(184577) & mydelim)
                    mybuffer.Append(StringTable.GetString(184490) & mydelim)
                    mybuffer.Append(StringTable.GetString(184505) & mydelim)
                    mybuffer.Append(StringTable.GetString(184520) & mydelim)
                    mybuffer.Append(StringTable.GetString(184535) & mydelim)
                    mybuffer.Append(StringTable.GetString(184544) & mydelim)
                    mybuffer.Append(StringTable.GetString(184555) & mydelim)
                    mybuffer.Append(StringTable.GetString(184562) & mydelim)
                    mybuffer.Append(StringTable.GetString(184604) & mydelim)
                    mybuffer.Append(StringTable.GetString(184629) & mydelim)
                    mybuffer.Append(StringTable.GetString(184652) & mydelim)
                    mybuffer.Append(StringTable.GetString(184673) & mydelim)
                    mybuffer.Append(StringTable.GetString(184692) & mydelim)
                    mybuffer.Append(StringTable.GetString(184721) & mydelim)
                    mybuffer.Append(StringTable.GetString(184742) & mydelim)
                    mybuffer.Append(StringTable.GetString(184769) & mydelim)
                    mybuffer.Append(StringTable.GetString(184798) & mydelim)
                    mybuffer.Append(StringTable.GetString(184825) & mydelim)
                    mybuffer.Append(StringTable.GetString(184856) & mydelim)
                    mybuffer.Append(StringTable.GetString(184881) & mydelim)
                    mybuffer.Append(StringTable.GetString(184910) & mydelim)
                    mybuffer.Append(StringTable.GetString(184927) & mydelim)
                    mybuffer.Append(StringTable.GetString(184950) & mydelim)
                    mybuffer.Append(StringTable.GetString(184975) & mydelim)
                    mybuffer.Append(StringTable.GetString(185006) & mydelim)
                    mybuffer.Append(StringTable.GetString(185031) & mydelim)
                    mybuffer.Append(StringTable.GetString(30243) & mydelim)
                    mybuffer.Append(StringTable.GetString(185056))
                    strWriter.WriteLine(mybuffer.ToString)
                    ' Setting Length to 0 empties the shared StringBuilder so the next line starts
                    ' fresh. Without it each written line would also repeat every earlier line.
                    mybuffer.Length = 0

                    ' Both dates pass through fixsqldate and are spliced into the query text
                    ' between table fragments, which is why they were checked with IsDate first.
                    ' FillDataSet fills the DataSet, and only Tables(0) is read.
                    mysql = StringTable.GetString(185079) & fixsqldate(xenddate) & StringTable.GetString(185206) & fixsqldate(strExpiredate)
                    mycoupons = New DataSet
                    FillDataSet(mycoupons, mysql, StringTable.GetString(185239))
                    ' For an empty result Rows.Count - 1 is -1, so the loop body never runs and
                    ' the file holds only the header line.
                    For counter = 0 To mycoupons.Tables(0).Rows.Count - 1
                        ' getOrderVariables is called once per row with two of the row's values.
                        ' The columns built from dOrdersub, dDiscounts, dOrdertaxtotal and
                        ' dOrdertotal come from class fields, not from the row, so they must be
                        ' read after this call and before the next row's call.
                        getOrderVariables(checkNullN(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(9839))), checkNullN(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(8928))), "")
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(114446))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(114465))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(114320))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(108593))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(25277))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(22732))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(113732))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(113791))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(113814))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(113755))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(113772))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(113860))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(113837))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(22154))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(113913))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(113972))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(113995))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(113936))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(113953))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(114041))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(114018))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(114371))) & mydelim)
                        ' ReadData_Decrypt receives two values from the same row, and its result
                        ' is written as one column through xdelim; mycc is overwritten on every
                        ' row.
                        mycc = MasterFunctions.ReadData_Decrypt(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(22226)), mycoupons.Tables(0).Rows(counter)(StringTable.GetString(185254)))
                        mybuffer.Append(xdelim(mycc) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(114384))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(114401))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(114356))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(114416))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(114335))) & mydelim)
                        mybuffer.Append(xdelim(dOrdersub) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(114303))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(114180))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(114195))) & mydelim)
                        mybuffer.Append(xdelim(dDiscounts) & mydelim)
                        ' The net amount is computed here rather than read. With dOrdersub 120 and
                        ' dDiscounts 20, this column holds 100.
                        mybuffer.Append(xdelim(dOrdersub - dDiscounts) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(114119))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(114256))) & mydelim)
                        mybuffer.Append(xdelim(dOrdertaxtotal) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(114210))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(114429))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(114233))) & mydelim)
                        ' The last field gets no trailing delimiter, which keeps the row at
                        ' exactly 41 fields to match the header.
                        mybuffer.Append(xdelim(dOrdertotal))
                        strWriter.WriteLine(mybuffer.ToString)
                        mybuffer.Length = 0
                    Next counter
                    ' Close flushes the file. The Finally block closes it again: a second Close on
                    ' a closed StreamWriter does nothing, and on an exception the Finally close is
                    ' the only one that runs.
                    strWriter.Close()
                Catch ex As Exception
                    ' Any failure in the branch, from opening the file to the last row, ends here.
                    ' The message is wrapped in two table strings, and strOutfile is cleared so
                    ' the method returns an empty name even though a partial file may remain on
                    ' disk.
                    formerror = StringTable.GetString(27733) & ex.Message & StringTable.GetString(27776)
                    strOutfile = ""
                Finally
                    If strWriter IsNot Nothing Then strWriter.Close()
                End Try
            End If
        End If

        ' Writes seven columns per row. The item number and title for each row come from a
        ' separate lookup rather than from the date-bounded query.
        If xstatus = StringTable.GetString(8497) And xstartdate = StringTable.GetString(108867) Then
            If formerror = "" Then
                Dim xitemno As String
                Dim xtitle As String
                strOutfile = StringTable.GetString(185277) & strSearchtext
                Dim strWriter As StreamWriter = Nothing
                Try
                    strWriter = New StreamWriter(xoutpath & strOutfile, False, System.Text.Encoding.ASCII)
                    Dim mybuffer As New StringBuilder
                    mybuffer.Append(StringTable.GetString(184354) & mydelim)
                    mybuffer.Append(StringTable.GetString(184396) & mydelim)
                    mybuffer.Append(StringTable.GetString(185304) & mydelim)
                    mybuffer.Append(StringTable.GetString(185331) & mydelim)
                    mybuffer.Append(StringTable.GetString(185354) & mydelim)
                    mybuffer.Append(StringTable.GetString(185373) & mydelim)
                    mybuffer.Append(StringTable.GetString(183731))
                    strWriter.WriteLine(mybuffer.ToString)
                    mybuffer.Length = 0

                    mysql = StringTable.GetString(185380) & fixsqldate(xenddate) & StringTable.GetString(185946) & fixsqldate(strExpiredate)
                    mycoupons = New DataSet
                    FillDataSet(mycoupons, mysql, StringTable.GetString(185239))
                    For counter = 0 To mycoupons.Tables(0).Rows.Count - 1
                        ' For each row a second query is opened through OpenDataReader, with the
                        ' row's value from checkNullN appended to the table query text. The
                        ' CloseData call after the If must run before the next row opens another
                        ' reader.
                        OpenDataReader(StringTable.GetString(185993) & checkNullN(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(31168))))
                        ' CallByName reads, at run time, the property of ReadDataItem named by the
                        ' table string, and CBool turns it into the test that decides whether the
                        ' lookup returned data.
                        If CBool(CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get)) Then
                            xitemno = ReadData(StringTable.GetString(31168))
                            xtitle = ReadData(StringTable.GetString(22694))
                        Else
                            ' When the lookup returns nothing, the row's own values decide. One
                            ' specific value gets a fixed table item number and an empty title;
                            ' any other value gets an empty item number and the title from another
                            ' row column.
                            If checkNull(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(107613))) = StringTable.GetString(186074) Then
                                xitemno = StringTable.GetString(186079)
                                xtitle = ""
                            Else
                                xitemno = ""
                                xtitle = checkNull(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(108799)))
                            End If
                        End If
                        CloseData()
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(114446))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(114320))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(22154))) & mydelim)
                        mybuffer.Append(xdelim(xitemno) & mydelim)
                        mybuffer.Append(xdelim(xtitle) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(31334))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(31276))))
                        strWriter.WriteLine(mybuffer.ToString)
                        mybuffer.Length = 0
                    Next counter
                    strWriter.Close()
                Catch ex As Exception
                    formerror = StringTable.GetString(27733) & ex.Message & StringTable.GetString(27776)
                    strOutfile = ""
                Finally
                    If strWriter IsNot Nothing Then strWriter.Close()
                End Try
            End If
        End If

        ' Writes a 56-column file through formatexport instead of mydelim, one line per query row.
        ' Most values come from class fields set by getOrderVariables rather than from the row
        ' itself.
        If xstatus = StringTable.GetString(8497) And xstartdate = StringTable.GetString(186112) Then
            Dim xsep As String
            Dim strLogName As String
            Dim xsku As String
            Dim xtitle As String
            xsep = StringTable.GetString(24837)
            strLogName = StringTable.GetString(186133)
            If formerror = "" Then
                strOutfile = StringTable.GetString(186138) & strSearchtext
                Dim strWriter As StreamWriter = Nothing
                Try
                    strWriter = New StreamWriter(xoutpath & strOutfile, False, System.Text.Encoding.ASCII)
                    Dim mybuffer As New StringBuilder
                    ' exportrowstart is set before the header and set again at the start of every
                    ' row. Each row's formatexport calls therefore start from the same value.
                    exportrowstart = StringTable.GetString(1408)
                    ' The header labels pass through formatexport just as data values do, so the
                    ' header line is formatted the same way as every row.
                    mybuffer.Append(formatexport(StringTable.GetString(186161)))
                    mybuffer.Append(formatexport(StringTable.GetString(186178)))
                    mybuffer.Append(formatexport(StringTable.GetString(186199)))
                    mybuffer.Append(formatexport(StringTable.GetString(186212)))
                    mybuffer.Append(formatexport(StringTable.GetString(186229)))
                    mybuffer.Append(formatexport(StringTable.GetString(186264)))
                    mybuffer.Append(formatexport(StringTable.GetString(186275)))
                    mybuffer.Append(formatexport(StringTable.GetString(186286)))
                    mybuffer.Append(formatexport(StringTable.GetString(186315)))
                    mybuffer.Append(formatexport(StringTable.GetString(186342)))
                    mybuffer.Append(formatexport(StringTable.GetString(186369)))
                    mybuffer.Append(formatexport(StringTable.GetString(186392)))
                    mybuffer.Append(formatexport(StringTable.GetString(186415)))
                    mybuffer.Append(formatexport(StringTable.GetString(186438)))
                    mybuffer.Append(formatexport(StringTable.GetString(186459)))
                    mybuffer.Append(formatexport(StringTable.GetString(186482)))
                    mybuffer.Append(formatexport(StringTable.GetString(186501)))
                    mybuffer.Append(formatexport(StringTable.GetString(186528)))
                    mybuffer.Append(formatexport(StringTable.GetString(186557)))
                    mybuffer.Append(formatexport(StringTable.GetString(186584)))
                    mybuffer.Append(formatexport(StringTable.GetString(186607)))
                    mybuffer.Append(formatexport(StringTable.GetString(186630)))
                    mybuffer.Append(formatexport(StringTable.GetString(186657)))
                    mybuffer.Append(formatexport(StringTable.GetString(186680)))
                    mybuffer.Append(formatexport(StringTable.GetString(186703)))
                    mybuffer.Append(formatexport(StringTable.GetString(186726)))
                    mybuffer.Append(formatexport(StringTable.GetString(186747)))
                    mybuffer.Append(formatexport(StringTable.GetString(186770)))
                    mybuffer.Append(formatexport(StringTable.GetString(186789)))
                    mybuffer.Append(formatexport(StringTable.GetString(186816)))
                    mybuffer.Append(formatexport(StringTable.GetString(186845)))
                    mybuffer.Append(formatexport(StringTable.GetString(186886)))
                    mybuffer.Append(formatexport(StringTable.GetString(186915)))
                    mybuffer.Append(formatexport(StringTable.GetString(186948)))
                    mybuffer.Append(formatexport(StringTable.GetString(186967)))
                    mybuffer.Append(formatexport(StringTable.GetString(186986)))
                    mybuffer.Append(formatexport(StringTable.GetString(187005)))
                    mybuffer.Append(formatexport(StringTable.GetString(187036)))
                    mybuffer.Append(formatexport(StringTable.GetString(187045)))
                    mybuffer.Append(formatexport(StringTable.GetString(187066)))
                    mybuffer.Append(formatexport(StringTable.GetString(187087)))
                    mybuffer.Append(formatexport(StringTable.GetString(187114)))
                    mybuffer.Append(formatexport(StringTable.GetString(187137)))
                    mybuffer.Append(formatexport(StringTable.GetString(187160)))
                    mybuffer.Append(formatexport(StringTable.GetString(187183)))
                    mybuffer.Append(formatexport(StringTable.GetString(187206)))
                    mybuffer.Append(formatexport(StringTable.GetString(187229)))
                    mybuffer.Append(formatexport(StringTable.GetString(187260)))
                    mybuffer.Append(formatexport(StringTable.GetString(187299)))
                    mybuffer.Append(formatexport(StringTable.GetString(187340)))
                    mybuffer.Append(formatexport(StringTable.GetString(187377)))
                    mybuffer.Append(formatexport(StringTable.GetString(187408)))
                    mybuffer.Append(formatexport(StringTable.GetString(187427)))
                    mybuffer.Append(formatexport(StringTable.GetString(187446)))
                    mybuffer.Append(formatexport(StringTable.GetString(187473)))
                    mybuffer.Append(formatexport(StringTable.GetString(187492)))
                    strWriter.WriteLine(mybuffer.ToString)
                    mybuffer.Length = 0

                    ' MasterFunctions.dbtype chooses between two query texts that differ only in
                    ' their opening fragment. Both take the same date fragments and the same
                    ' closing fragment, so a change to the date filter must be made in both.
                    If MasterFunctions.dbtype = StringTable.GetString(21771) Then
                        mysql = StringTable.GetString(187515) & fixsqldate(xenddate) & StringTable.GetString(185946) & fixsqldate(strExpiredate) & StringTable.GetString(188265)
                    Else
                        mysql = StringTable.GetString(188362) & fixsqldate(xenddate) & StringTable.GetString(185946) & fixsqldate(strExpiredate) & StringTable.GetString(188265)
                    End If
                    mycoupons = New DataSet
                    FillDataSet(mycoupons, mysql, StringTable.GetString(185239))
                    For counter = 0 To mycoupons.Tables(0).Rows.Count - 1
                        ' Here getOrderVariables gets an empty first argument and only one row
                        ' value, unlike the first branch. Every order field below, from iOrderno
                        ' to dOrdertotal, is read from the class fields that call leaves behind.
                        getOrderVariables("", checkNullN(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(189116))), "")
                        exportrowstart = StringTable.GetString(1408)
                        mybuffer.Append(formatexport(iOrderno))
                        ' Left caps length without error on shorter or empty strings. A
                        ' 30-character store name becomes its first 25 characters; the card type
                        ' is also capped at 25, the carrier name at 15, the sku at 75 and the
                        ' title at 200.
                        mybuffer.Append(formatexport(Left(storename, 25)))
                        mybuffer.Append(formatexport(sOrderdate))
                        mybuffer.Append(formatexport(StringTable.GetString(164332)))
                        mybuffer.Append(formatexport(Left(sCctype, 25)))
                        mybuffer.Append(formatexport(sBillPhone))
                        mybuffer.Append(formatexport(sBillEmail))
                        mybuffer.Append(formatexport(sBillFirstname))
                        mybuffer.Append(formatexport(sBillLastname))
                        mybuffer.Append(formatexport(sBillCompany))
                        mybuffer.Append(formatexport(sBillstreet1))
                        mybuffer.Append(formatexport(sBillstreet2))
                        ' Each empty formatexport call holds a column position so the row stays
                        ' aligned with the 56 header labels. Removing one shifts every later value
                        ' under the wrong label.
                        mybuffer.Append(formatexport(""))
                        mybuffer.Append(formatexport(sBillcity))
                        mybuffer.Append(formatexport(sBillstate))
                        mybuffer.Append(formatexport(sBillZip))
                        mybuffer.Append(formatexport(sBillcountry))
                        mybuffer.Append(formatexport(sShipFirstname))
                        mybuffer.Append(formatexport(sShipLastname))
                        mybuffer.Append(formatexport(sBillPhone))
                        mybuffer.Append(formatexport(sBillEmail))
                        mybuffer.Append(formatexport(sBillCompany))
                        mybuffer.Append(formatexport(sShipstreet1))
                        mybuffer.Append(formatexport(sShipstreet2))
                        mybuffer.Append(formatexport(""))
                        mybuffer.Append(formatexport(sShipcity))
                        mybuffer.Append(formatexport(sShipstate))
                        mybuffer.Append(formatexport(sShipzip))
                        mybuffer.Append(formatexport(sShipcountry))
                        mybuffer.Append(formatexport(sCctype))
                        ' An empty sExpmonth yields an empty column. Otherwise the month, a table
                        ' separator and sExpyear are joined, so an empty year with a set month
                        ' still writes the month and the separator.
                        If sExpmonth = "" Then
                            mybuffer.Append(formatexport(""))
                        Else
                            mybuffer.Append(formatexport(sExpmonth & StringTable.GetString(2142) & sExpyear))
                        End If
                        mybuffer.Append(formatexport(sCcnoc))
                        mybuffer.Append(formatexport(sCcardno))
                        mybuffer.Append(formatexport(""))
                        mybuffer.Append(formatexport(""))
                        mybuffer.Append(formatexport(""))
                        mybuffer.Append(formatexport(Left(sCarriername, 15)))
                        mybuffer.Append(formatexport(""))
                        mybuffer.Append(formatexport(dOrdertaxtotal))
                        mybuffer.Append(formatexport(""))
                        mybuffer.Append(formatexport(StringTable.GetString(9299)))
                        mybuffer.Append(formatexport(""))
                        mybuffer.Append(formatexport(""))
                        mybuffer.Append(formatexport(""))
                        mybuffer.Append(formatexport(""))
                        mybuffer.Append(formatexport(""))
                        mybuffer.Append(formatexport(dCarrierrate))
                        mybuffer.Append(formatexport(StringTable.GetString(9299)))
                        mybuffer.Append(formatexport(StringTable.GetString(9299)))
                        mybuffer.Append(formatexport(dDiscounts))
                        mybuffer.Append(formatexport(dOrdertotal))
                        ' If the row's first text column is empty, a fixed table value replaces
                        ' the sku and the title is taken from a different row column. A row
                        ' without its own sku therefore still exports a title.
                        xsku = mycoupons.Tables(0).Rows(counter)(StringTable.GetString(189123)) & ""
                        xtitle = mycoupons.Tables(0).Rows(counter)(StringTable.GetString(85433)) & ""
                        If xsku = "" Then
                            xsku = StringTable.GetString(9299)
                            xtitle = mycoupons.Tables(0).Rows(counter)(StringTable.GetString(108799)) & ""
                        End If
                        mybuffer.Append(formatexport(Left(xsku, 75)))
                        mybuffer.Append(formatexport(Left(xtitle, 200)))
                        mybuffer.Append(formatexport(checkNullN(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(31334)))))
                        mybuffer.Append(formatexport(checkNullN(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(31276)))))
                        ' The last column is computed from the two numeric row columns written
                        ' just before it. Each passes through checkNullN, and the product is
                        ' rounded to two decimals; for example, 3 and 1.3333 give 3.9999, which
                        ' rounds to 4.
                        mybuffer.Append(formatexport(Math.Round(checkNullN(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(31334))) * checkNullN(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(31276))), 2)))
                        strWriter.WriteLine(mybuffer.ToString)
                        mybuffer.Length = 0
                    Next counter
                    strWriter.Close()
                Catch ex As Exception
                    formerror = StringTable.GetString(27733) & ex.Message & StringTable.GetString(27776)
                    strOutfile = ""
                Finally
                    If strWriter IsNot Nothing Then strWriter.Close()
                End Try
            End If
        End If

        ' This branch and the two after it run a fixed query with no date filter and ignore
        ' xenddate and strExpiredate. Each writes header and row fields in matching order; this
        ' one writes ten columns.
        If xstatus = StringTable.GetString(8497) And xstartdate = StringTable.GetString(189144) Then
            If formerror = "" Then
                strOutfile = StringTable.GetString(189163) & strSearchtext
                Try
                    Dim strWriter As New StreamWriter(xoutpath & strOutfile, False, System.Text.Encoding.ASCII)
                    Dim mybuffer As New StringBuilder
                    mybuffer.Append(StringTable.GetString(185304) & mydelim)
                    mybuffer.Append(StringTable.GetString(184490) & mydelim)
                    mybuffer.Append(StringTable.GetString(189184) & mydelim)
                    mybuffer.Append(StringTable.GetString(184505) & mydelim)
                    mybuffer.Append(StringTable.GetString(184520) & mydelim)
                    mybuffer.Append(StringTable.GetString(184535) & mydelim)
                    mybuffer.Append(StringTable.GetString(184544) & mydelim)
                    mybuffer.Append(StringTable.GetString(184555) & mydelim)
                    mybuffer.Append(StringTable.GetString(184562) & mydelim)
                    mybuffer.Append(StringTable.GetString(189195))
                    strWriter.WriteLine(mybuffer.ToString)
                    mybuffer.Length = 0

                    ' The query text is a single table string with nothing appended, so every run
                    ' of this branch returns the same selection.
                    mysql = StringTable.GetString(189206)
                    mycoupons = New DataSet
                    FillDataSet(mycoupons, mysql, StringTable.GetString(185239))
                    For counter = 0 To mycoupons.Tables(0).Rows.Count - 1
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(22694))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(22468))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(23106))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(22518))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(22564))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(22590))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(22618))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(22634))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(22652))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(22190))))
                        strWriter.WriteLine(mybuffer.ToString)
                        mybuffer.Length = 0
                    Next counter
                    strWriter.Close()
                Catch ex As Exception
                    formerror = StringTable.GetString(27733) & ex.Message & StringTable.GetString(27776)
                    strOutfile = ""
                Finally
                End Try
            End If
        End If

        ' Writes two columns per row from its own fixed query. The header's two labels and the
        ' row's two fields must stay in step.
        If xstatus = StringTable.GetString(8497) And xstartdate = StringTable.GetString(189251) Then
            If formerror = "" Then
                strOutfile = StringTable.GetString(189272) & strSearchtext
                Try
                    Dim strWriter As New StreamWriter(xoutpath & strOutfile, False, System.Text.Encoding.ASCII)
                    Dim mybuffer As New StringBuilder
                    mybuffer.Append(StringTable.GetString(185304) & mydelim)
                    mybuffer.Append(StringTable.GetString(189184))
                    strWriter.WriteLine(mybuffer.ToString)
                    mybuffer.Length = 0

                    mysql = StringTable.GetString(189295)
                    mycoupons = New DataSet
                    FillDataSet(mycoupons, mysql, StringTable.GetString(185239))
                    For counter = 0 To mycoupons.Tables(0).Rows.Count - 1
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(22694))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(23106))))
                        strWriter.WriteLine(mybuffer.ToString)
                        mybuffer.Length = 0
                    Next counter
                    strWriter.Close()
                Catch ex As Exception
                    formerror = StringTable.GetString(27733) & ex.Message & StringTable.GetString(27776)
                    strOutfile = ""
                Finally
                End Try
            End If
        End If

        ' Writes thirteen columns from a fixed query. The row fields are the ten-column branch's
        ' fields plus a leading column, one extra column after the second, and a trailing column.
        If xstatus = StringTable.GetString(8497) And xstartdate = StringTable.GetString(46945) Then
            If formerror = "" Then
                strOutfile = StringTable.GetString(189388) & strSearchtext
                Try
                    Dim strWriter As New StreamWriter(xoutpath & strOutfile, False, System.Text.Encoding.ASCII)
                    Dim mybuffer As New StringBuilder
                    mybuffer.Append(StringTable.GetString(184440) & mydelim)
                    mybuffer.Append(StringTable.GetString(183683) & mydelim)
                    mybuffer.Append(StringTable.GetString(184490) & mydelim)
                    mybuffer.Append(StringTable.GetString(189411) & mydelim)
                    mybuffer.Append(StringTable.GetString(189184) & mydelim)
                    mybuffer.Append(StringTable.GetString(184505) & mydelim)
                    mybuffer.Append(StringTable.GetString(184520) & mydelim)
                    mybuffer.Append(StringTable.GetString(184535) & mydelim)
                    mybuffer.Append(StringTable.GetString(184544) & mydelim)
                    mybuffer.Append(StringTable.GetString(184555) & mydelim)
                    mybuffer.Append(StringTable.GetString(184562) & mydelim)
                    mybuffer.Append(StringTable.GetString(189195) & mydelim)
                    mybuffer.Append(StringTable.GetString(189426))
                    strWriter.WriteLine(mybuffer.ToString)
                    mybuffer.Length = 0

                    mysql = StringTable.GetString(189455)
                    mycoupons = New DataSet
                    FillDataSet(mycoupons, mysql, StringTable.GetString(185239))
                    For counter = 0 To mycoupons.Tables(0).Rows.Count - 1
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(25277))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(22694))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(22468))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(22410))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(23106))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(22518))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(22564))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(22590))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(22618))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(22634))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(22652))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(22190))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(189504))))
                        strWriter.WriteLine(mybuffer.ToString)
                        mybuffer.Length = 0
                    Next counter
                    strWriter.Close()
                Catch ex As Exception
                    formerror = StringTable.GetString(27733) & ex.Message & StringTable.GetString(27776)
                    strOutfile = ""
                Finally
                End Try
            End If
        End If

        ' Builds a file with 21 columns, or 24 when stype matches the table value, from one fixed
        ' query. The stype test appears in both the header and the row loop so the three extra
        ' columns stay aligned.
        If xstatus = StringTable.GetString(8497) And xstartdate = StringTable.GetString(189525) Then
            Dim stype As String
            Dim xmldata As String
            Dim xitemurl As String
            Dim xavailability As String
            Dim xtag1 As String
            Dim xtag2 As String
            Dim xtag3 As String
            Dim xtag4 As String
            Dim xtag5 As String
            Dim xtag6 As String
            Dim xtag7 As String
            Dim xtag8 As String
            Dim xtag9 As String
            Dim xtag10 As String
            Dim xtag11 As String
            Dim xtag12 As String
            Dim xtag13 As String
            Dim ximageurl As String
            Dim xprice As Double
            Dim xDescription As String
            stype = getrequest(StringTable.GetString(189540))
            If formerror = "" Then
                strOutfile = StringTable.GetString(189551) & strSearchtext
                Dim strWriter As StreamWriter = Nothing
                Try
                    strWriter = New StreamWriter(xoutpath & strOutfile, False, System.Text.Encoding.ASCII)
                    Dim mybuffer As New StringBuilder
                    mybuffer.Append(StringTable.GetString(8928) & mydelim)
                    mybuffer.Append(StringTable.GetString(51945) & mydelim)
                    mybuffer.Append(StringTable.GetString(29867) & mydelim)
                    mybuffer.Append(StringTable.GetString(189574) & mydelim)
                    mybuffer.Append(StringTable.GetString(189621) & mydelim)
                    mybuffer.Append(StringTable.GetString(189646) & mydelim)
                    mybuffer.Append(StringTable.GetString(189665) & mydelim)
                    mybuffer.Append(StringTable.GetString(189690) & mydelim)
                    mybuffer.Append(StringTable.GetString(189701) & mydelim)
                    mybuffer.Append(StringTable.GetString(189710) & mydelim)
                    mybuffer.Append(StringTable.GetString(189717) & mydelim)
                    mybuffer.Append(StringTable.GetString(189744) & mydelim)
                    mybuffer.Append(StringTable.GetString(189755) & mydelim)
                    mybuffer.Append(StringTable.GetString(189772) & mydelim)
                    mybuffer.Append(StringTable.GetString(189787) & mydelim)
                    mybuffer.Append(StringTable.GetString(189796) & mydelim)
                    mybuffer.Append(StringTable.GetString(189809) & mydelim)
                    mybuffer.Append(StringTable.GetString(189828) & mydelim)
                    If stype = StringTable.GetString(486) Then
                        mybuffer.Append(StringTable.GetString(128915) & mydelim)
                        mybuffer.Append(StringTable.GetString(128930) & mydelim)
                        mybuffer.Append(StringTable.GetString(128945) & mydelim)
                    End If
                    mybuffer.Append(StringTable.GetString(189851) & mydelim)
                    mybuffer.Append(StringTable.GetString(189860) & mydelim)
                    mybuffer.Append(StringTable.GetString(31276))
                    strWriter.WriteLine(mybuffer.ToString)
                    mybuffer.Length = 0

                    mysql = StringTable.GetString(189881)
                    mycoupons = New DataSet
                    FillDataSet(mycoupons, mysql, StringTable.GetString(185239))
                    For counter = 0 To mycoupons.Tables(0).Rows.Count - 1
                        xmldata = checkNull(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(28921)))
                        ' openxmldoc loads the row's XML text, and each ReadXmltag call reads from
                        ' it until closeXmldoc runs. All thirteen tags are read before the
                        ' document is closed and before the next row opens its own.
                        openxmldoc(xmldata)
                        xtag1 = ReadXmltag(StringTable.GetString(190509))
                        xtag2 = ReadXmltag(StringTable.GetString(190580))
                        ' An empty second tag is replaced with a fixed table value, so that column
                        ' is never blank.
                        If xtag2 = "" Then
                            xtag2 = StringTable.GetString(190623)
                        End If
                        ' Availability compares the row's numeric column with oosthresh using a
                        ' strict greater-than. With oosthresh 5, a value of 6 takes the first
                        ' text, while a value of 5 takes the second.
                        If checkNullN(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(31334))) > oosthresh Then
                            xavailability = StringTable.GetString(190630)
                        Else
                            xavailability = StringTable.GetString(190647)
                        End If
                        xtag3 = ReadXmltag(StringTable.GetString(190672))
                        xtag4 = ReadXmltag(StringTable.GetString(190707))
                        xtag5 = ReadXmltag(StringTable.GetString(190740))
                        xtag6 = ReadXmltag(StringTable.GetString(190771))
                        xtag7 = ReadXmltag(StringTable.GetString(190822))
                        xtag8 = ReadXmltag(StringTable.GetString(190857))
                        xtag9 = ReadXmltag(StringTable.GetString(190898))
                        xtag10 = ReadXmltag(StringTable.GetString(190937))
                        xtag11 = ReadXmltag(StringTable.GetString(190970))
                        xtag12 = ReadXmltag(StringTable.GetString(191007))
                        xtag13 = ReadXmltag(StringTable.GetString(191050))
                        closeXmldoc()
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(189123))) & mydelim)
                        mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(85433))) & mydelim)
                        xDescription = checkNull(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(191097)))
                        ' Two different table strings are both replaced with the same replacement
                        ' string before the description is written.
                        xDescription = Replace(xDescription, StringTable.GetString(6131), StringTable.GetString(20465))
                        xDescription = Replace(xDescription, StringTable.GetString(191124), StringTable.GetString(20465))
                        mybuffer.Append(xdelim(xDescription) & mydelim)
                        mybuffer.Append(xdelim(xtag1) & mydelim)
                        ' The category column is built by getitemcategorytreeastext from the row's
                        ' numeric column, the same value later passed to getitemurl.
                        mybuffer.Append(xdelim(getitemcategorytreeastext(checkNullN(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(128368))))) & mydelim)
                        mybuffer.Append(xdelim(xtag2) & mydelim)
                        mybuffer.Append(xdelim(xavailability) & mydelim)
                        mybuffer.Append(xdelim(xtag3) & mydelim)
                        mybuffer.Append(xdelim(xtag4) & mydelim)
                        mybuffer.Append(xdelim(xtag5) & mydelim)
                        mybuffer.Append(xdelim(xtag6) & mydelim)
                        mybuffer.Append(xdelim(xtag7) & mydelim)
                        mybuffer.Append(xdelim(xtag8) & mydelim)
                        mybuffer.Append(xdelim(xtag9) & mydelim)
                        mybuffer.Append(xdelim(xtag10) & mydelim)
                        mybuffer.Append(xdelim(xtag11) & mydelim)
                        mybuffer.Append(xdelim(xtag12) & mydelim)
                        mybuffer.Append(xdelim(xtag13) & mydelim)
                        If stype = StringTable.GetString(486) Then
                            mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(128915))) & mydelim)
                            mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(128930))) & mydelim)
                            mybuffer.Append(xdelim(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(128945))) & mydelim)
                        End If
                        xitemurl = getitemurl(CInt(checkNullN(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(128368)))), checkNull(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(85433))), checkNull(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(107272))))
                        mybuffer.Append(xdelim(xitemurl) & mydelim)
                        ximageurl = mycoupons.Tables(0).Rows(counter)(StringTable.GetString(31255)) & ""
                        ' An empty image value appends only the delimiter, keeping the column
                        ' present but blank. Otherwise pdimagesurl is prefixed to the stored
                        ' value.
                        If ximageurl = "" Then
                            mybuffer.Append(mydelim)
                        Else
                            mybuffer.Append(xdelim(pdimagesurl & mycoupons.Tables(0).Rows(counter)(StringTable.GetString(31255))) & mydelim)
                        End If
                        ' A flag column equal to the table value picks one price column, and any
                        ' other flag picks the other. Format with the table pattern, followed by
                        ' CDbl back to Double, sets the number that is written.
                        If checkNull(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(31321))) = StringTable.GetString(491) Then
                            xprice = CDbl(Format(checkNullN(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(31302))), StringTable.GetString(191127)))
                        Else
                            xprice = CDbl(Format(checkNullN(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(31276))), StringTable.GetString(191127)))
                        End If
                        ' Price is the last column and gets no trailing delimiter, matching the
                        ' last field of every other delimited branch.
                        mybuffer.Append(xdelim(xprice))
                        strWriter.WriteLine(mybuffer.ToString)
                        mybuffer.Length = 0
                    Next counter
                    strWriter.Close()
                Catch ex As Exception
                    formerror = StringTable.GetString(27733) & ex.Message & StringTable.GetString(27776)
                    strOutfile = ""
                Finally
                    If strWriter IsNot Nothing Then strWriter.Close()
                End Try
            End If
        End If

        ' Writes plain lines rather than delimited columns: fixed opening lines, four fixed
        ' entries built on _baseUrl, then one entry per row from four queries, and a closing line.
        ' Every entry is three lines: an opening table string, the URL between a table prefix and
        ' a table suffix, and a closing table string.
        If xstatus = StringTable.GetString(8497) And xstartdate = StringTable.GetString(184324) Then
            If formerror = "" Then
                Dim xurl As String
                strOutfile = StringTable.GetString(191130) & strSearchtext
                Dim strWriter As StreamWriter = Nothing
                Try
                    strWriter = New StreamWriter(xoutpath & strOutfile, False, System.Text.Encoding.ASCII)
                    Dim mybuffer As New StringBuilder
                    mybuffer.Append(StringTable.GetString(191147))
                    strWriter.WriteLine(mybuffer.ToString)
                    mybuffer.Length = 0
                    mybuffer.Append(StringTable.GetString(191224))
                    strWriter.WriteLine(mybuffer.ToString)
                    mybuffer.Length = 0
                    mybuffer.Append(StringTable.GetString(191345))
                    strWriter.WriteLine(mybuffer.ToString)
                    mybuffer.Length = 0
                    mybuffer.Append(StringTable.GetString(191362) & _baseUrl & StringTable.GetString(191385))
                    strWriter.WriteLine(mybuffer.ToString)
                    mybuffer.Length = 0
                    mybuffer.Append(StringTable.GetString(191398))
                    strWriter.WriteLine(mybuffer.ToString)
                    mybuffer.Length = 0
                    mybuffer.Append(StringTable.GetString(191345))
                    strWriter.WriteLine(mybuffer.ToString)
                    mybuffer.Length = 0
                    mybuffer.Append(StringTable.GetString(191362) & _baseUrl & StringTable.GetString(191417))
                    strWriter.WriteLine(mybuffer.ToString)
                    mybuffer.Length = 0
                    mybuffer.Append(StringTable.GetString(191398))
                    strWriter.WriteLine(mybuffer.ToString)
                    mybuffer.Length = 0
                    mybuffer.Append(StringTable.GetString(191345))
                    strWriter.WriteLine(mybuffer.ToString)
                    mybuffer.Length = 0
                    mybuffer.Append(StringTable.GetString(191362) & _baseUrl & StringTable.GetString(191456))
                    strWriter.WriteLine(mybuffer.ToString)
                    mybuffer.Length = 0
                    mybuffer.Append(StringTable.GetString(191398))
                    strWriter.WriteLine(mybuffer.ToString)
                    mybuffer.Length = 0
                    mybuffer.Append(StringTable.GetString(191345))
                    strWriter.WriteLine(mybuffer.ToString)
                    mybuffer.Length = 0
                    mybuffer.Append(StringTable.GetString(191362) & _baseUrl & StringTable.GetString(191495))
                    strWriter.WriteLine(mybuffer.ToString)
                    mybuffer.Length = 0
                    mybuffer.Append(StringTable.GetString(191398))
                    strWriter.WriteLine(mybuffer.ToString)
                    mybuffer.Length = 0

                    ' Each of the four queries below is a fixed table string. The loops share the
                    ' same StringBuilder and writer, so the entries appear in query order.
                    mysql = StringTable.GetString(191536)
                    mycoupons = New DataSet
                    FillDataSet(mycoupons, mysql, StringTable.GetString(185239))
                    For counter = 0 To mycoupons.Tables(0).Rows.Count - 1
                        mybuffer.Append(StringTable.GetString(191345))
                        strWriter.WriteLine(mybuffer.ToString)
                        mybuffer.Length = 0
                        ' Each query feeds a different URL builder: getcustomurl here, then
                        ' getcategoryurl and getitemurl, each given the row's numeric value and
                        ' two text columns.
                        xurl = getcustomurl(CInt(checkNullN(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(8928)))), checkNull(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(30552))), checkNull(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(107272))))
                        mybuffer.Append(StringTable.GetString(191362) & xurl & StringTable.GetString(191385))
                        strWriter.WriteLine(mybuffer.ToString)
                        mybuffer.Length = 0
                        mybuffer.Append(StringTable.GetString(191398))
                        strWriter.WriteLine(mybuffer.ToString)
                        mybuffer.Length = 0
                    Next counter

                    mysql = StringTable.GetString(191627)
                    mycoupons = New DataSet
                    FillDataSet(mycoupons, mysql, StringTable.GetString(185239))
                    For counter = 0 To mycoupons.Tables(0).Rows.Count - 1
                        mybuffer.Append(StringTable.GetString(191345))
                        strWriter.WriteLine(mybuffer.ToString)
                        mybuffer.Length = 0
                        xurl = getcategoryurl(CInt(checkNullN(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(8928)))), checkNull(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(22694))), checkNull(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(107272))))
                        mybuffer.Append(StringTable.GetString(191362) & xurl & StringTable.GetString(191385))
                        strWriter.WriteLine(mybuffer.ToString)
                        mybuffer.Length = 0
                        mybuffer.Append(StringTable.GetString(191398))
                        strWriter.WriteLine(mybuffer.ToString)
                        mybuffer.Length = 0
                    Next counter

                    mysql = StringTable.GetString(191761)
                    mycoupons = New DataSet
                    FillDataSet(mycoupons, mysql, StringTable.GetString(185239))
                    For counter = 0 To mycoupons.Tables(0).Rows.Count - 1
                        mybuffer.Append(StringTable.GetString(191345))
                        strWriter.WriteLine(mybuffer.ToString)
                        mybuffer.Length = 0
                        xurl = getitemurl(CInt(checkNullN(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(8928)))), checkNull(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(22694))), checkNull(mycoupons.Tables(0).Rows(counter)(StringTable.GetString(107272))))
                        mybuffer.Append(StringTable.GetString(191362) & xurl & StringTable.GetString(191385))
                        strWriter.WriteLine(mybuffer.ToString)
                        mybuffer.Length = 0
                        mybuffer.Append(StringTable.GetString(191398))
                        strWriter.WriteLine(mybuffer.ToString)
                        mybuffer.Length = 0
                    Next counter

                    mysql = StringTable.GetString(191882)
                    mycoupons = New DataSet
                    FillDataSet(mycoupons, mysql, StringTable.GetString(185239))
                    For counter = 0 To mycoupons.Tables(0).Rows.Count - 1
                        mybuffer.Append(StringTable.GetString(191345))
                        strWriter.WriteLine(mybuffer.ToString)
                        mybuffer.Length = 0
                        ' This entry uses no URL builder. _baseUrl, a table path and the row's
                        ' value are concatenated as they stand.
                        mybuffer.Append(StringTable.GetString(191362) & _baseUrl & StringTable.GetString(91310) & mycoupons.Tables(0).Rows(counter)(StringTable.GetString(9286)) & StringTable.GetString(191385))
                        strWriter.WriteLine(mybuffer.ToString)
                        mybuffer.Length = 0
                        mybuffer.Append(StringTable.GetString(191398))
                        strWriter.WriteLine(mybuffer.ToString)
                        mybuffer.Length = 0
                    Next counter
                    ' The closing line is written after all four loops. An exception before it
                    ' reaches the Catch, which clears strOutfile, so a file missing this line is
                    ' never returned by name.
                    mybuffer.Append(StringTable.GetString(192022))
                    strWriter.WriteLine(mybuffer.ToString)
                    mybuffer.Length = 0
                    strWriter.Close()
                Catch ex As Exception
                    formerror = StringTable.GetString(27733) & ex.Message & StringTable.GetString(27776)
                    strOutfile = ""
                Finally
                    If strWriter IsNot Nothing Then strWriter.Close()
                End Try
            End If
        End If

        ' The function returns strOutfile: the file name when a matching branch completed,
        ' otherwise an empty string.
        adminexport = strOutfile & ""
    End Function
End Class
End Namespace
