' Seeds and migrates the database with default records when a setup request arrives, after an
' optional import of older settings. The work runs through shared helpers in the same way each
' time. OpenDataReader runs a query, and a late-bound CallByName probe decides whether anything
' was found. Only when nothing was found does an OpenDataWriter, AddData and SaveData sequence
' insert the defaults, so a rerun does not insert the same seed twice. Ids returned by SaveData
' link related inserts together, while formerror collects progress text for the page. The order
' matters: XML defaults and the legacy import come before the row migrations, and the country and
' state imports run last, followed by two closing SQL statements.
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Web
Imports System.Web.Mail
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Text
Imports App.Resources

Namespace WELMENIX
Partial Public Class PDMasterFunctions : Inherits System.Web.UI.Page

''' <summary>
''' Takes no arguments and returns nothing. Its input comes from request values through getrequest
''' and from page fields such as demomode and formaterror. Its output is database writes, text
''' appended to formerror, and flags such as newpdshopinstall and adminlevel.
''' </summary>
Public Sub dbdefaultdata()

' In demo mode nothing is written. The admin level drops to 0, and formerror is replaced rather
' than appended to, so any earlier text in it is discarded.
If demomode = StringTable.GetString(491) Then
    adminlevel = 0
    formerror = StringTable.GetString(25857)
Else
  ' Everything below runs only when this request value matches. Any other request leaves the
  ' database untouched and adds no message.
  If getrequest(StringTable.GetString(25968)) = StringTable.GetString(25991) Then
    Dim countriesflag As String
    Dim databasechecked As String = getrequest(StringTable.GetString(28252))
    ' setupversion and spgrid start from request values. setupversion is forced by a second
    ' request flag, here and again below. A probe can later switch spgrid on but never off, so the
    ' request can force the state import even when data already exists.
    Dim setupversion As String = getrequest(StringTable.GetString(28275))
    Dim upcheck As String
    Dim spgrid As String = getrequest(StringTable.GetString(28290))
    If getrequest(StringTable.GetString(26035)) = StringTable.GetString(26062) Then
        setupversion = StringTable.GetString(26062)
    End If
    Dim tempdata As String
    Dim tempno As Integer
    Dim oldversion As Integer
    Dim listdata As DataSet
    Dim sampledata As String
    Dim sampleid As Integer
    Dim newid As Integer
    Dim parentid As Integer
    Dim childid As Integer
    Dim itemid As Integer
    Dim rowtype As String
    Dim configid As Integer
    Dim rowvalue As Double
    Dim rowtext As String
    Dim rowno As Integer
    Dim tempstring As String

    ' This block and the seeding stage further down both test formaterror against the same value.
    ' This method never assigns formaterror, so the two stages are normally run or skipped
    ' together.
    If formaterror = StringTable.GetString(2096) Then
        formerror = formerror & StringTable.GetString(28309)
        ' Probe pattern used throughout: CallByName reads a named property of ReadDataItem through
        ' late binding. A False result means nothing was found, so defaults are written and saved.
        ' A True result only closes the reader.
        OpenDataReader(StringTable.GetString(28360))
        If Not CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
            OpenDataWriter(StringTable.GetString(28405))
            AddData(StringTable.GetString(28422), 1, StringTable.GetString(2182))
            AddData(StringTable.GetString(28437), 1, StringTable.GetString(2182))
            CloseData()
            ' Besides the insert, this path marks the install as new and sets upcheck. upcheck is
            ' reassigned from the request further down before it is ever tested, so this
            ' assignment does not decide the legacy import.
            tempstring = SaveData()
            upcheck = StringTable.GetString(26062)
            newpdshopinstall = StringTable.GetString(1408)
        Else
            newpdshopinstall = StringTable.GetString(2182)
            CloseData()
        End If

        ' A second probe seeds one text setting when it is missing. As above, its upcheck
        ' assignment is replaced before use.
        OpenDataReader(StringTable.GetString(28456))
        If Not CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
            OpenDataWriter(StringTable.GetString(28511))
            AddData(StringTable.GetString(28538), StringTable.GetString(28551), StringTable.GetString(24288))
            CloseData()
            tempstring = SaveData()
            upcheck = StringTable.GetString(26062)
        Else
            CloseData()
        End If

        ' sqlexecutenotry serves as a probe. If the statement runs, the install is treated as not
        ' new. If it throws, the exception is swallowed and the server error cleared so the page
        ' carries on, and newpdshopinstall keeps the value the first probe set. Example: the first
        ' probe finds nothing and the statement throws, so the new-install XML set is loaded next.
        Try
            sqlexecutenotry(StringTable.GetString(28618))
            newpdshopinstall = StringTable.GetString(2182)
        Catch error1 As Exception
            HttpContext.Current.Server.ClearError()
        End Try

        ' newpdshopinstall picks one of two XML default sets. A further set is then loaded on
        ' every request that reaches this point.
        If newpdshopinstall = StringTable.GetString(1408) Then
            dbdefaultXmldata(StringTable.GetString(28780), StringTable.GetString(1497))
        Else
            dbdefaultXmldata(StringTable.GetString(28827), StringTable.GetString(1497))
        End If
        dbdefaultXmldata(StringTable.GetString(28874), StringTable.GetString(28921))
        ' setupversion is recomputed with the same rule and override used at the top of the
        ' method, before the two independent tests below. The write depends on one value; the XML
        ' load depends on not having another.
        setupversion = getrequest(StringTable.GetString(28275))
        If getrequest(StringTable.GetString(26035)) = StringTable.GetString(26062) Then
            setupversion = StringTable.GetString(26062)
        End If

        If setupversion = StringTable.GetString(1408) Then
            OpenDataWriter(StringTable.GetString(28938))
            AddData(StringTable.GetString(1514), StringTable.GetString(21744), StringTable.GetString(24288))
            tempstring = SaveData()
        End If

        If setupversion <> StringTable.GetString(2182) Then
            dbdefaultXmldata(StringTable.GetString(28977), StringTable.GetString(1514))
        End If

        ' upcheck is taken from the request here. The same override flag forces it to the override
        ' value, just as for setupversion.
        upcheck = getrequest(StringTable.GetString(29022))
        If getrequest(StringTable.GetString(26035)) = StringTable.GetString(26062) Then
            upcheck = StringTable.GetString(26062)
        End If

        ' Only two upcheck values enter the legacy import. With the override value the import is
        ' gated further: it is skipped if the setup section already holds the completion marker
        ' written at the end of this block. Otherwise it runs only if the probe statement
        ' succeeds.
        If upcheck = StringTable.GetString(1408) Or upcheck = StringTable.GetString(26062) Then

            If upcheck = StringTable.GetString(26062) Then

                ' Reads the completion marker from setup data. Only an exact match with the value
                ' written after a finished import turns upcheck to the skip value. Example: a
                ' second run with the override finds the marker and does not import the old
                ' settings again.
                OpenSetupDataReader(StringTable.GetString(1497), StringTable.GetString(1529))
                If ReadData(StringTable.GetString(29045)) = StringTable.GetString(29090) Then
                    upcheck = StringTable.GetString(2182)
                End If
                CloseData()
                If upcheck <> StringTable.GetString(2182) Then

                    Try
                        ' The same probe statement used earlier decides the import here. Success
                        ' sets upcheck to the run value. An exception sets it to the skip value
                        ' and clears the server error.
                        sqlexecutenotry(StringTable.GetString(28618))
                        upcheck = StringTable.GetString(1408)
                    Catch error2 As Exception
                        upcheck = StringTable.GetString(2182)
                        HttpContext.Current.Server.ClearError()
                    End Try

                End If

            End If

            ' Import order matters: old setup sections are copied first, then language data, then
            ' an XML set is reloaded and common data imported. Later steps in this block therefore
            ' read values the earlier calls have just brought in.
            If upcheck <> StringTable.GetString(2182) Then

                formerror = formerror & StringTable.GetString(29099)
                dbOldSetupImport(StringTable.GetString(1529), StringTable.GetString(1497), StringTable.GetString(1529))
                dbOldSetupImport(StringTable.GetString(1529), StringTable.GetString(1497), StringTable.GetString(29184))
                dbOldSetupImport(StringTable.GetString(29197), StringTable.GetString(1497), StringTable.GetString(29184))
                dbOldSetupImport(StringTable.GetString(29212), StringTable.GetString(1497), StringTable.GetString(29212))
                dbOldSetupImport(StringTable.GetString(29227), StringTable.GetString(1497), StringTable.GetString(29246))
                dbOldSetupImport(StringTable.GetString(1529), StringTable.GetString(28921), StringTable.GetString(23106))
                dbOldSetupImport(StringTable.GetString(1529), StringTable.GetString(28921), StringTable.GetString(29263))
                dbOldSetupImport(StringTable.GetString(29197), StringTable.GetString(28921), StringTable.GetString(29263))

                dbOldLangImport()

                dbdefaultXmldata(StringTable.GetString(28977), StringTable.GetString(1514))

                dbImportCommondata()

                ' The stored version number is carried over. If the probe finds a row, its numeric
                ' field is converted with CInt and written back; otherwise 0 is written. Example:
                ' an old value of 3 is saved as 3, and a missing row saves 0.
                OpenDataReader(StringTable.GetString(29272))
                If CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
                    oldversion = CInt(ReadDataN(StringTable.GetString(28437)))
                Else
                    oldversion = 0
                End If
                CloseData()
                OpenDataWriter(StringTable.GetString(28938))
                AddData(StringTable.GetString(28437), oldversion, StringTable.GetString(2182))
                tempstring = SaveData()

                ' Writing this completion marker is what makes the marker check on the override
                ' path skip the import on later runs.
                OpenSetupDataWriter(StringTable.GetString(1497), StringTable.GetString(1529))
                AddData(StringTable.GetString(29045), StringTable.GetString(29090), StringTable.GetString(24288))
                tempstring = SaveData()

                OpenSetupDataWriter(StringTable.GetString(1497), StringTable.GetString(29184))
                AddData(StringTable.GetString(29327), StringTable.GetString(29350), StringTable.GetString(24288))
                SaveData()

                ' A reader and a writer are open on the same setup section at once. Values come
                ' from the reader, and changes queue on the writer until the single SaveData after
                ' the loop.
                OpenSetupDataReader(StringTable.GetString(1497), StringTable.GetString(29184))
                OpenSetupDataWriter(StringTable.GetString(1497), StringTable.GetString(29184))
                ' Nine slots are read by appending the number to a key prefix, so the keys run
                ' from prefix&1 to prefix&9. A slot containing any of three marker substrings is
                ' left alone. Otherwise nine replacements run in sequence, each on the previous
                ' output, so reordering them can change the result, and the slot is written back.
                For tempno = 1 To 9
                    tempdata = ReadData(StringTable.GetString(29357) & tempno)
                    If InStr(tempdata, StringTable.GetString(29362)) > 0 Or InStr(tempdata, StringTable.GetString(29365)) > 0 Or InStr(tempdata, StringTable.GetString(25529)) > 0 Then
                    Else
                        tempdata = Replace(tempdata, StringTable.GetString(26062), StringTable.GetString(29368))
                        tempdata = Replace(tempdata, StringTable.GetString(29373), StringTable.GetString(29376))
                        tempdata = Replace(tempdata, StringTable.GetString(21642), StringTable.GetString(29381))
                        tempdata = Replace(tempdata, StringTable.GetString(7285), StringTable.GetString(29386))
                        tempdata = Replace(tempdata, StringTable.GetString(25191), StringTable.GetString(29391))
                        tempdata = Replace(tempdata, StringTable.GetString(29396), StringTable.GetString(29399))
                        tempdata = Replace(tempdata, StringTable.GetString(29404), StringTable.GetString(29407))
                        tempdata = Replace(tempdata, StringTable.GetString(29412), StringTable.GetString(29415))
                        tempdata = Replace(tempdata, StringTable.GetString(29420), StringTable.GetString(29423))
                        AddData(StringTable.GetString(29357) & tempno, tempdata, StringTable.GetString(24288))
                    End If
                    ' If the first slot holds nothing after this step, a default is written in its
                    ' place; other slots may stay empty. Every slot, changed or not, is appended
                    ' to formerror as a progress line.
                    If tempno = 1 And tempdata = "" Then
                        tempdata = StringTable.GetString(29428)
                        AddData(StringTable.GetString(29357) & tempno, tempdata, StringTable.GetString(24288))
                    End If
                    formerror = formerror & StringTable.GetString(29441) & tempno & StringTable.GetString(29464) & tempdata & StringTable.GetString(20878)
                Next
                tempstring = SaveData()
                CloseData()

                OpenSetupDataReader(StringTable.GetString(1497), StringTable.GetString(29212))
                OpenSetupDataWriter(StringTable.GetString(1497), StringTable.GetString(29212))
                ' Five known old values of this setting are mapped to new ones. Any other value is
                ' written back unchanged, so the section is rewritten either way. Each branch
                ' calls ReadData again on the still-open reader.
                If ReadData(StringTable.GetString(29212)) = StringTable.GetString(29475) Then
                    AddData(StringTable.GetString(29212), StringTable.GetString(29502), StringTable.GetString(24288))
                ElseIf ReadData(StringTable.GetString(29212)) = StringTable.GetString(29511) Then
                    AddData(StringTable.GetString(29212), StringTable.GetString(29524), StringTable.GetString(24288))
                ElseIf ReadData(StringTable.GetString(29212)) = StringTable.GetString(29533) Then
                    AddData(StringTable.GetString(29212), StringTable.GetString(29560), StringTable.GetString(24288))
                ElseIf ReadData(StringTable.GetString(29212)) = StringTable.GetString(29569) Then
                    AddData(StringTable.GetString(29212), StringTable.GetString(29586), StringTable.GetString(24288))
                ElseIf ReadData(StringTable.GetString(29212)) = StringTable.GetString(29595) Then
                    AddData(StringTable.GetString(29212), StringTable.GetString(29610), StringTable.GetString(24288))
                Else
                    AddData(StringTable.GetString(29212), ReadData(StringTable.GetString(29212)), StringTable.GetString(24288))
                End If
                tempstring = SaveData()
                CloseData()

                formerror = formerror & StringTable.GetString(29619)
            End If
        End If

    End If

    ' Second stage: default records are seeded only when their probes find nothing. Existing rows
    ' are migrated only when they still meet the old condition, so a rerun neither duplicates
    ' seeds nor reprocesses migrated rows.
    If formaterror = StringTable.GetString(2096) Then

        ' When nothing is found, a record is created. Its id, the string SaveData returns
        ' converted with CInt, is kept in sampleid, and a marker is set in sampledata; together
        ' they later decide whether sample items are made and what they link to. When the record
        ' exists, sampleid is 0 and sampledata is cleared instead.
        OpenDataReader(StringTable.GetString(29688))
        If Not CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
            OpenDataWriter(StringTable.GetString(29733))
            AddData(StringTable.GetString(22694), StringTable.GetString(29750), StringTable.GetString(24288))
            AddData(StringTable.GetString(29781), StringTable.GetString(29800), StringTable.GetString(24288))
            AddData(StringTable.GetString(29867), StringTable.GetString(29890), StringTable.GetString(24288))
            AddData(StringTable.GetString(30104), 0, StringTable.GetString(2182))
            CloseData()
            sampleid = CInt(SaveData())
            sampledata = StringTable.GetString(30115)
        Else
            CloseData()
            sampledata = ""
            sampleid = 0
        End If

        ' Seeds one record with fixed numeric fields when the probe finds none. Nothing is changed
        ' if a record already exists.
        OpenDataReader(StringTable.GetString(30122))
        If Not CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
            OpenDataWriter(StringTable.GetString(29246))
            AddData(StringTable.GetString(22694), StringTable.GetString(30167), StringTable.GetString(24288))
            AddData(StringTable.GetString(30198), 1, StringTable.GetString(2182))
            AddData(StringTable.GetString(30219), 1, StringTable.GetString(2182))
            AddData(StringTable.GetString(30228), 5, StringTable.GetString(2182))
            CloseData()
            SaveData()
        Else
            CloseData()
        End If

        ' Each returned row is checked against three text values. The field holding that text is
        ' then overwritten with a number, so a migrated row keeps a numeric code instead of its
        ' text. On an empty result Count - 1 is -1, and the loop body never runs.
        listdata = New DataSet()
        FillDataSet(listdata, StringTable.GetString(30122), StringTable.GetString(30243))
        For rowno = 0 To listdata.Tables(StringTable.GetString(30243)).Rows.Count - 1
            rowtext = checkNull(listdata.Tables(0).Rows(rowno)(StringTable.GetString(30198)))
            configid = CInt(checkNullN(listdata.Tables(0).Rows(rowno)(StringTable.GetString(8928))))
            rowvalue = checkNullN(listdata.Tables(0).Rows(rowno)(StringTable.GetString(30219)))
            ' For the first two text values, the row's code becomes 6 and a linked record is
            ' added. That record puts rowvalue in one field and sets its last field to 2. The
            ' second case also sets one extra field on the row itself.
            If rowtext = StringTable.GetString(29362) Then
                ' The row is addressed by appending configid to the writer key. The linked record
                ' stores the same configid so the two can be matched.
                OpenDataWriter(StringTable.GetString(30260) & configid)
                AddData(StringTable.GetString(30198), 6, StringTable.GetString(2182))
                tempstring = SaveData()
                OpenDataWriter(StringTable.GetString(30297))
                AddData(StringTable.GetString(30316), configid, StringTable.GetString(2182))
                AddData(StringTable.GetString(30335), 0, StringTable.GetString(2182))
                AddData(StringTable.GetString(30350), 0, StringTable.GetString(2182))
                AddData(StringTable.GetString(30219), 0, StringTable.GetString(2182))
                AddData(StringTable.GetString(30361), 1, StringTable.GetString(2182))
                AddData(StringTable.GetString(30374), 0, StringTable.GetString(2182))
                AddData(StringTable.GetString(30391), rowvalue, StringTable.GetString(2182))
                AddData(StringTable.GetString(30402), 0, StringTable.GetString(2182))
                AddData(StringTable.GetString(30417), 9999, StringTable.GetString(2182))
                AddData(StringTable.GetString(30428), 2, StringTable.GetString(2182))
                tempstring = SaveData()
            End If
            If rowtext = StringTable.GetString(29365) Then
                OpenDataWriter(StringTable.GetString(30260) & configid)
                AddData(StringTable.GetString(30198), 6, StringTable.GetString(2182))
                AddData(StringTable.GetString(30445), StringTable.GetString(486), StringTable.GetString(24288))
                tempstring = SaveData()
                OpenDataWriter(StringTable.GetString(30297))
                AddData(StringTable.GetString(30316), configid, StringTable.GetString(2182))
                AddData(StringTable.GetString(30335), 0, StringTable.GetString(2182))
                AddData(StringTable.GetString(30350), 0, StringTable.GetString(2182))
                AddData(StringTable.GetString(30219), 0, StringTable.GetString(2182))
                AddData(StringTable.GetString(30361), 1, StringTable.GetString(2182))
                AddData(StringTable.GetString(30374), 0, StringTable.GetString(2182))
                AddData(StringTable.GetString(30391), rowvalue, StringTable.GetString(2182))
                AddData(StringTable.GetString(30402), 0, StringTable.GetString(2182))
                AddData(StringTable.GetString(30417), 9999, StringTable.GetString(2182))
                AddData(StringTable.GetString(30428), 2, StringTable.GetString(2182))
                tempstring = SaveData()
            End If
            ' The third text value sets code 7 instead. Its linked record stores rowvalue in a
            ' different field, and its last field is 3 rather than 2.
            If rowtext = StringTable.GetString(25521) Then
                OpenDataWriter(StringTable.GetString(30260) & configid)
                AddData(StringTable.GetString(30198), 7, StringTable.GetString(2182))
                tempstring = SaveData()
                OpenDataWriter(StringTable.GetString(30297))
                AddData(StringTable.GetString(30316), configid, StringTable.GetString(2182))
                AddData(StringTable.GetString(30335), 0, StringTable.GetString(2182))
                AddData(StringTable.GetString(30350), 0, StringTable.GetString(2182))
                AddData(StringTable.GetString(30219), rowvalue, StringTable.GetString(2182))
                AddData(StringTable.GetString(30361), 0, StringTable.GetString(2182))
                AddData(StringTable.GetString(30374), 0, StringTable.GetString(2182))
                AddData(StringTable.GetString(30391), 0, StringTable.GetString(2182))
                AddData(StringTable.GetString(30402), 0, StringTable.GetString(2182))
                AddData(StringTable.GetString(30417), 9999, StringTable.GetString(2182))
                AddData(StringTable.GetString(30428), 3, StringTable.GetString(2182))
                tempstring = SaveData()
            End If
        Next

        ' With no rows found, four records are inserted with fixed values. Their first numeric
        ' field runs 1, 2, 4, 3 while the second runs 1 to 4, so the two orders differ in the last
        ' two records.
        OpenDataReader(StringTable.GetString(30462))
        If Not CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
            CloseData()
            OpenDataWriter(StringTable.GetString(30507))
            AddData(StringTable.GetString(30524), StringTable.GetString(30543), StringTable.GetString(24288))
            AddData(StringTable.GetString(30552), StringTable.GetString(30569), StringTable.GetString(24288))
            AddData(StringTable.GetString(30584), 1, StringTable.GetString(2182))
            AddData(StringTable.GetString(30599), 1, StringTable.GetString(2182))
            AddData(StringTable.GetString(30612), 1, StringTable.GetString(2182))
            AddData(StringTable.GetString(30625), StringTable.GetString(30640), StringTable.GetString(24288))
            AddData(StringTable.GetString(30651), 0, StringTable.GetString(2182))
            AddData(StringTable.GetString(30674), 250, StringTable.GetString(2182))
            AddData(StringTable.GetString(30699), 1, StringTable.GetString(2182))
            AddData(StringTable.GetString(26608), 0, StringTable.GetString(2182))
            AddData(StringTable.GetString(9286), 0, StringTable.GetString(2182))
            AddData(StringTable.GetString(30716), 0, StringTable.GetString(2182))
            tempstring = SaveData()

            OpenDataWriter(StringTable.GetString(30507))
            AddData(StringTable.GetString(30524), StringTable.GetString(30733), StringTable.GetString(24288))
            AddData(StringTable.GetString(30552), StringTable.GetString(30760), StringTable.GetString(24288))
            AddData(StringTable.GetString(30584), 2, StringTable.GetString(2182))
            AddData(StringTable.GetString(30599), 1, StringTable.GetString(2182))
            AddData(StringTable.GetString(30612), 2, StringTable.GetString(2182))
            AddData(StringTable.GetString(30625), StringTable.GetString(30640), StringTable.GetString(24288))
            AddData(StringTable.GetString(30651), 0, StringTable.GetString(2182))
            AddData(StringTable.GetString(30674), 250, StringTable.GetString(2182))
            AddData(StringTable.GetString(30699), 1, StringTable.GetString(2182))
            AddData(StringTable.GetString(26608), 0, StringTable.GetString(2182))
            AddData(StringTable.GetString(9286), 0, StringTable.GetString(2182))
            AddData(StringTable.GetString(30716), 0, StringTable.GetString(2182))
            tempstring = SaveData()

            OpenDataWriter(StringTable.GetString(30507))
            AddData(StringTable.GetString(30524), StringTable.GetString(30781), StringTable.GetString(24288))
            AddData(StringTable.GetString(30552), StringTable.GetString(30798), StringTable.GetString(24288))
            AddData(StringTable.GetString(30584), 4, StringTable.GetString(2182))
            AddData(StringTable.GetString(30599), 1, StringTable.GetString(2182))
            AddData(StringTable.GetString(30612), 3, StringTable.GetString(2182))
            AddData(StringTable.GetString(30625), StringTable.GetString(30640), StringTable.GetString(24288))
            AddData(StringTable.GetString(30651), 0, StringTable.GetString(2182))
            AddData(StringTable.GetString(30674), 250, StringTable.GetString(2182))
            AddData(StringTable.GetString(30699), 1, StringTable.GetString(2182))
            AddData(StringTable.GetString(26608), 0, StringTable.GetString(2182))
            AddData(StringTable.GetString(9286), 0, StringTable.GetString(2182))
            AddData(StringTable.GetString(30716), 0, StringTable.GetString(2182))
            SaveData()

            OpenDataWriter(StringTable.GetString(30507))
            AddData(StringTable.GetString(30524), StringTable.GetString(30815), StringTable.GetString(24288))
            AddData(StringTable.GetString(30552), StringTable.GetString(30836), StringTable.GetString(24288))
            AddData(StringTable.GetString(30584), 3, StringTable.GetString(2182))
            AddData(StringTable.GetString(30599), 1, StringTable.GetString(2182))
            AddData(StringTable.GetString(30612), 4, StringTable.GetString(2182))
            AddData(StringTable.GetString(30625), StringTable.GetString(30640), StringTable.GetString(24288))
            AddData(StringTable.GetString(30651), 0, StringTable.GetString(2182))
            AddData(StringTable.GetString(30674), 250, StringTable.GetString(2182))
            AddData(StringTable.GetString(30699), 1, StringTable.GetString(2182))
            AddData(StringTable.GetString(26608), 0, StringTable.GetString(2182))
            AddData(StringTable.GetString(9286), 0, StringTable.GetString(2182))
            AddData(StringTable.GetString(30716), 0, StringTable.GetString(2182))
            tempstring = SaveData()
        Else
            ' With rows present, each row's text field gets the same marker test and replacement
            ' chain used on the nine setup slots. The result is used only for rows of type 7.
            CloseData()
            listdata = New DataSet()
            FillDataSet(listdata, StringTable.GetString(30462), StringTable.GetString(30507))
            For rowno = 0 To listdata.Tables(StringTable.GetString(30507)).Rows.Count - 1
                tempdata = checkNull(listdata.Tables(0).Rows(rowno)(StringTable.GetString(30859)))
                ' rowtype holds a number turned into a string by CStr. The comparison with 7
                ' converts it back, so a stored 7 matches.
                rowtype = CStr(checkNullN(listdata.Tables(0).Rows(rowno)(StringTable.GetString(30584))))
                itemid = CInt(checkNullN(listdata.Tables(0).Rows(rowno)(StringTable.GetString(8928))))
                If InStr(tempdata, StringTable.GetString(29362)) > 0 Or InStr(tempdata, StringTable.GetString(29365)) > 0 Or InStr(tempdata, StringTable.GetString(25529)) > 0 Then
                Else
                    tempdata = Replace(tempdata, StringTable.GetString(26062), StringTable.GetString(29368))
                    tempdata = Replace(tempdata, StringTable.GetString(29373), StringTable.GetString(29376))
                    tempdata = Replace(tempdata, StringTable.GetString(21642), StringTable.GetString(29381))
                    tempdata = Replace(tempdata, StringTable.GetString(7285), StringTable.GetString(29386))
                    tempdata = Replace(tempdata, StringTable.GetString(25191), StringTable.GetString(29391))
                    tempdata = Replace(tempdata, StringTable.GetString(29396), StringTable.GetString(29399))
                    tempdata = Replace(tempdata, StringTable.GetString(29404), StringTable.GetString(29407))
                    tempdata = Replace(tempdata, StringTable.GetString(29412), StringTable.GetString(29415))
                    tempdata = Replace(tempdata, StringTable.GetString(29420), StringTable.GetString(29423))
                End If
                ' A type-7 row with a null link field is split. A new record copies one source
                ' field into five fields plus the converted text. Its id from SaveData is written
                ' into the row's link field, and one field of the row is cleared. Because the link
                ' field is then no longer null, a rerun leaves the row alone.
                If rowtype = 7 Then
                    If IsDBNull(listdata.Tables(0).Rows(rowno)(StringTable.GetString(30716))) Then
                        OpenDataWriter(StringTable.GetString(30876))
                        AddData(StringTable.GetString(30552), checkNull(listdata.Tables(0).Rows(rowno)(StringTable.GetString(30552))), StringTable.GetString(24288))
                        AddData(StringTable.GetString(30899), checkNull(listdata.Tables(0).Rows(rowno)(StringTable.GetString(30552))), StringTable.GetString(24288))
                        AddData(StringTable.GetString(30918), checkNull(listdata.Tables(0).Rows(rowno)(StringTable.GetString(30552))), StringTable.GetString(24288))
                        AddData(StringTable.GetString(30935), checkNull(listdata.Tables(0).Rows(rowno)(StringTable.GetString(30552))), StringTable.GetString(24288))
                        AddData(StringTable.GetString(29867), checkNull(listdata.Tables(0).Rows(rowno)(StringTable.GetString(30552))), StringTable.GetString(24288))
                        AddData(StringTable.GetString(30859), tempdata, StringTable.GetString(24288))
                        ' newid must come from this SaveData before the row update, because the
                        ' update stores it as the link.
                        newid = CInt(SaveData())
                        OpenDataWriter(StringTable.GetString(30952) & itemid)
                        AddData(StringTable.GetString(30716), newid, StringTable.GetString(2182))
                        AddData(StringTable.GetString(29867), "", StringTable.GetString(24288))
                        tempstring = SaveData()
                    End If
                End If
            Next
        End If

        ' Four named records are seeded, each through its own writer and SaveData call, only when
        ' the probe finds none.
        OpenDataReader(StringTable.GetString(30989))
        If Not CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
            CloseData()
            OpenDataWriter(StringTable.GetString(31038))
            AddData(StringTable.GetString(22694), StringTable.GetString(31059), StringTable.GetString(24288))
            tempstring = SaveData()
            OpenDataWriter(StringTable.GetString(31038))
            AddData(StringTable.GetString(22694), StringTable.GetString(31068), StringTable.GetString(24288))
            tempstring = SaveData()
            OpenDataWriter(StringTable.GetString(31038))
            AddData(StringTable.GetString(22694), StringTable.GetString(31089), StringTable.GetString(24288))
            tempstring = SaveData()
            OpenDataWriter(StringTable.GetString(31038))
            AddData(StringTable.GetString(22694), StringTable.GetString(31106), StringTable.GetString(24288))
            tempstring = SaveData()
        Else
            CloseData()
        End If

        ' Sample items are created only when the earlier seed made its record during this run. A
        ' parent item is inserted with fixed prices and quantities. A separate record then links
        ' it to sampleid.
        If sampledata = StringTable.GetString(30115) Then
            OpenDataWriter(StringTable.GetString(26597))
            AddData(StringTable.GetString(22694), StringTable.GetString(31139), StringTable.GetString(24288))
            AddData(StringTable.GetString(31168), StringTable.GetString(31181), StringTable.GetString(24288))
            AddData(StringTable.GetString(29781), StringTable.GetString(29800), StringTable.GetString(24288))
            AddData(StringTable.GetString(29867), StringTable.GetString(29890), StringTable.GetString(24288))
            AddData(StringTable.GetString(31194), StringTable.GetString(491), StringTable.GetString(24288))
            AddData(StringTable.GetString(31207), StringTable.GetString(31228), StringTable.GetString(24288))
            AddData(StringTable.GetString(31255), StringTable.GetString(31228), StringTable.GetString(24288))
            AddData(StringTable.GetString(31276), 25.99, StringTable.GetString(2182))
            AddData(StringTable.GetString(31287), StringTable.GetString(491), StringTable.GetString(24288))
            AddData(StringTable.GetString(31302), 19.95, StringTable.GetString(2182))
            AddData(StringTable.GetString(31321), StringTable.GetString(491), StringTable.GetString(24288))
            AddData(StringTable.GetString(31334), 10, StringTable.GetString(2182))
            AddData(StringTable.GetString(31341), 1, StringTable.GetString(2182))
            AddData(StringTable.GetString(31354), StringTable.GetString(486), StringTable.GetString(24288))
            AddData(StringTable.GetString(31373), 3.5, StringTable.GetString(2182))
            ' parentid must be saved first: the link record and both groups below all reference
            ' it.
            parentid = CInt(SaveData())
            OpenDataWriter(StringTable.GetString(31386))
            AddData(StringTable.GetString(9286), parentid, StringTable.GetString(2182))
            AddData(StringTable.GetString(26608), sampleid, StringTable.GetString(2182))
            SaveData()

            ' Each group is linked to the parent. Its id from SaveData becomes the parent key of
            ' two option records, which are written the same way except that one field is 1 on the
            ' first option and 0 on the second.
            OpenDataWriter(StringTable.GetString(31403))
            AddData(StringTable.GetString(22694), StringTable.GetString(31422), StringTable.GetString(24288))
            AddData(StringTable.GetString(31433), StringTable.GetString(31448), StringTable.GetString(24288))
            AddData(StringTable.GetString(9286), parentid, StringTable.GetString(2182))
            childid = CInt(SaveData())
            OpenDataWriter(StringTable.GetString(31475))
            AddData(StringTable.GetString(9286), 0, StringTable.GetString(2182))
            AddData(StringTable.GetString(31496), childid, StringTable.GetString(2182))
            AddData(StringTable.GetString(22694), StringTable.GetString(31513), StringTable.GetString(24288))
            AddData(StringTable.GetString(31276), 0, StringTable.GetString(2182))
            AddData(StringTable.GetString(31520), 3, StringTable.GetString(2182))
            AddData(StringTable.GetString(31373), 0, StringTable.GetString(2182))
            AddData(StringTable.GetString(31539), 3, StringTable.GetString(2182))
            AddData(StringTable.GetString(31341), 1, StringTable.GetString(2182))
            AddData(StringTable.GetString(31560), 1, StringTable.GetString(2182))
            SaveData()
            OpenDataWriter(StringTable.GetString(31475))
            AddData(StringTable.GetString(9286), 0, StringTable.GetString(2182))
            AddData(StringTable.GetString(31496), childid, StringTable.GetString(2182))
            AddData(StringTable.GetString(22694), StringTable.GetString(31571), StringTable.GetString(24288))
            AddData(StringTable.GetString(31276), 0, StringTable.GetString(2182))
            AddData(StringTable.GetString(31520), 3, StringTable.GetString(2182))
            AddData(StringTable.GetString(31373), 0, StringTable.GetString(2182))
            AddData(StringTable.GetString(31539), 3, StringTable.GetString(2182))
            AddData(StringTable.GetString(31341), 1, StringTable.GetString(2182))
            AddData(StringTable.GetString(31560), 0, StringTable.GetString(2182))
            tempstring = SaveData()

            ' The second group repeats the first with different texts. childid is reassigned here,
            ' so the two options below attach to this group and not the first.
            OpenDataWriter(StringTable.GetString(31403))
            AddData(StringTable.GetString(22694), StringTable.GetString(31580), StringTable.GetString(24288))
            AddData(StringTable.GetString(31433), StringTable.GetString(31589), StringTable.GetString(24288))
            AddData(StringTable.GetString(9286), parentid, StringTable.GetString(2182))
            childid = CInt(SaveData())
            OpenDataWriter(StringTable.GetString(31475))
            AddData(StringTable.GetString(9286), 0, StringTable.GetString(2182))
            AddData(StringTable.GetString(31496), childid, StringTable.GetString(2182))
            AddData(StringTable.GetString(22694), StringTable.GetString(31614), StringTable.GetString(24288))
            AddData(StringTable.GetString(31276), 0, StringTable.GetString(2182))
            AddData(StringTable.GetString(31520), 3, StringTable.GetString(2182))
            AddData(StringTable.GetString(31373), 0, StringTable.GetString(2182))
            AddData(StringTable.GetString(31539), 3, StringTable.GetString(2182))
            AddData(StringTable.GetString(31341), 1, StringTable.GetString(2182))
            AddData(StringTable.GetString(31560), 1, StringTable.GetString(2182))
            tempstring = SaveData()
            OpenDataWriter(StringTable.GetString(31475))
            AddData(StringTable.GetString(9286), 0, StringTable.GetString(2182))
            AddData(StringTable.GetString(31496), childid, StringTable.GetString(2182))
            AddData(StringTable.GetString(22694), StringTable.GetString(31625), StringTable.GetString(24288))
            AddData(StringTable.GetString(31276), 0, StringTable.GetString(2182))
            AddData(StringTable.GetString(31520), 3, StringTable.GetString(2182))
            AddData(StringTable.GetString(31373), 0, StringTable.GetString(2182))
            AddData(StringTable.GetString(31539), 3, StringTable.GetString(2182))
            AddData(StringTable.GetString(31341), 1, StringTable.GetString(2182))
            AddData(StringTable.GetString(31560), 0, StringTable.GetString(2182))
            tempstring = SaveData()
        End If

        ' A probe that finds nothing switches spgrid on. A found result leaves the request value
        ' in place, so the request can still force the state import.
        OpenDataReader(StringTable.GetString(31636))
        If Not CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
            spgrid = StringTable.GetString(1408)
        End If
        CloseData()

        ' countriesflag depends only on this probe, unlike spgrid, which also takes the request
        ' value.
        OpenDataReader(StringTable.GetString(31679))
        If Not CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
            countriesflag = StringTable.GetString(1408)
        Else
            countriesflag = ""
        End If
        CloseData()

        ' Countries are imported before states, and importstates is called with 0.
        If countriesflag = StringTable.GetString(1408) Then
            importcountries()
        End If
        If spgrid = StringTable.GetString(1408) Then
            importstates(0)
        End If

        ' These two statements run through sqlexecute rather than the probe variant, and no Try
        ' surrounds them. An exception from either one is therefore not caught in this method.
        sqlexecute(StringTable.GetString(31728))
        sqlexecute(StringTable.GetString(31819))
    End If
  End If
End If

End Sub


End Class

End Namespace
