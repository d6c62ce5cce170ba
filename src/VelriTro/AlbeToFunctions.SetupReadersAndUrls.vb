Imports Microsoft.VisualBasic
Imports System.Math
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Collections
Imports System.Configuration
Imports System.Data.SqlTypes
Imports System.Web.Mail
Imports System.Threading
Imports System.Globalization
Imports System.Xml

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Loads one XML column from the row with this ID into setupxmldoc and selects "//Merchants"
    ''' or "//Merchants/snode" for the ReadSetupData functions. A missing row reads as an empty string.
    ''' </summary>
    Public Sub OpenXmlDataReader(ByVal stable As String, ByVal scolumn As String, ByVal snode As String, ByVal sid As Integer)
        Dim sxpath As String
        Dim sxmlin As String
        OpenDataReader("select " & scolumn & " from " & stable & " where ID=" & sid)
        If ReadDataItem.Read() Then
            sxmlin = ReadData(scolumn)
        Else
            sxmlin = ""
        End If
        CloseData()
        ' Stays 1 until CloseSetupData resets it to 0.
        readingpdsetup = 1
        ' A value without both <Merchants and </Merchants> becomes an empty document, so later
        ' reads return "" or 0 instead of failing.
        If InStr(sxmlin, "<Merchants") = 0 Or InStr(sxmlin, "</Merchants>") = 0 Then
            sxmlin = "<Merchants></Merchants>"
        End If
        setupxmldoc = New XmlDocument()
        ' Leaves external references in the stored XML unresolved.
        setupxmldoc.XmlResolver = Nothing
        setupxmldoc.LoadXml(sxmlin)
        If snode = "" Then
            sxpath = "//Merchants"
        Else
            sxpath = "//Merchants/" & snode
        End If
        setupxmlNodes = setupxmldoc.SelectNodes(sxpath)
    End Sub
    Public Sub ChangeSetupDataReaderNode(ByVal strinb As String)
        Dim sxpath As String
        If strinb = "" Then
            sxpath = "//Merchants"
        Else
            sxpath = "//Merchants/" & strinb
        End If
        setupxmlNodes = setupxmldoc.SelectNodes(sxpath)
    End Sub
    Public Function ReadSetupData(ByVal strin As String) As String
        Dim setupxmlNode As XmlNode
        Dim tran As String
        tran = ""
        If IsDBNull(setupxmlNodes) = False Then
            ' When several nodes match, the last one's value wins. A node lacking the child tag
            ' throws, which is caught and read as "".
            For Each setupxmlNode In setupxmlNodes
                Try
                    tran = setupxmlNode.SelectSingleNode(strin).InnerText & ""
                Catch
                    tran = ""
                End Try
            Next
        Else
            tran = ""
        End If
        ReadSetupData = tran
    End Function
    Public Function ReadSetupDataN(ByVal strin As String) As String
        Dim setupxmlNode As XmlNode
        Dim tran As String
        Dim tran2 As Double
        tran = ""
        If IsDBNull(setupxmlNodes) = False Then
            For Each setupxmlNode In setupxmlNodes
                Try
                    tran = setupxmlNode.SelectSingleNode(strin).InnerText & ""
                Catch
                    ' A missing tag counts as "0", and any non-numeric text is turned into 0
                    ' below.
                    tran = "0"
                End Try
            Next
        End If
        If IsDBNull(tran) = True Or IsNumeric(tran) = False Then
            tran2 = 0
        Else
            tran2 = cdbl(tran)
        End If
        ReadSetupDataN = shownum(tran2)
    End Function

    ''' <summary>
    ''' Same lookup as ReadSetupDataN but returns the raw Double with no display formatting.
    ''' </summary>
    Public Function ReadSetupDataN2(ByVal strin As String) As Double
        Dim setupxmlNode As XmlNode
        Dim tran As String
        Dim tran2 As Double
        tran = ""
        If IsDBNull(setupxmlNodes) = False Then
            For Each setupxmlNode In setupxmlNodes
                Try
                    tran = setupxmlNode.SelectSingleNode(strin).InnerText & ""
                Catch
                    tran = "0"
                End Try
            Next
        End If
        If IsDBNull(tran) = True Or IsNumeric(tran) = False Then
            tran2 = 0
        Else
            tran2 = cdbl(tran)
        End If
        ReadSetupDataN2 = tran2
    End Function

    Public Function ReadSetupDataC(ByVal strin As String) As String
        Dim setupxmlNode As XmlNode
        Dim tran As String
        Dim tran2 As Double
        tran = ""
        If IsDBNull(setupxmlNodes) = False Then
            For Each setupxmlNode In setupxmlNodes
                Try
                    tran = setupxmlNode.SelectSingleNode(strin).InnerText & ""
                Catch
                    tran = "0"
                End Try
            Next
        End If
        If IsDBNull(tran) = True Or IsNumeric(tran) = False Then
            tran2 = 0
        Else
            tran2 = cdbl(tran)
        End If
        ReadSetupDataC = showNumC(tran2)
    End Function
    Public Sub CloseSetupData()
        setupxmldoc = Nothing
        setupxmlNodes = Nothing
        readingpdsetup = 0
    End Sub
    Public Function openlangnode(ByVal strin As String) As Boolean
        ' The language XML is read from the setup row once per page object; later calls only reselect
        ' the node.
        If IsNothing(langxmldoc) = True Then
            OpenDataReader("select langxml from pdsetup where id=1")
            If ReadDataItem.Read() Then
                langxml = ReadData("langxml")
            End If
            CloseData()
            langxmldoc = New XmlDocument()
            langxmldoc.XmlResolver = Nothing
            langxmldoc.LoadXml(langxml)
        End If
        ' Only the node selection is guarded, so a bad XPath in strin returns False.
        Try
            langxmlNodes = langxmldoc.SelectNodes("//Merchants/" & strin)
            openlangnode = True
        Catch
            openlangnode = False
        End Try
    End Function
    Public Function Readlangtag(ByVal strin As String) As String
        Dim langxmlNode As XmlNode
        Dim tran As String
        tran = ""
        If IsDBNull(langxmlNodes) = False Then
            For Each langxmlNode In langxmlNodes
                Try
                    tran = langxmlNode.SelectSingleNode(strin).InnerText & ""
                Catch
                    tran = ""
                End Try
            Next
        End If
        Readlangtag = tran
    End Function
    Public Sub closelangnode()
        langxmlNodes = Nothing
    End Sub
    Public Function openxmldoc(ByVal sxml As String) As Boolean
        ' Input lacking <data>, </data> or any "/" is replaced by an empty document.
        If InStr(sxml, "<data>") = 0 Or InStr(sxml, "</data>") = 0 Or InStr(sxml, "/") = 0 Then
            sxml = "<data></data>"
        End If
        adminxmldoc = New XmlDocument()
        adminxmldoc.XmlResolver = Nothing
        adminxmldoc.LoadXml(sxml)
        Try
            ' Selects the document root, so ReadXmltag paths must start from it, e.g. "data/name".
            adminxmlNodes = adminxmldoc.SelectNodes("/")
            openxmldoc = True
        Catch
            openxmldoc = False
        End Try
    End Function
    Public Function ReadXmltag(ByVal snode As String) As String
        Dim adminxmlNode As XmlNode
        Dim tran As String
        tran = ""
        If IsDBNull(adminxmlNodes) = False Then
            For Each adminxmlNode In adminxmlNodes
                Try
                    tran = adminxmlNode.SelectSingleNode(snode).InnerText & ""
                Catch
                    tran = ""
                End Try
            Next
        End If
        ReadXmltag = tran
    End Function
    Public Sub closeXmldoc()
        adminxmlNodes = Nothing
    End Sub

    Public Sub AlbeToError()
        Dim stack As String
        Dim Message As String
        Dim Source As String
        Dim objErr As Object = HttpContext.Current.Server.GetLastError()
        Message = objErr.Message
        Source = objErr.Source
        stack = objErr.StackTrace
        ' Breaks the argument list onto separate indented lines for HTML display.
        stack = Replace(stack, "', '", "')<br />&nbsp;&nbsp;&nbsp;('")
        ' Cleared after reading the details so ASP.NET does not go on to its default error
        ' handling for this request.
        HttpContext.Current.Server.ClearError()
        showError(1, Source, Message, "", stack)
    End Sub

    Public Function getWebConfigSetting(ByVal strin As String) As String
        Dim sout As String
        sout = ConfigurationManager.AppSettings(strin) & ""
        getWebConfigSetting = sout
    End Function

    Public Sub setPDshopculture()
        Dim scult As String
        scult = checkNull(getWebConfigSetting("AlbeToCulture"))
        ' "neutral" leaves the thread culture untouched.
        If scult = "neutral" Then Exit Sub
        ' With SkipNumberFormat "1" a culture is always set, defaulting to en-GB. Otherwise an
        ' empty setting keeps the current culture. This changes number and date formatting and
        ' CDbl parsing, not CurrentUICulture.
        If SkipNumberFormat = "1" Then
            If scult = "" Then scult = "en-GB"
            Thread.CurrentThread.CurrentCulture = New CultureInfo(scult)
            Exit Sub
        End If
        If scult = "" Then Exit Sub
        Thread.CurrentThread.CurrentCulture = New CultureInfo(scult)
    End Sub

    ''' <summary>
    ''' Example: "Shoes &amp; Boots (Red)" gives "shoes++boots+red", since the double space survives
    ''' and UrlEncode turns spaces into "+".
    ''' </summary>
    Public Function formaturl(ByVal strin As String) As String
        Dim sid As Integer = 0
        strin = LCase(strin & "")
        ' Must run before "/", "<" and ">" are handled, or the tag would leave "br" in the result.
        strin = Replace(strin, "<br />", "-")
        strin = Replace(strin, "/", "-")
        strin = Replace(strin, "\", "-")
        strin = Replace(strin, "?", "-")
        strin = Replace(strin, "%", "-")
        strin = Replace(strin, "*", "")
        strin = Replace(strin, ":", "")
        strin = Replace(strin, "|", "")
        strin = Replace(strin, Chr(34), "")
        strin = Replace(strin, "<", "")
        strin = Replace(strin, ">", "")
        strin = Replace(strin, "&", "")
        strin = Replace(strin, "'", "")
        strin = Replace(strin, "(", "")
        strin = Replace(strin, ")", "-")
        strin = Replace(strin, Chr(44), "")
        strin = Replace(strin, ".", "-")
        strin = Replace(strin, "!", "-")
        ' Two passes collapse runs of up to four dashes into one. Longer runs can still leave
        ' "--".
        strin = Replace(strin, "--", "-")
        strin = Replace(strin, "--", "-")
        ' Only one trailing and one leading dash are trimmed. An empty string passes through
        ' unchanged.
        If Right(strin, 1) = "-" Then strin = Left(strin, Len(strin) - 1)
        If Left(strin, 1) = "-" Then strin = Right(strin, Len(strin) - 1)
        strin = HttpContext.Current.Server.UrlEncode(strin)
        formaturl = strin
    End Function

    Public Function getcategoryurl(ByVal fid As Integer, ByVal fname As String, ByVal fmetaurl As String) As String
        Dim tran As String
        ' "Y" uses the stored meta URL unchanged. "C" builds a slug from the name and appends the
        ' ID to keep the link unique. Any other mode, or an empty value, falls back to the
        ' query-string link.
        If urlrewriteon = "Y" And checkNull(fmetaurl) <> "" Then
            tran = _baseUrl & "/category/" & fmetaurl & "/"
        ElseIf urlrewriteon = "C" And checkNull(fname) <> "" Then
            tran = _baseUrl & "/category/" & formaturl(fname) & "/" & fid & "/"
        Else
            tran = _baseUrl & "/category.aspx?iCat=" & fid
        End If
        getcategoryurl = tran
    End Function

    Public Function getitemurl(ByVal fid As Integer, ByVal fname As String, ByVal fmetaurl As String) As String
        Dim tran As String
        If urlrewriteon = "Y" And checkNull(fmetaurl) <> "" Then
            tran = _baseUrl & "/item/" & fmetaurl & "/"
        ElseIf urlrewriteon = "C" And checkNull(fname) <> "" Then
            tran = _baseUrl & "/item/" & formaturl(fname) & "/" & fid & "/"
        Else
            tran = _baseUrl & "/item.aspx?iId=" & fid
        End If
        getitemurl = tran
    End Function

    Public Function getcustomurl(ByVal fid As Integer, ByVal fname As String, ByVal fmetaurl As String) As String
        Dim tran As String
        If urlrewriteon = "Y" And checkNull(fmetaurl) <> "" Then
            tran = _baseUrl & "/custom/" & fmetaurl & "/"
        ElseIf urlrewriteon = "C" And checkNull(fname) <> "" Then
            tran = _baseUrl & "/custom/" & formaturl(fname) & "/" & fid & "/"
        Else
            tran = _baseUrl & "/custom.aspx?iId=" & fid
        End If
        getcustomurl = tran
    End Function

End Class
End Namespace
