Imports System.Globalization
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Web.Hosting

''' <summary>
''' General helpers of the site: log file, dates, client address, HMAC, startup scripts, mail.
''' </summary>
Public Class GenFunction

    ''' <summary>
    ''' Appends the message and the exception to ~/App_Data/log.txt (the temp folder outside a web site). Never throws,
    ''' as callers log from their Catch blocks.
    ''' </summary>
    Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, ByVal arg3 As String, ByVal arg4 As String)
        Try
            Dim folder As String = Path.GetTempPath()
            If HostingEnvironment.IsHosted Then folder = HostingEnvironment.MapPath("~/App_Data")
            Directory.CreateDirectory(folder)
            File.AppendAllText(Path.Combine(folder, "log.txt"), Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & message & " " & arg3 & " " & arg4 & Environment.NewLine &
                               If(ex Is Nothing, "", ex.ToString & Environment.NewLine))
        Catch
        End Try
    End Sub

    ''' <summary>The address of the client of the current request, "" outside a request.</summary>
    Public Function GetClientIPAddress() As String
        If HttpContext.Current Is Nothing Then Return ""
        Return HttpContext.Current.Request.UserHostAddress
    End Function

    ''' <summary>The date (a Date or text holding one) in the format, e.g. "dd/MM/yyyy hh:mm tt"; "" for Nothing, DBNull or no date.</summary>
    Public Function GetDateString(ByVal value As Object, ByVal format As String) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Dim d As Date
        If TypeOf value Is Date Then
            d = CDate(value)
        ElseIf Not Date.TryParse(value.ToString, d) Then
            Return ""
        End If
        Return d.ToString(format, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>HMAC-SHA256 of the message with the key (both UTF-8): lower-case hex when asHex is True, else Base64.</summary>
    Public Function GetHMACSHA256(ByVal message As String, ByVal key As String, ByVal asHex As Boolean) As String
        Using hmac As New HMACSHA256(Encoding.UTF8.GetBytes(key))
            Dim hash As Byte() = hmac.ComputeHash(Encoding.UTF8.GetBytes(message))
            If asHex Then Return String.Concat(hash.Select(Function(b) b.ToString("x2")))
            Return Convert.ToBase64String(hash)
        End Using
    End Function

    ''' <summary>Registers the script to run when the page loads in the browser.</summary>
    Public Sub RunScript(ByVal page As Page, ByVal script As String, ByVal addScriptTags As Boolean)
        page.ClientScript.RegisterStartupScript(page.GetType(), Guid.NewGuid.ToString, script, addScriptTags)
    End Sub

    ''' <summary>
    ''' Sends the mail with the stream (read from its start) as attachment, through the SMTP settings of the config
    ''' (system.net/mailSettings, whose "from" is the sender). Addresses may be comma lists; cc and bcc may be "".
    ''' False, after logging, when sending fails.
    ''' </summary>
    Public Function SendAttachedMail(ByVal toAddress As String, ByVal subject As String, ByVal body As String, ByVal cc As String, ByVal bcc As String, ByVal isBodyHtml As Boolean, ByVal attachment As Stream, ByVal attachmentName As String) As Boolean
        Try
            Using mail As New MailMessage()
                Dim smtpSection = CType(System.Configuration.ConfigurationManager.GetSection("system.net/mailSettings/smtp"), System.Net.Configuration.SmtpSection)
                If smtpSection IsNot Nothing AndAlso Not String.IsNullOrEmpty(smtpSection.From) Then mail.From = New MailAddress(smtpSection.From)
                mail.To.Add(toAddress)
                If Not String.IsNullOrEmpty(cc) Then mail.CC.Add(cc)
                If Not String.IsNullOrEmpty(bcc) Then mail.Bcc.Add(bcc)
                mail.Subject = subject
                mail.Body = body
                mail.IsBodyHtml = isBodyHtml
                mail.BodyEncoding = Encoding.UTF8
                If attachment IsNot Nothing Then
                    If attachment.CanSeek Then attachment.Position = 0
                    mail.Attachments.Add(New Attachment(attachment, attachmentName))
                End If
                Using client As New SmtpClient()
                    ' Mono's SmtpClient reads host and port from the config but not a pickup directory.
                    If smtpSection IsNot Nothing AndAlso smtpSection.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory Then
                        client.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
                        client.PickupDirectoryLocation = HostingEnvironment.MapPath(smtpSection.SpecifiedPickupDirectory.PickupDirectoryLocation)
                        Directory.CreateDirectory(client.PickupDirectoryLocation)
                    End If
                    client.Send(mail)
                End Using
            End Using
            Return True
        Catch ex As Exception
            AddToLogFile("GenFunction.SendAttachedMail: " & ex.Message, ex, "", "")
            Return False
        End Try
    End Function

End Class
