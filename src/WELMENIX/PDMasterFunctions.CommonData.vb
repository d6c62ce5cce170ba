' Builds pseudo-random sequence strings, copies selected columns from the project and value tables
' into one commondata record, pulls the text inside a named tag, and escapes XML characters. The
' import appends a trace to the shared formerror string and drives the writer in order:
' OpenDataWriter, AddData for each pair, then SaveData.
Namespace WELMENIX
Partial Public Class PDMasterFunctions
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The 21-digit timestamp fills most of the 24 characters, so only the first three digits of
    ''' val1 survive and val2 never appears.
    ''' </summary>
    Public Function getrandseq() As String
        ' Each call seeds from a new GUID, so calls made close together get different numbers.
        Dim r1 As New Random(Guid.NewGuid().GetHashCode())
        Dim val1 As Double
        Dim val2 As Double
        Dim val3 As Double
        Dim fdate As DateTime
        Dim sdate As String
        Dim temp As String


        val1 = r1.Next(50000000)
        val2 = r1.Next(50000000)
        val3 = r1.Next(50000000)

        fdate = Date.Now()
        sdate = "yyyyMMddHHmmssfffffff"
        temp = fdate.ToString(sdate)
        ' If the timestamp isn't numeric, up to eight random digits replace it, and val1 and val2
        ' then fill more of the result.
        If Not IsNumeric(temp) Then
            temp = val3
        End If


        getrandseq = Left(temp & val1 & val2, 24)

    End Function

    Public Sub dbImportCommondata()
        Dim cmd As String
        Dim i, j, k, l As Integer
        Dim fdata As String
        Dim fcolumnName As String
        Dim fArray1 As New ArrayList
        Dim fArray2 As New ArrayList
        Dim fArray5 As New ArrayList

        formerror = formerror & "dbImportCommondata" & ">"

        ' These 15 lowercase names are the only columns copied; column names are lowercased before
        ' comparison, so matching ignores case.
        fArray5.Add("")
        For k = 1 To 4
            fArray5.Add("deliverable" & k)
        Next

        For k = 1 To 10
            fArray5.Add("ffscontact" & k)
        Next


        cmd = "SELECT * from project"

        Dim fdataset As New DataSet
        FillDataSet(fdataset, cmd, "project")

        ' Every row is scanned, so several rows add repeated names to fArray1, each kept in order
        ' with its value at the same index in fArray2.
        For i = 0 To fdataset.Tables(0).Rows.Count - 1
            For k = 0 To fdataset.Tables(0).Columns.Count - 1
                fcolumnName = LCase(fdataset.Tables(0).Columns(k).ColumnName & "")
                fdata = checkNull(fdataset.Tables(0).Rows(i)(fdataset.Tables(0).Columns(k).ColumnName))
                For j = 0 To fArray5.Count - 1
                    If fcolumnName = fArray5(j) Then
                        fArray1.Add(fcolumnName)
                        fArray2.Add(fdata)
                    End If
                Next
            Next
        Next

        cmd = "SELECT * from value"
        fdataset = New DataSet
        FillDataSet(fdataset, cmd, "value")

        For i = 0 To fdataset.Tables(0).Rows.Count - 1
            For k = 0 To fdataset.Tables(0).Columns.Count - 1
                fcolumnName = LCase(fdataset.Tables(0).Columns(k).ColumnName & "")
                fdata = checkNull(fdataset.Tables(0).Rows(i)(fdataset.Tables(0).Columns(k).ColumnName))
                For j = 0 To fArray5.Count - 1
                    If fcolumnName = fArray5(j) Then
                        fArray1.Add(fcolumnName)
                        fArray2.Add(fdata)
                    End If
                Next
            Next
        Next

        ' The writer is opened only when at least one column matched.
        If fArray1.Count > 0 Then
            OpenDataWriter("commondata")

            For l = 0 To fArray1.Count - 1
                AddData(fArray1(l), fArray2(l), "text")

                formerror = formerror & fArray1(l) & "<br>"
            Next
            Dim temp As String = SaveData()
        End If
    End Sub

    Function getatag(ByVal stag As String, ByVal sdata As String) As String

        Dim starttagsearch, endtagsearch As String
        Dim posstart, posend As Integer

        If sdata = "" Or IsDBNull(sdata) = True Then
            getatag = ""
        Else
            starttagsearch = "<" & stag & ">"
            endtagsearch = "</" & stag & ">"
            If InStr(sdata, starttagsearch) = 0 Then
                getatag = ""
            Else
                ' Example: stag "a", sdata "x<a>hi</a>": posstart is 2+3=5, the text becomes
                ' "hi</a>", posend is 3, and the result is "hi".
                posstart = InStr(sdata, starttagsearch) + Len(starttagsearch)
                sdata = Right(sdata, Len(sdata) - (posstart - 1))
                posend = InStr(sdata, endtagsearch)
                ' If no end tag follows the start tag, posend is 0 and the result is empty.
                getatag = Left(sdata, Math.Max(posend - 1, 0))
            End If

        End If

    End Function

    Function doxmlencode(ByVal fdata As String) As String
        ' Ampersands are replaced first so the "&" in the later entities is not escaped again.
        fdata = Replace(fdata, "&", "&amp;")
        fdata = Replace(fdata, "<", "&lt;")
        fdata = Replace(fdata, ">", "&gt;")

        doxmlencode = fdata

    End Function

End Class
End Namespace
