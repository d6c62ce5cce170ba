' Builds and sends one SMTP email with optional CC, sender display name, reply-to and file
' attachment, taking the server, port, SSL and credential settings from fields shared across the
' partial class. A feature check runs first and can end the call early. The body format comes
' either from a configuration setting, which forces HTML and a fixed encoding, or from the format
' argument. An empty return means the send succeeded; otherwise the cleaned exception text comes
' back, while formaterror holds a fuller report.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Web
Imports System.Web.HttpServerUtility
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.Page
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

#Region "sendemail"
    Function Sendemail_withreplyto(ByVal semailto As String, ByVal semailcc As String, ByVal semailfrom As String, ByVal semailfromname As String, ByVal semailreplyto As String, ByVal semailreplytoname As String, ByVal semailsubject As String, ByVal semailbody As String, ByVal semailformat As String, ByVal semailattachment As String) As String
        ' When pderror matches this value, the feature check is skipped and sending goes ahead.
        If pderror = StringTable.GetString(1408) Then
        ElseIf MasterFunctions.isFeatureReady(StringTable.GetString(116350)) = False Then
            formaterror = StringTable.GetString(116355) & MasterFunctions.notreadymessage
            ' The not-ready reason is returned, since an empty return means a successful send.
            Sendemail_withreplyto = formaterror
            Exit Function
        End If
        Dim myMessage As System.Net.Mail.MailMessage
        Dim emailerror As String
        myMessage = New System.Net.Mail.MailMessage
        ' An empty sender falls back to the emailadmin field.
        If semailfrom = "" Then semailfrom = emailadmin
        If semailfromname <> "" And Not IsDBNull(semailfromname) Then
            myMessage.From = New System.Net.Mail.MailAddress(semailfrom, semailfromname)
        Else
            myMessage.From = New System.Net.Mail.MailAddress(semailfrom)
        End If
        ' The To and CC strings go straight to the address collections, so an invalid address
        ' throws here, outside the Try.
        myMessage.To.Add(semailto)
        If semailcc <> "" Then myMessage.CC.Add(semailcc)
        myMessage.Subject = semailsubject
        If semailreplyto <> "" Then myMessage.ReplyTo = New System.Net.Mail.MailAddress(semailreplyto, semailreplytoname)
        ' When this setting matches, the body text is rewritten and sent as HTML with one encoding
        ' for both subject and body, and the format argument is ignored.
        If getWebConfigSetting(StringTable.GetString(116404)) = StringTable.GetString(486) Then
            semailbody = Replace(semailbody, StringTable.GetString(6131), StringTable.GetString(20878))
            myMessage.Body = semailbody
            myMessage.IsBodyHtml = True
            myMessage.SubjectEncoding = System.Text.Encoding.GetEncoding(StringTable.GetString(116423))
            myMessage.BodyEncoding = System.Text.Encoding.GetEncoding(StringTable.GetString(116423))
        Else
            myMessage.Body = semailbody
            If LCase(semailformat) = StringTable.GetString(116434) Then myMessage.IsBodyHtml = True
        End If

        ' The attachment argument is a file path that the Attachment constructor opens.
        If semailattachment <> "" Then myMessage.Attachments.Add(New System.Net.Mail.Attachment(semailattachment))

        ' The server field may hold a port after a separator: for a 14-character value with the
        ' separator at position 10, the port becomes the last 4 characters and the server the
        ' first 9. Both fields are overwritten, so later calls reuse the split values.
        If InStr(emailserver, StringTable.GetString(9685)) > 0 Then
            emailport = Right(emailserver, Len(emailserver) - InStr(emailserver, StringTable.GetString(9685)))
            emailserver = Left(emailserver, InStr(emailserver, StringTable.GetString(9685)) - 1)
        Else
            If emailport = "" Then emailport = StringTable.GetString(116443)
        End If
        Dim smtpMail As New System.Net.Mail.SmtpClient
        ' CInt throws here if the port text is not numeric, before the Try.
        smtpMail.Port = CInt(emailport)
        smtpMail.Host = emailserver
        If emailssl = StringTable.GetString(486) Then smtpMail.EnableSsl = True
        smtpMail.UseDefaultCredentials = False
        If smtpauthen = StringTable.GetString(486) Then
            smtpMail.Credentials = New System.Net.NetworkCredential(smtpauthuser, smtpauthpass)
        End If
        ' formaterror records the sender and recipients first, then gets success or failure text
        ' appended.
        formaterror = StringTable.GetString(116448) & semailfrom & StringTable.GetString(116507) & semailto & StringTable.GetString(116522) & semailcc & StringTable.GetString(116529)

        Try
            emailerror = ""
            smtpMail.Send(myMessage)
            formaterror &= StringTable.GetString(116544)

        Catch ex As System.Exception
            formaterror &= StringTable.GetString(116615)
            formaterror &= StringTable.GetString(116668)
            emailerror = ex.Message & ""
            emailerror = Replace(emailerror, StringTable.GetString(116862), "")
            formaterror &= StringTable.GetString(116977) & emailerror & StringTable.GetString(20878)
        Finally
            ' Disposing the message also releases the attachment's file.
            myMessage.Dispose()
        End Try
        Sendemail_withreplyto = emailerror
    End Function

#End Region

End Class
End Namespace
