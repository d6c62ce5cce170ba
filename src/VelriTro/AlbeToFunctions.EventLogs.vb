Option Strict Off
Option Explicit On


Namespace VelriTro
Partial Public Class AlbeToFunctions
	Inherits System.Web.UI.Page
    Const nullstring As String = ""
    Const quitfile As String = "adminlogin.aspx"
    Const pdcPDLog As String = "adminuser"
    Const pdcSQLReadCurrentAdminUser As String = "select * from adminusers"
    Const pdcSQLReadAdminUserID3 As String = "select * from adminusers"
    ReadOnly Property pdcSQLReadAdminUserID As String
        Get
            Return "select * from adminusers where " & App.Resources.StringTable.GetString(113322) & "='"
        End Get
    End Property
    Const pdcADLevelNumregister As String = "adminlevel"
    Const pdcFieldNameADID As String = "adminuserid"
    Const pdcFieldNameADUserName As String = "username"
    Const pdcChangePasswordFlag As String = "failedloginmsg"
    Const pdcPDSuser As String = "UserCustomerId"
    Const pdcPDAffUser As String = "affiliateid"
    Const pdcEventFieldSep As String = Chr(31)
    Const pdcEventRecSep As String = Chr(30)
    Const pdcEventLogs As String = "eventlogs"
    Const pdcFieldNameLGType As String = "eventtype"
    Const pdcFieldNameLGCode As String = "eventcode"
    Const pdcFieldNameLGUserid As String = "userid"
    Const pdcFieldNameLGEventDate As String = "eventdate"
    Const pdcFieldNameLGEventTime As String = "eventtime"
    Const pdcFieldNameLGRecId As String = "recid"
    Const pdcFieldNameLGEventNote As String = "eventnote"
    Const pdcString As String = "text"
    Const pdcInteger As String = "t"

    ' adminuser updated by verifyadminloggedin

    ' persistent variables

    ' Database Functions

    Public Sub verifyadminloggedin(ByVal pageseclevel As Integer)
        ' pageseclevel
        ' 1= Administrators only
        ' other users must have sufficient security level

        Dim admincookieval As String
        Dim checkuser As String
        Dim curadminlevel As Integer
        Dim repmin As Integer
        ' global variable adminlevel set here
        ' global variable adminuserid set here

        curadminlevel = 0
        repmin = 0
        ' first verify time out for first, zero level check
        If admintimeout = "Y" Then
            repmin = getCurrentMinutes()
        End If
        checkuser = System.Web.HttpContext.Current.Request.ServerVariables("URL")
        If InStr(checkuser, "register_restore.aspx", CompareMethod.Binary) > 0 Then
            ' case 1045 in support
            loginredirect = "N"
        End If

        If pageseclevel = 0 Then
            admincookieval = getcookie("pdadmlevel")
            If IsNumeric(admincookieval) Then
                adminlevel = CInt(admincookieval)
            End If
        Else
            ' if level=0 then skip timeout test - used to save time to
            '   avoid repeated database calls for some pages
            If admintimeout = "Y" Then
                Dim cmin As String
                Dim iMin As Integer
                Dim pMin As Integer
                cmin = Me.getcookie("adminsavetime")
                If cmin = "" Then
                    pMin = 0
                Else
                    pMin = CInt(cmin)
                End If
                iMin = repmin - pMin
                If iMin > 14 Then  ' reset login after minutes
                    Me.removeCookie(pdcPDLog)
                    Me.removeCookie("adminsavetime")
                    If loginredirect = "N" Then
                        Me.showError(0, "Login Error", "Administrator Login Error", "Your Login Has Expired", "")
                    ElseIf loginredirect = "Y" Then
                    Else
                        Me.pdRedirect(quitfile)
                    End If

                End If
            End If
            admincookieval = Me.getcookie(pdcPDLog)
            If admincookieval = nullstring Then
                Me.OpenDataReader(pdcSQLReadCurrentAdminUser) ' 1 user - no parameter
                If Me.ReadDataItem.Read() Then
                    CloseData()
                    If loginredirect = "N" Then
                        Me.showError(0, "Login Error", "Administrator Login Error", "Login Required", "")
                    ElseIf loginredirect = "Y" Then
                    Else
                        Me.pdRedirect(quitfile)
                    End If
                Else
                    adminlevel = 1 ' assign 1 if no AdminUsers
                    firstlogin = "Y"
                    Me.saveCookie("pdadmlevel", CStr(1), 0)
                End If
                CloseData()
            ElseIf Not IsNumeric(admincookieval) Then
                Me.showError(0, "Login Error", "Administrator Login Error", "Invalid Login", "")
            Else
                Me.OpenDataReader(pdcSQLReadAdminUserID & Me.FormatSqlText(admincookieval) & "'")
                If Me.ReadDataItem.Read() Then
                    curadminlevel = CInt(Me.ReadDataN2(pdcADLevelNumregister))
                    adminuser = Me.ReadData(pdcFieldNameADUserName)
                    adminuserid = CInt(Me.ReadDataN(pdcFieldNameADID))
                    adminlevel = curadminlevel
                    If Me.ReadData(pdcFieldNameADUserName) = "demo" Then
                        demomode = "YES"
                    End If
                Else
                    CloseData()
                    Me.showError(0, "Login Error", "Administrator Login Error", "Invalid login", "")
                End If
                CloseData()

                If (pageseclevel > 0 And pageseclevel < CInt(curadminlevel)) Then
                    Me.OpenDataReader(pdcSQLReadAdminUserID3)
                    If Not Me.ReadDataItem.Read() Then
                        adminlevel = 1
                        CloseData()
                    Else
                        CloseData()
                        Me.showError(0, "Login Error", "Administrator Login Error", "Invalid login or insufficient privilege", "")
                    End If
                End If
            End If
        End If

        ' if demomode then remove write access
        If demomode = "YES" Then
            formerror = "Demo Mode - Write Access Blocked"
            Dim errflag As Integer
            errflag = 0
            checkuser = LCase(System.Web.HttpContext.Current.Request.ServerVariables("URL"))
            If InStr(checkuser, "controlpanel_administrators.aspx", CompareMethod.Binary) <> 0 Then
                errflag = 1
            End If
            If InStr(checkuser, "customer_file_edit.aspx", CompareMethod.Binary) <> 0 Then
                errflag = 1
            End If
            If InStr(checkuser, "customer_email_profilelist.aspx", CompareMethod.Binary) <> 0 Then
                errflag = 1
            End If
            If InStr(checkuser, "customer_pointedit.aspx", CompareMethod.Binary) <> 0 Then
                errflag = 1
            End If
            If InStr(checkuser, "customer_note_addedit.aspx", CompareMethod.Binary) <> 0 Then
                errflag = 1
            End If
            If InStr(checkuser, "contest_add.aspx", CompareMethod.Binary) <> 0 Then
                errflag = 1
            End If
            If (errflag = 1) Then
                Me.showError(0, nullstring, nullstring, "Demo Mode - Not Allowed", nullstring)
            End If
        End If

        ' save cookie - session timeout value
        If admintimeout = "Y" Then
            Me.saveCookie("adminsavetime", CStr(repmin), 0)
        End If

        If (strongpasswords = "Y") Then
            checkuser = System.Web.HttpContext.Current.Request.ServerVariables("URL") & nullstring
            If (InStr(checkuser, "register_setpassword.aspx", CompareMethod.Binary)) <> 0 Then GoTo checkend1
            If (Me.getcookie(pdcChangePasswordFlag) = "Y") Then
                ' password has expired
                If (loginredirect = "N") Then
                    Me.showError(0, "Login Error", "Administrator Login Error", "Password change required", "")
                ElseIf (loginredirect = "Y") Then
                    GoTo checkend1

                Else
                    Me.pdRedirect("register_setpassword.aspx?expired=y")

                End If
            End If
        End If
checkend1:

    End Sub

    Public Sub LogShopEvent(ByVal fcode As Integer, ByVal frecid As String, ByVal fnote As String)
        If (Me.shopeventlog = "Y") Then
            Dim fuserid As Object
            fuserid = Me.getcookie(pdcPDSuser)
            LogPDEvent(2, fcode, fuserid, frecid, fnote)
        End If
    End Sub
    Public Sub LogAffilEvent(ByVal fcode As Integer, ByVal frecid As String, ByVal fnote As String)
        If (Me.affileventlog = "Y") Then
            Dim fuserid As Object
            fuserid = Me.getcookie(pdcPDAffUser)
            LogPDEvent(3, fcode, fuserid, frecid, fnote)
        End If
    End Sub
    Public Sub LogAdminEvent(ByVal fcode As Integer, ByVal frecid As String, ByVal fnote As String)
        If (Me.admineventlog = "Y") Then
            Dim fuserid As Object
            fuserid = checkNullN(Me.adminuserid)
            LogPDEvent(1, fcode, fuserid, frecid, fnote)
        End If
    End Sub
    Public Sub LogPDEvent(ByVal ftype As Object, ByVal fcode As Object, ByVal fuserid As Object, ByVal frecid As Object, ByVal fnote As Object)
        Me.setPDshopculture()
        If Not IsNumeric(fuserid) Then
            fuserid = 0
        End If
        If Not IsNumeric(frecid) Then
            frecid = 0
        End If
        If Len(fnote) > 25 Then
            fnote = Left(fnote, 25)
        End If
        If InStr(pdeventdata, pdcEventFieldSep, CompareMethod.Binary) > 0 Then
            pdeventdata = pdeventdata & pdcEventRecSep ' prepare for new record
        End If
        pdeventdata = pdeventdata & ftype & pdcEventFieldSep
        pdeventdata = pdeventdata & fcode & pdcEventFieldSep
        pdeventdata = pdeventdata & Me.checkNullN(fuserid) & pdcEventFieldSep
        pdeventdata = pdeventdata & Me.checkNullN(frecid) & pdcEventFieldSep
        pdeventdata = pdeventdata & fnote
    End Sub

    Public Sub SavePDEvent()
        If (checkNull(Me.pdeventdata) = nullstring) Then Exit Sub
        ' after all records, write to eventlogs table
        setPDshopculture()
        Dim eventarray As Array
        Dim onerecord As Array
        Dim j As Integer
        eventarray = Split(pdeventdata, pdcEventRecSep)
        For j = 0 To UBound(eventarray, 1)
            onerecord = Split(eventarray(j), pdcEventFieldSep)
            Me.OpenDataWriter(pdcEventLogs) ' open the table for writing
            Me.AddData(pdcFieldNameLGType, onerecord(0), pdcString)
            Me.AddData(pdcFieldNameLGCode, onerecord(1), pdcString)
            Me.AddData(pdcFieldNameLGUserid, onerecord(2), pdcString)
            Me.AddData("Log_Date", System.Web.HttpContext.Current.Request.ServerVariables("http_user_agent"), 50)
            Me.AddData(pdcFieldNameLGEventDate, Me.showdate(Date.Now.ToShortDateString), pdcInteger)
            Me.AddData(pdcFieldNameLGEventTime, Date.Now.ToLongTimeString, 50)
            Me.AddData(pdcFieldNameLGRecId, onerecord(3), pdcString)
            Me.AddData(pdcFieldNameLGEventNote, onerecord(4), 50)
            Me.SaveData() ' save the data
        Next j
        pdeventdata = nullstring
    End Sub
End Class
End Namespace
