' Sends an email on a background thread started when the window loads, and blocks every close
' attempt until sending ends. The worker then marshals the outcome to the UI thread, which unlocks
' closing and shows success or the error text.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Media.Imaging

Public Class SendingEmailWindow

    ''' <summary>
    ''' Stays False until SendEmailFinished runs, so the Closing handler cancels each close attempt
    ''' before then.
    ''' </summary>
    Private _AllowClose As Boolean = False

    Private Sub SendEmail()
        Dim ErrorMessage = String.Empty
        Try
            Core.SendEmail()
            ' Exit Sub still runs the Finally block, so success reaches SendEmailFinished with an
            ' empty message.
            Exit Sub
        Catch ex As Exception
            ErrorMessage = ex.Message
            If ex.InnerException IsNot Nothing Then
                ErrorMessage &= vbCrLf & ex.InnerException.Message
            End If
        Finally
            SendEmailFinished(ErrorMessage)
        End Try
    End Sub

    Private Sub SendEmailFinished(ErrorMessage As String)
        ' Runs on the worker thread first, so it re-invokes itself synchronously on the UI thread
        ' before touching controls.
        If Not Me.Dispatcher.CheckAccess Then Me.Dispatcher.Invoke(New Action(Of String)(AddressOf SendEmailFinished), New Object() {ErrorMessage}) : Exit Sub
        If Not IsLoaded Then Exit Sub
        _AllowClose = True
        Me.ProgBar.IsIndeterminate = False
        Me.CancelBtn.IsEnabled = True
        ' An empty message means the send succeeded.
        If String.IsNullOrEmpty(ErrorMessage) Then
            Me.StatusImg.Source = New BitmapImage(New Uri("\..\Images\ok_16.png", UriKind.Relative))
            Me.StatusLbl.Text = "Email submitted to SMTP server successfully"
        Else
            Me.StatusLbl.Text = "Error sending email"
            Me.StatusImg.Source = New BitmapImage(New Uri("\..\Images\close_b_16.png", UriKind.Relative))
            MessageBox.Show("The email could not be sent due to the following error: " & ErrorMessage, "Failed To Send Email", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End If
    End Sub

    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        Close()
    End Sub

    Private Sub SendingEmailWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If Not _AllowClose Then
            MessageBox.Show("Please wait for the email to finish sending before closing this window", "Please Wait", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            e.Cancel = True
        End If
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim worker As New Thread(AddressOf SendEmail)
        ' As a background thread it does not keep the process alive on exit.
        worker.IsBackground = True
        worker.Name = "SEND_EMAIL_THREAD"
        worker.Start()

    End Sub
End Class
