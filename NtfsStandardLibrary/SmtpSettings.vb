' Stores SMTP connection details and message addressing, serialised to XML with only the encrypted
' form of the password. Password is derived on each read by decrypting EncryptedPassword.
' ValidSettings checks the minimum fields. SendTestEmail builds a client from these settings,
' sends a fixed test message and rethrows any failure as an ApplicationException.
Imports System.Net
Imports System.Net.Mail
Imports System.Xml.Serialization
Imports Prinovan.NtfsPermissions

Public Class SmtpSettings

    Public Property Server As String

    ''' <summary>
    ''' Defaults to 25, the standard SMTP port, when a file omits it.
    ''' </summary>
    Public Property Port As Integer = 25

    Public Property UseSsl As Boolean

    Public Property Username As String

    ''' <summary>
    ''' XmlIgnore keeps the plaintext out of the saved file; only EncryptedPassword is written.
    ''' </summary>
    <XmlIgnore()>
    Public ReadOnly Property Password As String
        Get
            Return Crypto.DecryptString(EncryptedPassword)
        End Get
    End Property

    Public Property EncryptedPassword As String

    Public Property Recipient As String

    Public Property Sender As String

    Public Property Subject As String

    Public Function ValidSettings() As Boolean
        ' Only the server, a nonzero port and the sender are required here; the recipient and
        ' credentials are not checked.
        If String.IsNullOrEmpty(Server) OrElse
            Port = 0 OrElse
            String.IsNullOrEmpty(Sender) Then
            Return False
        End If
        Return True
    End Function

    Public Sub SendTestEmail()
        SendTestEmail(Me)
    End Sub

    Public Shared Sub SendTestEmail(Settings As SmtpSettings)

        If Settings Is Nothing Then
            Throw New ArgumentException("SMTP settings cannot be null", NameOf(Settings))
        End If

        Try
            Using SmtpClient As New SmtpClient(Settings.Server, Settings.Port)
                SmtpClient.EnableSsl = Settings.UseSsl

                ' Credentials are attached only when a username is given; otherwise the client
                ' sends without them.
                If Not String.IsNullOrEmpty(Settings.Username) Then
                    SmtpClient.Credentials = New NetworkCredential(Settings.Username, Settings.Password)
                End If

                SmtpClient.Send(New MailMessage(Settings.Sender,
                                                Settings.Recipient,
                                                "NTFS Permissions Reporter Test",
                                                "This is a test email sent by Fabrikam NTFS Permissions Reporter"))

            End Using
        Catch ex As Exception
            Dim FriendlyError As String = ex.Message.Trim
            ' When an inner exception exists, its message replaces the outer one in the rethrown
            ' error text.
            If ex.InnerException IsNot Nothing Then
                FriendlyError = ex.InnerException.Message.Trim
            End If
            Throw New ApplicationException("Error sending email: " & FriendlyError)
        End Try

    End Sub

End Class
