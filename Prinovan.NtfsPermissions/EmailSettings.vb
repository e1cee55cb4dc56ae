Imports System.Net

Public Class EmailSettings

    ''' <summary>
    ''' The SMTP server
    ''' </summary>
    Property SmtpServer As String = String.Empty
    ''' <summary>
    ''' The subject of the email
    ''' </summary>
    Property Subject As String = String.Empty
    ''' <summary>
    ''' The port to use to send emails
    ''' </summary>
    Property Port As Integer = 25
    ''' <summary>
    ''' Whether to connect using SSL
    ''' </summary>
    Property UseEncryption As Boolean = false
    ''' <summary>
    ''' The credentials to authenticate with the SMTP server
    ''' </summary>
    Property Credentials As Net.NetworkCredential
    ''' <summary>
    ''' The address to send the email to
    ''' </summary>
    Property Recipient As String = String.Empty
    ''' <summary>
    ''' The email address the email will appear to come from
    ''' </summary>
    Property Sender As String = String.Empty

    ''' <summary>
    ''' Sends a test email with the Settings specified
    ''' </summary>
    ''' <param name="Settings">The settings to use to send the test email</param>
    ''' <exception cref="ArgumentException">Thrown if Settings is null</exception>
    Public Shared Sub SendTestEmail(Settings As EmailSettings)
        If (Settings Is Nothing) Then
            Throw New ArgumentException("Settings cannot be null", "Settings")
        End If

        Try
            Using Smtp As New Mail.SmtpClient(Settings.SmtpServer, Settings.Port)
                Smtp.EnableSsl = Settings.UseEncryption
                ' When Credentials is Nothing, no authentication is sent to the server.
                Smtp.Credentials = Settings.Credentials

                ' Empty or malformed Sender or Recipient makes MailMessage throw here, and that is
                ' reported the same way as a send failure.
                Smtp.Send(New Mail.MailMessage(Settings.Sender, Settings.Recipient, "NTFS Permissions Reporter Test", "This is a test email sent by Prinovan NTFS Permissions Reporter"))
            End Using
        Catch ex As Exception
            Dim ErrorMessage As String

            ErrorMessage = ex.Message.Trim

            If (Not ex.InnerException Is Nothing) Then
                ' Only one level is unwrapped: the inner message replaces the outer one, because
                ' the outer SmtpException text is often generic and the inner one names the actual
                ' cause.
                ErrorMessage = ex.InnerException.Message.Trim
            End If

            ' Callers only receive the message text, not the original exception.
            Throw New ApplicationException("Error sending email: " & ErrorMessage)
        End Try
    End Sub

End Class
