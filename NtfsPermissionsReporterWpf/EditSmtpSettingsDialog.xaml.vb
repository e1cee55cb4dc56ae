' Lets the user view, test and edit SMTP settings. The caller may set Settings before showing the
' dialog, and on load its values fill the boxes. Test and OK both run ValidSettings first. Test
' copies the box values into the shared Core email fields and opens SendingEmailWindow. OK builds
' a new SmtpSettings, replaces Settings with it, mirrors it into SettingsEditor and closes with
' DialogResult True.
Imports Prinovan.NtfsPermissions
Imports NtfsStandardLibrary

''' <summary>
''' Interaction logic for EditSmtpSettingsDialog.xaml
''' </summary>
Public Class EditSmtpSettingsDialog

  ''' <summary>
  ''' Input on load and output after OK; OK replaces this object rather than changing the one passed
  ''' in.
  ''' </summary>
  Public Property Settings As SmtpSettings

  Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    ' Any failure while filling the boxes is shown as a warning, and the dialog stays open with
    ' whatever was filled so far.
    Try
      If Settings IsNot Nothing Then
        SmtpServerBox.Text = Settings.Server
        SmtpPortBox.Text = Settings.Port
        ' A port of 0 is treated as unset, so the box shows 25 instead.
        If Settings.Port = 0 Then SmtpPortBox.Text = 25
        SmtpFromAddressBox.Text = Settings.Sender
        SmtpUseEncryptionChk.IsChecked = Settings.UseSsl
        SmtpUsernameBox.Text = Settings.Username
        SmtpPasswordBox.Password = Settings.Password
      End If
    Catch ex As Exception
      MessageBox.Show("Error loading settings: " & ex.Message, "Error Loading Settings", MessageBoxButton.OK, MessageBoxImage.Warning)
    End Try
  End Sub

  ''' <summary>
  ''' Shows a warning for the first failing field and returns False, so the user fixes one problem
  ''' at a time.
  ''' </summary>
  Private Function ValidSettings() As Boolean
    If String.IsNullOrEmpty(SmtpServerBox.Text) Then
      MessageBox.Show("Please specify an SMTP server", "No Server Specified", MessageBoxButton.OK, MessageBoxImage.Warning)
      Return False
    End If
    ' Port must be non-empty and numeric, because OK and Test assign the box text straight to
    ' Port.
    If String.IsNullOrEmpty(SmtpPortBox.Text) OrElse Not IsNumeric(SmtpPortBox.Text) Then
      MessageBox.Show("Please specify a valid TCP port", "Invalid Port Specified", MessageBoxButton.OK, MessageBoxImage.Warning)
      Return False
    End If
    ' Containing an "@" is the only address check made here.
    If String.IsNullOrEmpty(SmtpFromAddressBox.Text) OrElse Not SmtpFromAddressBox.Text.Contains("@") Then
      MessageBox.Show("Please specify a valid email address that emails should be sent from", "No Sender Specified", MessageBoxButton.OK, MessageBoxImage.Warning)
      Return False
    End If
    'ok!
    Return True
  End Function

  Private Sub TestBtn_Click(sender As Object, e As RoutedEventArgs) Handles TestBtn.Click
    Try
      If Not ValidSettings() Then Return
      ' The recipient box is checked only for the test email, since saved settings store no
      ' recipient.
      If String.IsNullOrEmpty(TestRecipientBox.Text) Then
        MessageBox.Show("Please enter a valid email address for the test email to be sent to", "No Recipient Email Address Specified", MessageBoxButton.OK, MessageBoxImage.Warning)
        Return
      End If
      ' Reads the boxes rather than Settings, so unsaved edits can be tried. The test email goes
      ' through Core.SendEmail, as a report's email does; SendingEmailWindow sends it and shows
      ' whether the server accepted it (accepted, not delivered).
      ' Credentials are sent only when a username is given. Otherwise the client's own default
      ' credential behaviour applies.
      Core.EmailToSend = New SmtpSettings With {.Server = SmtpServerBox.Text, .Port = SmtpPortBox.Text, .UseSsl = SmtpUseEncryptionChk.IsChecked.Value,
        .Username = SmtpUsernameBox.Text, .EncryptedPassword = Crypto.EncryptString(SmtpPasswordBox.Password),
        .Sender = SmtpFromAddressBox.Text, .Recipient = TestRecipientBox.Text, .Subject = "NTFS Permissions Reporter Test Email"}
      ' Core holds the email as shared state, so the body and attachment are set before the window
      ' opens.
      Core.EmailBody = "This is a test email from NTFS Permissions Reporter that has been sent by " & Environment.UserName
      ' The attachment is cleared so that no path set for an earlier email goes out with the test.
      Core.EmailAttachmentPath = Nothing
      Dim SendingWindow As New SendingEmailWindow With {.Owner = Me}
      SendingWindow.ShowDialog()
    Catch ex As Exception
      ' When there is an inner exception, its message is shown instead of the wrapper's.
      If ex.InnerException Is Nothing Then
        MessageBox.Show("Error sending test email: " & ex.Message, "Error Sending Test Email", MessageBoxButton.OK, MessageBoxImage.Warning)
      Else
        MessageBox.Show("Error sending test email: " & ex.InnerException.Message, "Error Sending Test Email", MessageBoxButton.OK, MessageBoxImage.Warning)
      End If
    End Try
  End Sub

  Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
    ' Closes the dialog with Settings left as it was.
    DialogResult = False
  End Sub

  Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
    Try
      If Not ValidSettings() Then Return
      Dim freshSettings As New SmtpSettings
      freshSettings.Server = SmtpServerBox.Text
      freshSettings.Port = SmtpPortBox.Text
      freshSettings.Sender = SmtpFromAddressBox.Text
      freshSettings.Username = SmtpUsernameBox.Text
      ' The password is kept only in encrypted form.
      freshSettings.EncryptedPassword = Crypto.EncryptString(SmtpPasswordBox.Password)
      freshSettings.UseSsl = SmtpUseEncryptionChk.IsChecked.Value
      Settings = freshSettings
      'update the (hidden) settings editor for backwards-compatibility
      Try
        SettingsEditor.SmtpFromAddress = freshSettings.Sender
        SettingsEditor.SmtpServer = freshSettings.Server
        SettingsEditor.SmtpPort = freshSettings.Port
        SettingsEditor.SmtpUseSsl = freshSettings.UseSsl
        SettingsEditor.SmtpUser = freshSettings.Username
        ' The plain password is cleared and only the encrypted copy is stored.
        SettingsEditor.SmtpPass = String.Empty
        SettingsEditor.SmtpPassEnc = freshSettings.EncryptedPassword
      Catch ex As Exception
      End Try
      ' Setting DialogResult closes the window, and ShowDialog then returns True to the caller.
      DialogResult = True
    Catch ex As Exception
      MessageBox.Show("Error preparing settings to be saved: " & ex.Message, "Error Building Settings", MessageBoxButton.OK, MessageBoxImage.Error)
    End Try
  End Sub

End Class
