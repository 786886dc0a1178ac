Imports System.Net.Mail
Imports System.Web.Configuration

Namespace Services
''' <summary>
''' Send a feedback mail
''' </summary>
Public NotInheritable Class MailService

  ''' <summary>
  ''' Send an email to admin as a feedback for clouds
  ''' </summary>
  ''' <param name="user">Email address of the customer</param>
  ''' <param name="subject">The Subject of the email</param>
  ''' <param name="message">The message (Multiline supported)</param>
  ''' <param name="isBad">The flag if the feedback is bad or good</param>
  ''' <returns>True if successful</returns>
  Public Shared Function SendFeedback(user As String, subject As String, message As String, Optional isBad As Boolean = False)

    ' A subject of "Login" with isBad True becomes "GALVENO-Archive Feedback (Bad) - Login".
    subject = String.Format("GALVENO-Archive Feedback ({0}) - {1}", If(isBad, "Bad", "Good"), subject)
    Dim s As String = message

    s += vbCrLf & vbCrLf
    ' The customer address goes at the end of the plain-text body, after a blank line.
    s += "Email: " & user & vbCrLf

    ' The recipient comes from the FeedbackEmail app setting.
    Return Send(WebConfigurationManager.AppSettings("FeedbackEmail"), subject, s, False)
  End Function

  Private Shared Function Send(address As String, subject As String, body As String, isBodyHtml As Boolean) As Boolean
    Dim result As Boolean = False

    Try
      Using mail = New MailMessage()
      mail.[To].Add(address)
      mail.IsBodyHtml = isBodyHtml
      mail.Subject = subject
      mail.Body = body

      ' With no arguments, SmtpClient takes its host, port and sender from the mail settings in
      ' the configuration file.
      Using smtpClient = New SmtpClient()
        ' Mono's SmtpClient takes the host and sender from the mail settings but not the delivery
        ' method and pickup folder: those are taken over here.
        Dim settings = CType(WebConfigurationManager.GetSection("system.net/mailSettings/smtp"), System.Net.Configuration.SmtpSection)
        If settings IsNot Nothing AndAlso settings.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory Then
          smtpClient.DeliveryMethod = settings.DeliveryMethod
          smtpClient.PickupDirectoryLocation = settings.SpecifiedPickupDirectory.PickupDirectoryLocation
        End If
        smtpClient.Send(mail)
      End Using
      End Using

      ' Reached only if Send did not throw. Any failure leaves False and keeps no details.
      result = True
    Catch ex As Exception
    End Try

    Return result
  End Function
End Class
End Namespace
