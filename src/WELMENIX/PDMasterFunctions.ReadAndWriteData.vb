' Reads record fields through ReadDataItem and turns them into display strings, numbers, dates,
' times or decrypted text, and queues field, value and type triples for a later write. Most
' readers first check readingpdsetup and, when it is 1, return the matching ReadSetupData variant
' instead of touching the record. Most readers also catch any failure, report it through showError
' and return an empty string or zero, so a bad field name does not stop the page. Writing needs
' OpenDataWriter first, because it sets AddDatatable and creates the three ArrayLists that AddData
' fills in step, one entry per list for each queued column.
Namespace WELMENIX
Partial Public Class PDMasterFunctions
    Inherits System.Web.UI.Page
    Public Function ReadData(ByVal sfield As String) As String
        If (readingpdsetup = 1) Then
            Return ReadSetupData((sfield))
        End If
        ' When demomode is "YES" and adminlevel is above -1, known field names get fixed strings;
        ' the = checks need the exact name, while the InStr checks match any name containing the
        ' text, so "x_field_for_demo_notes" also gives "dragondrop".
        If (demomode = "YES" And adminlevel > -1) Then
            ReadData = ""
            If (sfield = "master_demo_name") Then
                ReadData = "bob"
            End If
            If (sfield = "master_demo_address1") Then
                ReadData = "bob home address"
            End If
            If (sfield = "master_demo_address2") Then
                ReadData = "bob home address2"
            End If
            If (sfield = "master_demo_city") Then
                ReadData = "los angeles"
            End If
            If (sfield = "master_demo_phone") Then
                ReadData = "bob"
            End If
            If (sfield = "master_demo_email") Then
                ReadData = "bob"
            End If
            If (sfield = "master_demo_notes") Then
                ReadData = "bob"
            End If
            If (sfield = "master_demo_param1") Then
                ReadData = "spring 2014 class"
            End If
            If (sfield = "master_demo_param2") Then
                ReadData = "bob"
            End If
            If (sfield = "report_demo_whereclause") Then
                ReadData = "bob2"
            End If
            If (sfield = "report_demo_sortorder") Then
                ReadData = "2"
            End If
            If (InStr(sfield, "report_demo_filterclause") > 0) Then
                ReadData = "/ or , and"
            End If
            If (InStr(sfield, "field_for_demo_param1") > 0) Then
                ReadData = "buy"
            End If
            If (InStr(sfield, "field_for_demo_param2") > 0) Then
                ReadData = "a"
            End If
            If (InStr(sfield, "field_for_demo_param3") > 0) Then
                ReadData = "new"
            End If
            If (InStr(sfield, "field_for_demo_param4") > 0) Then
                ReadData = "this"
            End If
            If (InStr(sfield, "field_for_demo_notes") > 0) Then
                ReadData = "dragondrop"
            End If
            If (sfield = "master_demo_version") Then
                ReadData = "1.3"
            End If
            If (sfield = "form_demo_name") Then
                ReadData = "bob"
            End If
            If (sfield = "form_for_demo_param2") Then
                ReadData = "bye"
            End If
            If (sfield = "form_for_demo_param4") Then
                ReadData = "sale"
            End If
            If (InStr(sfield, "master_demo_paramvalue") > 0) Then
                ReadData = "spring 2014 class"
            End If
            ' Only a non-empty match returns here; an unmatched name leaves ReadData empty and
            ' falls through to the normal read below.
            If (ReadData <> "") Then Exit Function

        End If
        Try
            ' Appending "" turns a Nothing item into an empty string before checkNull sees it.
            ReadData = checkNull(ReadDataItem(sfield) & "")
        Catch ex As Exception
            showError(1, "ReadData", ex.Message, "fieldname-" & sfield & "", "")
            ReadData = ""
        End Try
    End Function
    ''' <summary>
    ''' Unlike ReadData, this skips the readingpdsetup and demo checks and has no Try, so a failing
    ''' ReadDataItem throws to the caller.
    ''' </summary>
    Public Function ReadDatanotry(ByVal sfield As String) As String
        ReadDatanotry = checkNull(ReadDataItem(sfield))
    End Function
    ''' <summary>
    ''' Same as ReadDatanotry but null-checked as a number with checkNullN and returned as plain
    ''' text without shownum formatting.
    ''' </summary>
    Public Function ReadDataNnotry(ByVal sfield As String) As String
        ReadDataNnotry = CStr(checkNullN(ReadDataItem(sfield)))
    End Function

    Public Function ReadDataN(ByVal sfield As String) As String
        If (readingpdsetup = 1) Then
            Return ReadSetupDataN((sfield))
        End If
        Try
            ' The value is null-checked as a number, made a string, then formatted by shownum; on
            ' error the result is "" rather than "0".
            ReadDataN = shownum(CStr(checkNullN(ReadDataItem(sfield))))
        Catch ex As Exception
            showError(1, "ReadData", ex.Message, "fieldname-" & sfield & "", "")
            ReadDataN = ""
        End Try
    End Function

    Public Function ReadDataN2(ByVal sfield As String) As Double
        If (readingpdsetup = 1) Then
            Return ReadSetupDataN2((sfield))
        End If
        Try
            ' Returns the raw Double from checkNullN for arithmetic, with 0 on error.
            ReadDataN2 = checkNullN(ReadDataItem(sfield))
        Catch ex As Exception
            showError(1, "ReadData", ex.Message, "fieldname-" & sfield & " doesn't exist", "")
            ReadDataN2 = 0
        End Try
    End Function


    Public Function ReadDataC(ByVal sfield As String) As String
        If (readingpdsetup = 1) Then
            Return ReadSetupDataC((sfield))
        End If
        Try
            ' Like ReadDataN, but the text is formatted by shownumC.
            ReadDataC = shownumC(CStr(checkNullN(ReadDataItem(sfield))))
        Catch ex As Exception
            showError(1, "ReadData", ex.Message, "fieldname-" & sfield & " doesn't exist", "")
            ReadDataC = ""
        End Try
    End Function


    Public Function ReadDataD(ByVal sfield As String) As String
        If (readingpdsetup = 1) Then
            Return ReadSetupData((sfield))
        End If
        Try
            ReadDataD = showdate(ReadDataItem(sfield))
        Catch ex As Exception
            showError(1, "ReadData", ex.Message, "fieldname-" & sfield & " doesn't exist", "")
            ReadDataD = ""
        End Try
    End Function
    Public Function ReadDataT(ByVal sfield As String) As String
        If (readingpdsetup = 1) Then
            Return ReadSetupData((sfield))
        End If
        Try
            ReadDataT = showtime(ReadDataItem(sfield))
        Catch ex As Exception
            showError(1, "ReadData", ex.Message, "fieldname-" & sfield & " doesn't exist", "")
            ReadDataT = ""
        End Try
    End Function
    Public Function ReadDataX(ByVal sfield As String) As String
        If (readingpdsetup = 1) Then
            Return ReadSetupData((sfield))
        End If
        ' Each of the two reads below has its own Try, so a missing field or a missing "_des"
        ' field is reported separately and replaced with "" while the other is still read.
        Dim ss, sdes As Object
        Try
            ss = ReadDataItem(sfield)
        Catch ex As Exception
            showError(1, "ReadData", ex.Message, "fieldname-" & sfield & " doesn't exist", "")
            ss = ""
        End Try
        Try
            sdes = ReadDataItem(sfield & "_des")
        Catch ex As Exception
            showError(1, "ReadData", ex.Message, "fieldname-" & sfield & "_des doesn't exist", "")
            sdes = ""
        End Try
        ' For sfield "pin", the values of "pin" and "pin_des" are passed to ReadData_Decrypt, the
        ' pair that AddData writes for a password-typed field.
        ReadDataX = ReadData_Decrypt(ss, sdes)
    End Function

    Public Sub AddData(ByVal strina As String, ByVal strinb As Object, ByVal stype As String)
        ' A Nothing value queues nothing at all; any other value is concatenated with "" so it is
        ' queued as a string.
        If strinb Is Nothing Then Exit Sub
        strinb = strinb & ""
        If (stype = "password") Then
            ' AddData_Encrypt runs first, and the lines below then read the values it leaves in
            ' password_hashvalue, password_saltvalue, password_desvalue, other_desvalue and
            ' other_encvalue.
            AddData_Encrypt(strina, strinb)
            ' A field named "password" queues four columns, password_hash typed "password" and the
            ' other three typed "char"; any other password-typed field, such as "pin", queues
            ' "pin_des" and "pin", both with stype "password".
            If (strina = "password") Then
                AddDatafields.Add("password_hash")
                AddDatavalues.Add(password_hashvalue)
                AddDatatypes.Add("password")
                AddDatafields.Add("password_salt")
                AddDatavalues.Add(password_saltvalue)
                AddDatatypes.Add("char")
                AddDatafields.Add("password_des")
                AddDatavalues.Add(password_desvalue)
                AddDatatypes.Add("char")
                AddDatafields.Add("password")
                AddDatavalues.Add(other_encvalue)
                AddDatatypes.Add("char")
            Else
                AddDatafields.Add(strina & "_des")
                AddDatavalues.Add(other_desvalue)
                AddDatatypes.Add(stype)

                AddDatafields.Add(strina)
                AddDatavalues.Add(other_encvalue)
                AddDatatypes.Add(stype)
            End If
        Else
            AddDatafields.Add(strina)
            AddDatavalues.Add(strinb)
            AddDatatypes.Add(stype)
        End If
    End Sub
    Public Sub AddFormData(ByVal strina As String, ByVal strinb As Object, ByVal zname As String, ByVal stype As String, ByVal smin As Integer, ByVal smax As Integer)
        If strinb Is Nothing Then Exit Sub
        strinb = strinb & ""
        ' checkForm runs on the text with zname, stype, smin and smax before AddData queues the
        ' value.
        checkForm(CStr(strinb), zname, stype, smin, smax)
        AddData(strina, strinb, stype)
    End Sub
    Public Sub OpenDataWriter(ByVal stable As String)
        ' Replacing the lists drops anything queued earlier, so calling this again in the middle
        ' of building a write loses those fields.
        AddDatatable = stable
        AddDatafields = New ArrayList
        AddDatavalues = New ArrayList
        AddDatatypes = New ArrayList
        ' In demo mode only formerror is set; the table name and empty lists are still set up
        ' above.
        If demomode = "YES" Then
            formerror = "Access Denied : DemoMode"
        End If
    End Sub

End Class
End Namespace
