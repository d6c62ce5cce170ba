Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions : Inherits System.Web.UI.Page


    Public Function getReplaceSql(ByVal ftable As String, ByVal sWhereFields As System.Array, ByRef sWords As System.Array) As String
        getReplaceSql = ""
        ' The whole expression is built only when the database type matches this configured value;
        ' otherwise the function returns an empty string.
        If MasterFunctions.dbtype = StringTable.GetString(21771) Then
            Dim i As Object
            Dim j As Object
            Dim wsql As Object
            ' One wrapped expression is produced per search field; an empty field array leaves the
            ' result empty.
            For i = 0 To UBound(sWhereFields)
                wsql = ""
                ' A suffix fragment carrying each search word is appended in word order, so two
                ' words give two suffix segments after the field.
                For j = 0 To UBound(sWords)
                    wsql = wsql & StringTable.GetString(204192) & sWords(j) & StringTable.GetString(204197)
                Next

                wsql = sWhereFields(i) & wsql
                ' One prefix fragment is prepended per word, so the openers in front of the field
                ' match the suffix segments after it, e.g. two words give two nested wrappers.
                For j = 0 To UBound(sWords)
                    wsql = StringTable.GetString(204208) & wsql
                Next
                wsql = StringTable.GetString(204225) & sWhereFields(i) & StringTable.GetString(204236) & wsql & StringTable.GetString(204249)
                ' The separator goes after every field except the last, and never when there is
                ' only one field.
                If (i <> UBound(sWhereFields)) And (UBound(sWhereFields) <> 0) Then
                    getReplaceSql = getReplaceSql & wsql & StringTable.GetString(204254)
                Else
                    getReplaceSql = getReplaceSql & wsql
                End If
            Next
        End If
    End Function


  Public Function getWhereSql(ByVal ftable As String, ByVal sWhereFields As System.Array, ByRef sWords As System.Array) As String
    Dim i, j As Object
    Dim k As Object
    Dim op1, op2 As Object
    ' The operand wrappers op1 and op2 depend on the configured search symbol; they are used only
    ' for fields matched by the exact type check further down.
    If pdsearchsymbol = StringTable.GetString(20468) Then
      op1 = StringTable.GetString(24349)
      op2 = StringTable.GetString(24349)
    Else
      op1 = StringTable.GetString(132056)
      op2 = StringTable.GetString(132061)
    End If
    Dim searchsym As Object = pdsearchsymbol
    ' An empty search symbol falls back to the same default value that is tested for op1 and op2
    ' above.
    If searchsym = "" Then searchsym = StringTable.GetString(20468)
    Dim sWhereSql As Object = ""
    For i = 0 To UBound(sWhereFields)
      sWhereSql = sWhereSql & sWhereFields(i)
      If i <> UBound(sWhereFields) Then
        sWhereSql = sWhereSql & StringTable.GetString(24330)
      End If
    Next
    ' sFields is indexed in parallel with sWhereFields below, and its entries are overwritten with
    ' .NET type names of the matching columns.
    Dim sFields As Object = Split(sWhereSql, StringTable.GetString(24834))
    Dim msql As Object
    msql = StringTable.GetString(204261) & sWhereSql & StringTable.GetString(21665) & ftable
    Dim rs As Object = New DataSet
    FillDataSet(rs, msql, StringTable.GetString(204288))
    ' The row loop repeats the same column matching for every row, so a type name is recorded only
    ' when the query returned at least one row.
    For j = 0 To rs.Tables(0).Rows.Count - 1
      For i = 0 To rs.Tables(0).Columns.Count - 1
        For k = 0 To UBound(sWhereFields)
          If LCase(sWhereFields(k)) = LCase(checkNull(rs.Tables(0).Columns(i).ColumnName)) Then
            sFields(k) = rs.Tables(0).Columns(i).DataType.ToString & ""
          End If
        Next
      Next
    Next
    ' An empty result is reported through formerror only after the type loop, so sFields keeps its
    ' split values in that case.
    If rs.Tables(0).Rows.Count = 0 Then
      formerror = StringTable.GetString(204373)
      getWhereSql = ""
      Exit Function
    End If
    Dim tagsinglequote As Object
    If MasterFunctions.dbtype = StringTable.GetString(21771) Then
      tagsinglequote = StringTable.GetString(2182)
    Else
      tagsinglequote = ""
    End If
    Dim orclause As Object = ""
    For j = 0 To UBound(sWhereFields)
      orclause = orclause & StringTable.GetString(24846)
      For i = 0 To UBound(sWords)
        ' A type name containing this text marks a date field, and every word must then pass
        ' IsDate after savedate or the whole search fails.
        If InStr(sFields(j), StringTable.GetString(202786)) > 0 Then
          If IsDate(savedate(sWords(i))) = False Then
            formerror = StringTable.GetString(203324)
            getWhereSql = ""
            Exit Function
          Else
            orclause = orclause & sWhereFields(j) & searchsym & fixsqldate(savedate(sWords(i))) & searchtype
          End If
        ElseIf sFields(j) = StringTable.GetString(21615) Then
          orclause = orclause & "" & sWhereFields(j) & StringTable.GetString(132250) & tagsinglequote & op1 & sWords(i) & op2 & searchtype
        ElseIf IsNumeric(sWords(i)) = True Then
          orclause = orclause & "" & sWhereFields(j) & searchsym & sWords(i) & searchtype
        Else
          orclause = orclause & "" & sWhereFields(j) & searchsym & StringTable.GetString(9299) & searchtype
        End If
      Next i
      ' Per field, the comparisons are joined by searchtype, and the trailing copy after the last
      ' word is cut off, e.g. three fields and two words give three groups of two comparisons.
      orclause = Left(orclause, Len(orclause) - Len(searchtype))
      orclause = orclause & StringTable.GetString(204408)
    Next j
    ' The last four characters are dropped, which is the tail left after the final field's closing
    ' fragment.
    orclause = Left(orclause, Len(orclause) - 4)
    getWhereSql = orclause
  End Function


End Class
End Namespace
