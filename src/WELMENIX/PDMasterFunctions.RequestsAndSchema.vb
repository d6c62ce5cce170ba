' Reads request values with input screening, and reads query metadata through whichever provider
' the configured connection type selects. getrequest looks in the posted form first, then the
' query string. It blanks values whose name ends in "id", or that name a page variable, when they
' fail character or digit checks, and records a message in formerror. getDBschema dispatches on
' dbstringtype to an ODBC, OLE DB or SqlClient helper that runs the query on dbconn, dbconn2 or
' dbconn3, each of which must already be open. getColumnType turns provider type names into SQL
' column type strings.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.HttpContext
Imports System.Net.Mail
Imports System.Web.Configuration
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Math

Namespace WELMENIX
Partial Public Class PDMasterFunctions
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' A form value wins over a query string value with the same key, and a missing key gives "".
    ''' The "id" suffix test is case sensitive, while page names are compared lowercased. For
    ''' example, serialid=12a fails IsNumeric, so the result is "" and formerror becomes "Invalid
    ''' serialid variable.".
    ''' </summary>
    Public Function getrequest(ByVal strin As String) As String
        If HttpContext.Current.Request.Form(strin) IsNot Nothing Then
            getrequest = HttpContext.Current.Request.Form(strin)
        ElseIf HttpContext.Current.Request.QueryString(strin) IsNot Nothing Then
            getrequest = HttpContext.Current.Request.QueryString(strin)
        Else
            getrequest = ""
        End If
        Dim goodflag As Boolean
        goodflag = True
        'Avoid hacking by allowing only numeric value in ID, serialid, regid  
        If Microsoft.VisualBasic.Right(strin, 2) = "id" And getrequest <> "" Then
            ' regid is not held to digits, so only the listed characters reject it.
            If strin = "regid" Then
                If InStr(getrequest, ")") > 0 Or InStr(getrequest, "(") > 0 Or InStr(getrequest, "=") > 0 Or InStr(getrequest, "*") > 0 Then
                    goodflag = False
                End If
            Else
                If Not IsNumeric(getrequest) Then
                    goodflag = False
                End If
                ' IsNumeric alone accepts "-5" or "1.5", but the per-character digit check in
                ' checkBigInt rejects them.
                If Not checkBigInt(getrequest) Then
                    goodflag = False
                End If
            End If
            'must be a page name variable (currentpage)
            'Avoid hacking by allowing certain chars in page name and url variables
        ElseIf LCase(strin) = "currentpage" Or LCase(strin) = "returnpage" Or LCase(strin) = "gotopage" Then
            ' Any quote, parenthesis, angle bracket, equals sign or asterisk rejects the value.
            ' The tag and handler checks match in any letter case.
            If InStr(getrequest, "'") > 0 Or InStr(getrequest, Chr(34)) > 0 Or InStr(LCase(getrequest), "<script") > 0 Or InStr(LCase(getrequest), ")") > 0 Or InStr(LCase(getrequest), "=") > 0 Or InStr(LCase(getrequest), "(") > 0 Or InStr(LCase(getrequest), ">") > 0 Or InStr(LCase(getrequest), "<") > 0 Or InStr(LCase(getrequest), "src=") > 0 Or InStr(LCase(getrequest), "onerror") > 0 Or InStr(LCase(getrequest), "*") > 0 Then
                goodflag = False
            End If
        End If
        ' A rejected value comes back as "", the same as a missing key, so callers can only tell
        ' the two apart through formerror.
        If Not goodflag Then
            getrequest = ""
            formerror = "Invalid " & strin & " variable."
        End If
    End Function

    ''' <summary>
    ''' Accepts only strings made entirely of digits, with no length limit, so a 25-digit string
    ''' returns True. An empty string already fails IsNumeric on the first check.
    ''' </summary>
    Public Function checkBigInt(ByVal strin As String) As Boolean
        strin = checkNull(strin)
        If Not IsNumeric(strin) Then checkBigInt = False : Exit Function
        If strin <> "" Then
            Dim i As Integer
            For i = 1 To Len(strin)
                If Not IsNumeric(Mid(strin, i, 1)) Then checkBigInt = False : Exit Function
            Next i
        Else
            checkBigInt = False
            Exit Function
        End If
        checkBigInt = True
    End Function

    Public Function checkInt(ByVal strin As String) As Boolean
        strin = checkNull(strin)
        If Not IsNumeric(strin) Then checkInt = False : Exit Function
        If strin <> "" Then
            Dim i As Integer
            For i = 1 To Len(strin)
                If Not IsNumeric(Mid(strin, i, 1)) Then checkInt = False : Exit Function
            Next i
        Else
            checkInt = False
            Exit Function
        End If
        ' Nine digits is the most that always fits in an Int32, because 999999999 is below
        ' 2147483647. So "1234567890" returns False even though it would fit.
        If Len(strin) > 9 Then
            checkInt = False
        Else
            checkInt = True
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing when dbstringtype is not exactly "ODBC", "OLEDB" or "SQLSERVER".
    ''' </summary>
    Public Function getDBschema(ByVal ssqlin)
        Dim mySchemaTable
        mySchemaTable = Nothing
        If dbstringtype = "ODBC" Then
            mySchemaTable = getDBschema_ODBC(ssqlin)
        ElseIf dbstringtype = "OLEDB" Then
            mySchemaTable = getDBschema_OLEDB(ssqlin)
        ElseIf dbstringtype = "SQLSERVER" Then
            mySchemaTable = getDBschema_SQL(ssqlin)
        End If
        getDBschema = mySchemaTable
    End Function

    Public Function getDBschema_ODBC(ByVal ssqlin)
        Dim myCommand, myReader, myTable
        myCommand = New OdbcCommand(ssqlin, dbconn)
        ' KeyInfo makes the schema table include key and base column details. The query still runs
        ' against the live connection.
        myReader = myCommand.ExecuteReader(CommandBehavior.KeyInfo)
        myTable = myReader.GetSchemaTable()
        ' The reader is closed before returning so the connection can take another command. The
        ' DataTable it produced stays usable afterwards.
        myReader.Close()
        myCommand.Dispose()
        getDBschema_ODBC = myTable
    End Function

    Public Function getDBschema_OLEDB(ByVal ssqlin)
        Dim myCommand, myReader, myTable
        myCommand = New OleDbCommand(ssqlin, dbconn2)
        myReader = myCommand.ExecuteReader(CommandBehavior.KeyInfo)
        myTable = myReader.GetSchemaTable()
        myReader.Close()
        myCommand.Dispose()
        getDBschema_OLEDB = myTable
    End Function


    Public Function getDBschema_SQL(ByVal ssqlin)
        Dim myCommand, myReader, myTable
        myCommand = New SqlCommand(ssqlin, dbconn3)
        myReader = myCommand.ExecuteReader(CommandBehavior.KeyInfo)
        myTable = myReader.GetSchemaTable()
        myReader.Close()
        myCommand.Dispose()
        getDBschema_SQL = myTable
    End Function

    ''' <summary>
    ''' Each matching If overwrites the previous result, and an unmatched type returns "". The
    ''' msaccess block runs last and overrides the provider block. For example, ODBC with dbtype
    ''' "msaccess" maps "adDecimal" to "currency", though the ODBC block alone would give "".
    ''' </summary>
    Public Function getColumnType(ByVal fname As String, ByVal ftype As String) As String
        getColumnType = ""

        If dbstringtype = "ODBC" Then
            If ftype = "adInteger" Then getColumnType = "int"
            If ftype = "adVarWChar" Then getColumnType = "varchar(250)"
            If ftype = "adDate" Or ftype = "adDBTimeStamp" Then getColumnType = "smalldatetime"
            If ftype = "adCurrency" Then getColumnType = "currency"
            If ftype = "adSingle" Then getColumnType = "real"
            If ftype = "adLongVarWChar" Then getColumnType = "varchar(MAX)"
        ElseIf dbstringtype = "SQLSERVER" Then
            If ftype = "adVarWChar" Then getColumnType = "varchar(250)"
            If ftype = "adDate" Then getColumnType = "smalldatetime"
            ' Under SQLSERVER, adBigInt is mapped to "int" and adDecimal to "currency".
            If ftype = "adBigInt" Then getColumnType = "int"
            If ftype = "adDecimal" Then getColumnType = "currency"
            If ftype = "adLongVarWChar" Then getColumnType = "varchar(MAX)"
            If ftype = "DBTYPE_WVARCHAR" Then getColumnType = "varchar(MAX)"
        Else
            If ftype = "DBTYPE_I4" Then getColumnType = "int"
            If ftype = "adCurrency" Then getColumnType = "currency"
            If ftype = "adDate" Then getColumnType = "smalldatetime"
            If ftype = "adDBTimeStamp" Or ftype = "DBTYPE_DATE" Then getColumnType = "smalldatetime"
            If ftype = "DBTYPE_R4" Then getColumnType = "real"
            If ftype = "DBTYPE_WLONGVARCHAR" Then getColumnType = "varchar(MAX)"
        End If

        If dbtype = "msaccess" Then
            If ftype = "adInteger" Then
                getColumnType = "int"
            End If
            If ftype = "adDecimal" Or ftype = "DBTYPE_CURRENCY" Then getColumnType = "currency"
            If ftype = "adDate" Or ftype = "DBTYPE_DBTIMESTAMP" Then getColumnType = "smalldatetime"
            If ftype = "DBTYPE_DECIMAL" Then getColumnType = "currency"
            If ftype = "adCurrency" Then getColumnType = "currency"
        End If

    End Function

End Class
End Namespace
