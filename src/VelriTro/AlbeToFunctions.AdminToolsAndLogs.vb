' Generates admin page script and record-limit checks, validates redirect targets and password
' strength, gates recrypt operations before handing them to MasterFunctions, recomputes
' per-product sold totals over a date range, and writes text to log files. Problems are reported
' by appending to the shared formerror string instead of throwing, and the recrypt wrappers also
' set adminlevel to 0 when they refuse. logdata and WriteDataToFile catch every write exception
' and clear the server error, so a failed write there does not stop the request.
Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Data
Imports System.Web
Imports System.Web.Mail
Imports System.Data.SqlClient
Imports System.Math
Imports System.Text
Imports System.Security.Cryptography
Imports System.Web.UI.Page
Namespace VelriTro
Partial Public Class AlbeToFunctions : Inherits System.Web.UI.Page

Public Sub writeadminjava()
Dim sAdminPg As String = "/admin.asp"
Dim i As Integer
Dim sCurrPg As String
Dim tmp As String
Dim limitexceeded As String
Dim mystr1 As New StringBuilder

mystr1 = mystr1.Append("<script type=""text/javascript"" language=""JavaScript1.2"">")
sCurrPg = HttpContext.Current.Request.ServerVariables("URL")
' pdnewwin is emitted only when the requested URL contains admin.asp, while sAdminPg is fixed to
' "/admin.asp", so the check below always emits pdnewwinb.
If InStr(sCurrPg, "admin.asp") > 0 Then
mystr1 = mystr1.Append("function pdnewwin(pdwname, pdwidth, pdheight) {" & vbLf & _
"window.open('',pdwname,'width='+ pdwidth + ',height='+ pdheight + ',menubar=yes,toolbar=yes,status=no,resizable=yes,scrollbars=yes,top=100,screenx=10,screeny=100,left=100').focus()" & vbLf & _
"}" & vbLf)
End If
If sAdminPg = "/admin.asp" Then
mystr1 = mystr1.Append("function pdnewwinb(pdwname, pdwidth, pdheight) {" & vbLf & _
"window.open('',pdwname,'width='+ pdwidth + ',height='+ pdheight + ',menubar=yes,toolbar=yes,status=no,resizable=yes,scrollbars=yes,top=100,screenx=10,screeny=100,left=100').focus()" & vbLf & _
"}" & vbLf)
End If
mystr1 = mystr1.Append("</script>")
mystr1 = mystr1.Append(vbLf)
tmp = mystr1.ToString()
' Clearing the builder lets it be reused; tmp already holds the finished script.
mystr1.Length = 0

HttpContext.Current.Response.Write(tmp)

limitexceeded = ""
' Each limit block follows one pattern: a numeric "pd" request value is compared to a maximum,
' otherwise the live table count is compared to the limit. For example, with FirstLimitCount 50
' and 50 products, the >= test adds the message on prodadd.asp.
If FirstLimitCount > 0 Then
If InStr(sCurrPg, "prodadd.asp") > 0 Then
tmp = getrequest("pd")
If IsNumeric(tmp) Then
If CInt(tmp) > FirstLimitMax Then
formerror = formerror & "<li>" & MasterFunctions.pdverlimits
End If
Else
i = getScalar("select count(pdid) from products")
If i >= FirstLimitCount Then
formerror = formerror & "<li>" & MasterFunctions.pdverlimits
End If
End If
End If
' This test is strict, so a count equal to the limit does not set the flag; with a limit of 50,
' only 51 or more products do.
If InStr(sCurrPg, "catadd.asp") > 0 Then
i = getScalar("select count(pdid) from products")
If i > FirstLimitCount Then
limitexceeded = "1"
End If
End If
End If
' Same pattern for suppliers, but on catadd.asp, with the numeric "pd" value compared against
' CategoryId.
If IntSlotThree > 0 Then
If InStr(sCurrPg, "catadd.asp") > 0 Then

tmp = getrequest("pd")
If IsNumeric(tmp) Then
If CInt(tmp) > CategoryId Then
formerror = formerror & "<li>" & MasterFunctions.pdverlimits
End If
Else
i = getScalar("select count(supplierid) from suppliers")
If i >= IntSlotThree Then
formerror = formerror & "<li>" & MasterFunctions.pdverlimits
End If
End If
End If
If InStr(sCurrPg, "catadd.asp") > 0 Then
i = getScalar("select count(supplierid) from suppliers")
If i > IntSlotThree Then
limitexceeded = "1"
End If
End If
End If
' Same pattern for countries, with the numeric "pd" value compared against IntSlotSix.
If IntSlotFive > 0 Then
If InStr(sCurrPg, "catadd.asp") > 0 Then
tmp = getrequest("pd")
If IsNumeric(tmp) Then
If CInt(tmp) > IntSlotSix Then
formerror = formerror & "<li>" & MasterFunctions.pdverlimits
End If
Else
i = getScalar("select count(countryid) from pdcountries")
If i >= IntSlotFive Then
formerror = formerror & "<li>" & MasterFunctions.pdverlimits
End If
End If
End If
If InStr(sCurrPg, "catadd.asp") > 0 Then
i = getScalar("select count(countryid) from pdcountries")
If i > IntSlotFive Then
limitexceeded = "1"
End If
End If
End If
' However many of the strict checks above fired, the flag adds the message only once; the >=
' branches each add their own entry.
If limitexceeded = "1" Then
formerror = formerror & "<li>" & MasterFunctions.pdverlimits
End If
End Sub

Public Sub gotonextpage()
Dim nexturl As String = getform("nosave")
' The redirect target comes from the posted "nosave" field, so it is followed only when it is
' non-empty and passes the local check.
If nexturl <> "" AndAlso isLocalUrl(nexturl) Then
 pdRedirect(nexturl)
End If
End Sub

Private Function isLocalUrl(furl As String) As Boolean
Dim u As Uri = Nothing
Dim t As String = furl.Trim()
' Leading "//", "/\" or "\" are rejected first, so input such as "//host/x" returns False before
' any parsing.
If t.StartsWith("//") OrElse t.StartsWith("/\") OrElse t.StartsWith("\") Then
 Return False
End If
If Uri.TryCreate(t, UriKind.Absolute, u) Then
 Return False
End If
Return Uri.TryCreate(t, UriKind.Relative, u)
End Function

Function isPasswordStrong(fpassin As String) As Boolean
Dim hasnumber As String
Dim hasuppercase As String
Dim haslowcase As String
Dim haslong As String
Dim i As Integer
' When strongpasswords is anything other than "Y", every password counts as strong.
If strongpasswords = "Y"
Else
 isPasswordStrong = True
 Exit Function
End If
hasnumber = ""
hasuppercase = ""
haslowcase = ""
haslong = ""
If Len(fpassin) >= 7
 haslong = "1"
End If
' The loops scan the ASCII code ranges 48-57 (digits), 65-90 (A-Z) and 97-122 (a-z). Characters
' outside them, such as accented letters or symbols, satisfy none of the flags.
For i = 48 To 57
If InStr(fpassin, Chr(i)) > 0 Then
hasnumber = "1"
End If
Next i
For i = 65 To 90
If InStr(fpassin, Chr(i)) > 0 Then
hasuppercase = "1"
End If
Next i
For i = 97 To 122
If InStr(fpassin, Chr(i)) > 0 Then
haslowcase = "1"
End If
Next i
' All four flags must be set. "Abcdef1" passes (7 chars, upper, lower, digit); "abcdef12" fails
' for lack of an uppercase letter.
If hasnumber = "1" And hasuppercase = "1" And haslowcase = "1" And haslong = "1" Then
 isPasswordStrong = True
Else
 isPasswordStrong = False
End If
End Function

''' <summary>
''' Demo mode takes precedence over the recrypt-tool setting. Only when pdrecrypttool is "Y" is the
''' call passed on, and MasterFunctions' formerror is then copied back to this page.
''' </summary>
Public Sub dorecryptstart(fnewkey As String)
    If demomode = "YES" Then
          adminlevel = 0
          formerror = "Sorry, admin options are not available on our on-line demonstration."
    Else
       If pdrecrypttool <> "Y" Then
          adminlevel = 0
          formerror = "For site security reasons your administrator has disabled the encryption key recrypt tool and clear logs tool."
       Else
           MasterFunctions.dorecryptstart(fnewkey)
           formerror = MasterFunctions.formerror
       End If
    End If
End Sub

Public Function dorecrypt(fmaxno As Integer) As Boolean
Dim mycleanup As Boolean
    If demomode = "YES" Then
          adminlevel = 0
          formerror = "Sorry, admin options are not available on our on-line demonstration."
mycleanup = False
    Else
       If pdrecrypttool <> "Y" Then
          adminlevel = 0
          formerror = "For site security reasons your administrator has disabled the encryption key recrypt tool and clear logs tool."
        mycleanup = False
       Else
' On refusal the result is False; otherwise MasterFunctions' result and message are passed
' straight through.
mycleanup = MasterFunctions.dorecrypt(fmaxno)
formerror = MasterFunctions.formerror
       End If
    End If
    Return mycleanup

End Function

Public Sub dorecryptcleanup()
    If demomode = "YES" Then
          adminlevel = 0
          formerror = "Sorry, admin options are not available on our on-line demonstration."
    Else
       If pdrecrypttool <> "Y" Then
          adminlevel = 0
          formerror = "For site security reasons your administrator has disabled the encryption key recrypt tool and clear logs tool."
       Else
           MasterFunctions.dorecryptcleanup()
           formerror = MasterFunctions.formerror
       End If
    End If

End Sub

Public Function dobestsellers(fstartdate As String, fenddate As String, fstatus As String, lastid As Integer) As Integer

Dim i As Integer
Dim sql, sql2, sql3, sqludf As String
Dim mycol As DataColumn
Dim totcnt As Integer
Dim ds1 As DataSet
Dim totamount As Double
Dim j, fcnt, ocnt As Integer
Dim ftmp, orderid As String
fstartdate = savedate(fstartdate)
fenddate = savedate(fenddate)

' Only products with pdid above lastid are loaded. The method returns the pdid of the last row it
' handles, which matches this filter for a later call, or 0 when no rows qualify.
sqludf = " where pdgeneral.pdid > " & CStr(lastid)
orderid = " and orderdate is not null "
sql = "select pdgeneral.pdid, numsold from pdgeneral" & sqludf & orderid
' The "_AnySts_" value drops the order-status filter and keeps only the processdate range.
If fstatus = "_AnySts_" Then
sql2 = "(select orderid from orders where processdate >= " & fixsqldate(fstartdate) & " and processdate <= " & fixsqldate(fenddate) & ")"
Else
sql2 = "(select orderid from orders where orderstatus = " & FormatSqlText(fstatus) & " and  processdate >= " & fixsqldate(fstartdate) & " and processdate <= " & fixsqldate(fenddate) & ")"
End If
' Order lines are limited to orders in that range and to product ids that still exist in
' pdgeneral.
sql3 = "select pdprodid, pdprice, pdorder from pdorders where orderid in " & sql2 & " and pdprodid in (select pdid from pdgeneral)"

ds1 = New DataSet
FillDataSet2(ds1, sql, "pdgeneral", sql3, "orders")
mycol = New DataColumn("sold", System.Type.GetType("System.Decimal"))
ds1.Tables(0).Columns.Add(mycol)
fcnt = ds1.Tables(0).Rows.Count
ocnt = ds1.Tables(1).Rows.Count
totcnt = 0

' Every order line is scanned for every product, comparing the ids as checkNull results. Two lines
' for pdid 7 with pdorder 2 and 3 give numsold 5.
For i = 0 To fcnt - 1
totamount = 0.0
' Despite its name, totcnt holds the current product's pdid. It is used both in the WHERE clause
' and as the return value.
totcnt = Me.checkNull(ds1.Tables(0).Rows(i)("pdid"))

For j = 0 To ocnt - 1
ftmp = Me.checkNull(ds1.Tables(1).Rows(j)("pdprodid"))
If ftmp = Me.checkNull(ds1.Tables(0).Rows(i)("pdid")) Then
totamount = totamount + Me.checkNullN(ds1.Tables(1).Rows(j)("pdorder"))
End If
Next

If MasterFunctions.dbtype = "sqlserver" Then
sql = "update pdgeneral set numsold = " & CStr(totamount) & " where pdid = " & CStr(totcnt)
ElseIf MasterFunctions.dbtype = "msaccess" Then
sql = "update pdgeneral set numsold = " & CStr(totamount) & " where pdid = " & CStr(totcnt)
Else
sql = "update pdgeneral set numsold = " & CStr(totamount) & " where pdid = " & CStr(totcnt)
End If
' Every loaded product is updated, so one with no matching order lines gets numsold 0.
sqlexecute(sql)

' The progress message is set only on the first row and names that first pdid.
If i = 0 Then
formerror = "Updating sales from the selected date range to their " & _
"respective sub product id... Processing begun... <b>" & CStr(totcnt) & _
"</b> the last product id processed..."
End If
Next
dobestsellers = totcnt
End Function

Public Sub logdata(logname As String, fdata As String)
Dim mydatalog As String
Dim usemydatafolder As String
usemydatafolder = HttpContext.Current.Server.MapPath(pddownloadsfolder)
' Without "*", a random sequence and ".txt" are appended. Otherwise "*" is replaced by the
' sequence, so "order*.log" becomes "order<seq>.log".
If InStr(logname, "*") = 0 Then
mydatalog = logname & getrandseq() & ".txt"
Else
mydatalog = Replace(logname, "*", getrandseq())
End If
Dim thewriter As IO.StreamWriter
Try
' The file is overwritten (append False) and written as ASCII, directly after the mapped folder
' path with no separator added.
thewriter = New IO.StreamWriter(usemydatafolder & mydatalog, False, System.Text.Encoding.ASCII)
thewriter.WriteLine(fdata)
thewriter.Close()
Catch ex As Exception
HttpContext.Current.Server.ClearError()
Finally
End Try

End Sub

Public Sub WriteDataToFile(logname As String, logpath As String, fdata As String)
Dim mydatalog
If InStr(logname, "*") = 0 Then
mydatalog = logname & getrandseq() & ".txt"
Else
mydatalog = Replace(logname, "*", getrandseq())
End If
' A path containing ":" is treated as already physical and used unchanged, so it must end with its
' own separator.
If InStr(logpath, ":") = 0 Then

    ' Only when UseExactAbsolutePath is "/" and adminlevel is -1 is a relative path kept as given.
    ' Otherwise "logs" becomes "../logs/" before mapping.
    If getWebConfigSetting("UseExactAbsolutePath") = "/" And adminlevel = -1 Then
   Else
       If Left(logpath, 1) <> "/" And Left(logpath, 3) <> "../" Then
            logpath = "../" & logpath
       End If
   End If
   If Right(logpath, 1) <> "/" Then
      logpath = logpath & "/"
   End If
   logpath = HttpContext.Current.Server.MapPath(logpath)


End If

Dim thewriter As IO.StreamWriter
Try
thewriter = New IO.StreamWriter(logpath & mydatalog, False, System.Text.Encoding.ASCII)
thewriter.WriteLine(fdata)
thewriter.Close()
Catch ex As Exception
Server.ClearError()
Finally
End Try

End Sub

Public Sub LogBestSellerData(myContent As String)

Dim fs As FileStream
Dim logname As String

logname = "UpdateSoldLogFile.txt"

' The "pd" prefix joins the name, giving PDDownloads/pdUpdateSoldLogFile.txt.
Dim fileName As String = HttpContext.Current.Server.MapPath("~/PDDownloads/pd") & logname
If File.Exists(filename) Then
 fs = New FileStream(filename, FileMode.Append, FileAccess.Write)
Else
fs = New FileStream(filename, FileMode.Create, FileAccess.ReadWrite)
End If

' Encoding.Default uses the system code page, unlike the ASCII writers above. This method has no
' exception handling, so a write failure propagates.
Dim sw As New StreamWriter(fs, System.Text.Encoding.Default)

' Move to the end of the log file.  If the log file does not
' exist then this is equivalent to moving to the first character
If File.Exists(filename) Then
sw.BaseStream.Seek(0, SeekOrigin.End)
Else
sw.BaseStream.Seek(0, SeekOrigin.Begin)
End If

' Write the content to the log file

sw.Write(myContent)

' Closing the writer also closes the underlying FileStream.
sw.Close() ' Close StreamWriter sw
End Sub


End Class
End Namespace
