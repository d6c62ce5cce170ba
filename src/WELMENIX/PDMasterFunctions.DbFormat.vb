' Compares a field schema read from an XML file with the live database and produces the SQL needed
' to bring the database in line with it. The XML is flattened into five parallel lists that share
' one index: table, field, type attribute, size attribute and status. Each table's live columns
' are read through getDBschema into a key list and a detail list, which are sorted together so
' each schema field can be found by binary search. Fields are then classified, and create
' statements for unreadable tables plus per-field statements are collected in strappend. Depending
' on request values, the statements are either executed one by one, or a script built from the
' live schema is written to a file and the statements are only listed; results reach the page
' through shared fields such as formerror, formaterror, needsdbtransform and dbschemaver.
Imports System.Web.UI
Imports System.Web
Imports System.Data.SqlClient
Imports System.Math
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports App.Resources

Namespace WELMENIX
Partial Public Class PDMasterFunctions
    Inherits System.Web.UI.Page


    Sub dbformat()

        ' This exit happens before any request value or file is read, so nothing is compared or
        ' changed; adminlevel is also reset to 0.
        If demomode = StringTable.GetString(491) Then
            adminlevel = 0
            formerror = StringTable.GetString(25857)
            Exit Sub
        End If

        ' All of the work depends on this one request value; any other value leaves the page
        ' untouched.
        If getrequest(StringTable.GetString(25968)) = StringTable.GetString(25991) Then

            Dim strinput As String = getrequest(StringTable.GetString(26008))
            ' A second request value clears strinput, which selects the branch that executes the
            ' collected statements. If strinput equals entry 1408, the script-file branch runs
            ' instead. Any other value builds the statements but neither runs nor lists them.
            If getrequest(StringTable.GetString(26035)) = StringTable.GetString(26062) Then strinput = ""

            Dim tablename As New ArrayList
            Dim strsql As New ArrayList
            ' sortarray1_psv to sortarray5_psv hold one entry per XML field node at the same
            ' index. sortarray1_2_psv and sortarray7_psv hold one entry per live column: its
            ' lookup key and its full detail string.
            Dim sortarray1_psv As New ArrayList
            Dim sortarray1_2_psv As New ArrayList
            Dim sortarray2_psv As New ArrayList
            Dim sortarray3_psv As New ArrayList
            Dim sortarray4_psv As New ArrayList
            Dim sortarray5_psv As New ArrayList
            Dim sortarray7_psv As New ArrayList
            ' Statements are queued in order: table creations first, then field changes.
            Dim strappend As New ArrayList
            Dim action As String = ""

            Dim DT As DataTable
            Dim newRow As Object
            Dim col As DataColumn
            Dim tablerow As String
            Dim tabledescript As String
            Dim strcopy As String
            Dim strdefault As String
            Dim tablestr As String
            Dim checkval As String
            Dim strsearch As String
            Dim row_nbr As Integer
            Dim strstored As String
            Dim strval As String
            Dim intFields As Integer
            Dim i As Integer
            Dim intfield2 As Integer
            Dim index As Integer
            Dim str_path3 As String
            Dim strfilename As String
            Dim Writer As StreamWriter
            Dim objNode1 As XmlNode
            Dim objNode2 As XmlNode
            Dim objNode3 As XmlNode
            Dim checkstatus As String
            Dim strSource As String
            Dim tableelement As Array
            Dim fieldelement As Array
            Dim strtablename As String
            Dim fieldname As String
            Dim newcolumntype As String
            Dim defaultnewtype As String
            Dim strcomp As String
            Dim schematable As String
            Dim schemafield As String
            Dim schematype As String
            Dim schemasize As String
            Dim fieldstatus As String
            Dim curfield As String
            Dim curdefault As String
            Dim cursize As String
            Dim fieldtable As String
            Dim strsize As String

            strSource = Server.MapPath(StringTable.GetString(26065))
            ' checkstatus stays at entry 491 unless loading or walking the XML throws.
            checkstatus = StringTable.GetString(491)

            Try
                Dim objNodeSchema As XmlNodeList
                Dim objXMLSchema As New XmlDocument
                objXMLSchema.Load(strSource)
                objNodeSchema = objXMLSchema.DocumentElement.ChildNodes
                ' Three levels are walked: children of the root, their children as tables, and
                ' those children as fields. dbschemaver is overwritten for each top-level child,
                ' so the last child's attribute is the one kept.
                For Each objNode2 In objNodeSchema
                    dbschemaver = objNode2.Attributes(StringTable.GetString(26108)).Value & ""
                    For Each objNode1 In objNode2.ChildNodes
                        tablename.Add(objNode1.Name)
                        ' Each table gets a placeholder in strsql so the table loop below can
                        ' assign its result by index s.
                        strsql.Add("")
                        For Each objNode3 In objNode1.ChildNodes
                            sortarray1_psv.Add(objNode1.Name)
                            sortarray2_psv.Add(objNode3.Name)
                            sortarray3_psv.Add(objNode3.Attributes(StringTable.GetString(26123)).Value)
                            sortarray4_psv.Add(objNode3.Attributes(StringTable.GetString(26132)).Value)
                            ' Every field starts with the entry-9299 status; the comparison below
                            ' overwrites it for each field.
                            sortarray5_psv.Add(StringTable.GetString(9299))
                        Next
                    Next
                Next
            Catch ex As Exception
                ' Any exception lands here, including a field node without one of the two
                ' attributes, where Attributes returns Nothing. The partial lists are abandoned
                ' because the sub exits just below.
                formerror = formerror & StringTable.GetString(26147) & ex.Message
                checkstatus = StringTable.GetString(2096)
            End Try


            If checkstatus = StringTable.GetString(2096) Then
                formaterror = StringTable.GetString(491)
                Exit Sub
            End If

            ' Each table is read on a freshly reopened connection that is closed at the end of its
            ' iteration; another is opened after the loop for the statement work.
            closedb() : opendb()

            Dim s As Integer = 0
            For s = 0 To tablename.Count - 1
                closedb() : opendb()
                DT = New DataTable(StringTable.GetString(26461))
                Try
                    tablestr = StringTable.GetString(26474) & tablename(s)
                    ' If reading this table's schema throws, the Catch marks it with entry 26062
                    ' and the Finally stores that in strsql(s). A table read without error gets
                    ' entry 3408. Tables marked 26062 later receive one create statement instead
                    ' of per-field changes.
                    DT = getDBschema(tablestr)
                    For Each newRow In DT.Rows
                        tablerow = ""
                        strcopy = ""
                        tabledescript = ""
                        strdefault = ""
                        ' Only four columns of each schema row are used; a row lacking one of them
                        ' leaves that part as an empty string.
                        For Each col In DT.Columns
                            If col.ColumnName.ToString = StringTable.GetString(26503) Then tablerow = newRow(col).ToString
                            If col.ColumnName.ToString = StringTable.GetString(26530) Then strcopy = newRow(col).ToString
                            If col.ColumnName.ToString = StringTable.GetString(26551) Then strdefault = newRow(col).ToString
                            If col.ColumnName.ToString = StringTable.GetString(26576) Then tabledescript = newRow(col).ToString
                        Next
                        ' The key list and the detail list are filled together, so index n in both
                        ' describes the same live column. The entry-2142 separator is what the
                        ' later lookups and Split calls rely on.
                        sortarray1_2_psv.Add(tablerow & StringTable.GetString(2142) & strcopy)
                        sortarray7_psv.Add(tablerow & StringTable.GetString(2142) & strcopy & StringTable.GetString(2142) & strdefault & StringTable.GetString(2142) & tabledescript)
                        ' needsdbtransform is set when one particular table and field pair is
                        ' present in the live schema; nothing in this method clears it.
                        If tablerow = StringTable.GetString(26597) And strcopy = StringTable.GetString(26608) Then
                            needsdbtransform = StringTable.GetString(1408)
                        End If
                    Next
                    action = StringTable.GetString(3408)
                Catch
                    action = StringTable.GetString(26062)
                Finally
                    strsql(s) = action
                End Try
                closedb()
            Next

            opendb()
            Dim strcheck As String = ""
            Dim strtemp As String
            ''{New DB is being created}
            If strinput = StringTable.GetString(1408) Then
                ' Script generation walks the detail list in the order the live schema returned
                ' it, before the sort further down, and wraps each run of fields from the same
                ' table in open and close text. For rows from tables A, A, B it emits open A, two
                ' fields, close A, then open B, one field, close B. With no rows, only the header
                ' and footer strings remain.
                formerror = formerror & StringTable.GetString(26619)
                strtemp = getColumnType("", "")
                strcomp = ""
                strcheck = StringTable.GetString(26692)
                strcheck = strcheck & StringTable.GetString(26709)

                For index = 0 To sortarray7_psv.Count - 1
                    ' Element 0 is the table, element 1 the field, and elements 2 and 3 are the
                    ' third and fourth values captured from the schema rows. getColumnType maps
                    ' elements 1 and 2 to a type name.
                    tableelement = Split(sortarray7_psv(index), StringTable.GetString(2142))
                    strtablename = tableelement(0)
                    fieldname = tableelement(1)
                    newcolumntype = getColumnType(tableelement(1), tableelement(2))
                    defaultnewtype = tableelement(3)
                    ' For the two types compared here, the fourth element is replaced by entry
                    ' 9299 in the script.
                    If newcolumntype = StringTable.GetString(25424) Then defaultnewtype = StringTable.GetString(9299)
                    If newcolumntype = StringTable.GetString(25507) Then defaultnewtype = StringTable.GetString(9299)
                    If index = 0 Then
                        strcheck = strcheck & StringTable.GetString(26774) & strtablename & StringTable.GetString(26793)
                    ElseIf strcomp <> strtablename Then
                        ' A change of table name first closes the previous table (strcomp) and
                        ' then opens the new one.
                        strcheck = strcheck & StringTable.GetString(26800) & strcomp & StringTable.GetString(26793)
                        strcheck = strcheck & StringTable.GetString(26774) & strtablename & StringTable.GetString(26793)
                    End If
                    strcheck = strcheck & StringTable.GetString(26821) & fieldname & StringTable.GetString(26848) & newcolumntype _
                               & StringTable.GetString(26863) & defaultnewtype & StringTable.GetString(26886)
                    ' The last row also closes its table, so every table that was opened is
                    ' closed.
                    If index = sortarray7_psv.Count - 1 Then
                        strcheck = strcheck & StringTable.GetString(26800) & strtablename & StringTable.GetString(26793)
                    End If
                    strcomp = strtablename
                Next
                strcheck = strcheck & StringTable.GetString(26899)
                strcheck = strcheck & StringTable.GetString(21729)
            End If

            ' Array.Sort with two arrays reorders the detail strings in step with their keys;
            ' without it, the index returned by BinarySearch would point at the wrong detail row.
            ' BinarySearch also needs the key list sorted by the same default comparer used here.
            Dim sortkeys() As Object = sortarray1_2_psv.ToArray()
            Dim sortitems() As Object = sortarray7_psv.ToArray()
            Array.Sort(sortkeys, sortitems)
            sortarray1_2_psv = New ArrayList(sortkeys)
            sortarray7_psv = New ArrayList(sortitems)
            For index = 0 To sortarray1_psv.Count - 1
                schematable = sortarray1_psv(index)
                schemafield = sortarray2_psv(index)
                schematype = sortarray3_psv(index)
                schemasize = sortarray4_psv(index)
                fieldstatus = StringTable.GetString(26062)
                strsearch = schematable & StringTable.GetString(2142) & schemafield
                ' A non-negative result is the index of the live column keyed "table, separator,
                ' field" for this schema field; a negative result means no such column exists.
                row_nbr = sortarray1_2_psv.BinarySearch(strsearch)
                If row_nbr >= 0 Then
                    fieldelement = Split(sortarray7_psv(row_nbr), StringTable.GetString(2142))
                    curfield = fieldelement(1)
                    curdefault = fieldelement(2)
                    cursize = fieldelement(3)
                    ' Entry 26930 marks a match. The type from getColumnType, using the live field
                    ' and its third element, is then checked against the schema type attribute.
                    fieldstatus = StringTable.GetString(26930)
                    strstored = getColumnType(curfield, curdefault)
                    If strstored <> schematype Then
                        fieldstatus = StringTable.GetString(3408)
                    End If
                    ' Sizes are compared only for the entry-25485 type, using the fourth detail
                    ' element against the schema size. A live size of 50 against 100 gives entry
                    ' 3408. A live size of 200 against 100 gives 3408, which is then overwritten
                    ' to entry 26935; that status later produces only a warning and no statement.
                    If strstored = StringTable.GetString(25485) Then
                        If Int(cursize) <> Int(schemasize) Then
                            fieldstatus = StringTable.GetString(3408)
                        End If
                        If Int(cursize) > Int(schemasize) Then
                            fieldstatus = StringTable.GetString(26935)
                        End If
                    End If
                    sortarray5_psv(index) = fieldstatus
                Else
                    ' Missing columns get entry 26062, which the per-field loop turns into a
                    ' statement built from entries 27001 or 27012.
                    sortarray5_psv(index) = StringTable.GetString(26062)
                End If
            Next

            checkval = ""
            For i = 0 To tablename.Count - 1
                ' A table whose schema could not be read gets one statement listing all its schema
                ' fields. Each such field's status becomes entry 26969, so the per-field loop
                ' skips it and the table is not changed twice.
                If strsql(i) = StringTable.GetString(26062) Then
                    checkval = StringTable.GetString(26942) & tablename(i)
                    checkval = checkval & StringTable.GetString(24382)
                    For intfield2 = 0 To sortarray1_psv.Count - 1
                        fieldtable = sortarray1_psv(intfield2)
                        fieldname = sortarray2_psv(intfield2)
                        strval = sortarray3_psv(intfield2)
                        strsize = sortarray4_psv(intfield2)
                        strval = GetcolumnTypeSql(strval)
                        If fieldtable = tablename(i) Then
                            ' dbtype chooses between two ways of joining the field name and the
                            ' SQL type, which GetcolumnTypeSql has already mapped from the schema
                            ' type attribute.
                            If dbtype = StringTable.GetString(21842) Then
                                checkval = checkval & "" & fieldname & StringTable.GetString(20465) & strval & ""
                            Else
                                checkval = checkval & StringTable.GetString(24324) & fieldname & StringTable.GetString(25186) & strval & ""
                            End If
                            ' A size equal to entry 9299 adds nothing; any other size is appended
                            ' wrapped in entries 24846 and 24408.
                            If strsize = StringTable.GetString(9299) Then
                            Else
                                checkval = checkval & StringTable.GetString(24846) & strsize & StringTable.GetString(24408)
                            End If
                            checkval = checkval & StringTable.GetString(24330)
                            sortarray5_psv(intfield2) = StringTable.GetString(26969)
                        End If
                    Next
                    ' The separator is added after every field, so when the text ends with it
                    ' (compared over the last two characters), those characters are dropped before
                    ' the closing entry 24408. A table with no matching fields keeps just its
                    ' opening text followed by the closing text.
                    If Right(checkval, 2) = StringTable.GetString(24330) Then
                        intFields = Len(checkval)
                        checkval = Left(checkval, intFields - 2)
                    End If
                    checkval = checkval & StringTable.GetString(24408)
                    strappend.Add(checkval)
                End If
            Next

            checkval = ""
            ' One statement is built per schema field: status 26062 uses entries 27001 or 27012,
            ' and status 3408 uses 27025 or 27056, each with the optional size. Status 26935 only
            ' adds a warning to formerror; matching fields and fields covered by a table creation
            ' produce nothing.
            For index = 0 To sortarray1_psv.Count - 1
                fieldtable = sortarray1_psv(index)
                fieldname = sortarray2_psv(index)
                strval = sortarray3_psv(index)
                strsize = sortarray4_psv(index)
                fieldstatus = sortarray5_psv(index)
                checkval = ""
                strval = GetcolumnTypeSql(strval)
                If fieldstatus = StringTable.GetString(26062) Then
                    If dbtype = StringTable.GetString(21842) Then
                        checkval = StringTable.GetString(26976) & fieldtable & StringTable.GetString(27001) & fieldname & StringTable.GetString(20465) & strval
                    Else
                        checkval = StringTable.GetString(26976) & fieldtable & StringTable.GetString(27012) & fieldname & StringTable.GetString(25186) & strval
                    End If
                    If strsize <> StringTable.GetString(9299) Then
                        checkval = checkval & StringTable.GetString(24846) & strsize & StringTable.GetString(24408)
                    End If
                End If
                If fieldstatus = StringTable.GetString(3408) Then
                    If dbtype = StringTable.GetString(21842) Then
                        checkval = StringTable.GetString(26976) & fieldtable & StringTable.GetString(27025) & fieldname & StringTable.GetString(20465) & strval
                    Else
                        checkval = StringTable.GetString(26976) & fieldtable & StringTable.GetString(27056) & fieldname & StringTable.GetString(25186) & strval
                    End If
                    If strsize <> StringTable.GetString(9299) Then
                        checkval = checkval & StringTable.GetString(24846) & strsize & StringTable.GetString(24408)
                    End If
                End If
                If fieldstatus = StringTable.GetString(26935) Then
                    formerror = formerror & StringTable.GetString(27087) & fieldtable & StringTable.GetString(27112) & fieldname & StringTable.GetString(27131)
                End If
                ' checkval is reset for each field, so only fields that produced text are queued.
                If checkval = "" Then
                Else
                    strappend.Add(checkval)
                End If
            Next

            If strinput = "" Then
                ' formaterror starts at entry 2096 and is switched to entry 491 by any failed
                ' statement.
                formaterror = StringTable.GetString(2096)
                formerror = formerror & StringTable.GetString(27222)
                For i = 0 To strappend.Count - 1
                    formerror = formerror & StringTable.GetString(27343) & strappend(i) & StringTable.GetString(27384)
                    ' Each statement runs in its own Try, so one failure is reported with its
                    ' message and the remaining statements still run; statements that already
                    ' succeeded are not undone.
                    Try
                        sqlexecutenotry(strappend(i))
                        formerror = formerror & StringTable.GetString(27425)
                    Catch ex As Exception
                        formerror = formerror & StringTable.GetString(27456) & ex.Message & StringTable.GetString(27479)
                        formaterror = StringTable.GetString(491)
                    End Try
                Next
            End If

            If strinput = StringTable.GetString(1408) Then
                str_path3 = Server.MapPath(StringTable.GetString(27512))
                ' The file name combines fixed text with getrandseq. The StreamWriter opens it
                ' with append set to False and ASCII encoding, so an existing file with that name
                ' is replaced.
                strfilename = StringTable.GetString(27533) & getrandseq() & StringTable.GetString(27570)
                Try
                    Writer = New StreamWriter(str_path3 & strfilename, False, System.Text.Encoding.ASCII)
                    Writer.WriteLine(strcheck)
                    Writer.Close()
                    ' The success message is appended, so earlier messages are kept when the write
                    ' succeeds.
                    formerror = formerror & StringTable.GetString(27579)
                Catch objException As Exception
                    formerror = formerror & StringTable.GetString(27733) & objException.Message & StringTable.GetString(27776)
                End Try
                ' In this branch the statements are only listed in formerror, never executed.
                formerror = formerror & StringTable.GetString(27948)
                For i = 0 To strappend.Count - 1
                    formerror = formerror & StringTable.GetString(28158) & strappend(i) & StringTable.GetString(28225)
                Next
            End If
        End If
    End Sub

End Class
End Namespace
