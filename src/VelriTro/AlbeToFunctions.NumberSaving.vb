' Normalizes entered number and currency strings for saving. SaveNum and savecurr follow one path:
' unless SkipNumberFormat is "1" they only drop the grouping character implied by the server's
' number format. Otherwise they remove the configured separator, make the decimal a dot, then swap
' in an output decimal except in writingpdsetup or writingxmldata mode.
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.Mail

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    Public Function SaveNum(ByVal numin As String) As String
        Dim numout, xsep3 As String
        Dim numtmp As String
        If SkipNumberFormat <> "1" Then
            numout = numin & ""
            ' FormatNumber(1, 2) giving "1.00" marks the dot as decimal, so commas are grouping:
            ' "1,234.5" becomes "1234.5".
            If InStr(FormatNumber(1, 2), ".") > 0 Then
                numout = Replace(numout, ",", "")
            Else
                numout = Replace(numout, ".", "")
            End If
            Return (numout)
        End If
        numtmp = numin & ""
        ' With numsep1 "." and numdec1 ",", "1.234,5" becomes "1234.5".
        numtmp = Replace(numtmp, numsep1, "")
        numtmp = Replace(numtmp, numdec1, ".")
        If writingpdsetup = 1 Or writingxmldata = 1 Then
            xsep3 = Replace(numtmp, ".", ".")
        Else
            xsep3 = Replace(numtmp, ".", numdec2)
        End If
        Return (xsep3)
    End Function

    Public Function SaveNumInSql(ByVal numin As String) As String
        Dim numout As String = numin & ""
        ' Only when fixnuminsql is "0" are commas turned into dots, so "1,5" becomes "1.5".
        If fixnuminsql = "0" Then
            If InStr(numout, ",") > 0 Then
                numout = Replace(numout, ",", ".")
            End If
        End If
        Return (numout)
    End Function

    Public Function savecurr(ByVal numin As String) As String
        Dim numout, xsep3 As String
        Dim numtmp As String
        If SkipNumberFormat <> "1" Then
            numout = numin & ""
            If InStr(FormatNumber(1, 2), ".") > 0 Then
                numout = Replace(numout, ",", "")
            Else
                numout = Replace(numout, ".", "")
            End If
            Return (numout)
        End If
        numtmp = numin & ""
        ' Same steps as SaveNum, using the currency separators.
        numtmp = Replace(numtmp, cursep1, "")
        numtmp = Replace(numtmp, curdec1, ".")
        If writingpdsetup = 1 Or writingxmldata = 1 Then
            xsep3 = Replace(numtmp, ".", ".")
        Else
            xsep3 = Replace(numtmp, ".", curdec2)
        End If

        Return (xsep3)
    End Function

End Class
End Namespace
