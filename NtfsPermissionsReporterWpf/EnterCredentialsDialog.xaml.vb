Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Interaction logic for EnterCredentialsDialog.xaml
''' </summary>
Public Class EnterCredentialsDialog
#Region "Properties"
    Public Property Username As String
    Public Property Password As String
    Public Property Description As String
#End Region

#Region "Event Handlers"
    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
        'Make sure a username is entered if the alternate radio is chcked
        If AltRadio.IsChecked Then
            ' Alternate credentials need both a username and a password.
            If String.IsNullOrWhiteSpace(UsernameCombo.Text) OrElse String.IsNullOrWhiteSpace(PassBox.Password) Then
                MessageBox.Show("Please enter a username and password or choose to use your current logon credentials", "No Username or Password Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If

            'Set username and password if username and password were specified, otherwise set to nothing
            If String.IsNullOrWhiteSpace(UsernameCombo.Text) Then
                Username = Nothing
                Password = Nothing
            Else
                Username = UsernameCombo.Text
                Password = PassBox.Password
            End If
        Else
            ' Nothing tells the caller to use the current logon. This also clears any Username or
            ' Password preset before the dialog opened.
            Username = Nothing
            Password = Nothing
        End If

        'Set DialogResult to true to close window instead of using Me.Close()
        DialogResult = True
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' An empty Description keeps the default prompt from the XAML.
        If Not String.IsNullOrEmpty(Description) Then
            DescriptionLbl.Text = Description
        End If

        ' Remembered usernames are only suggestions. The combo is editable, so any name can be
        ' typed.
        UsernameCombo.ItemsSource = Core.RememberedUsernames

        ' A preset Username switches to alternate credentials and fills them in. Focus goes to the
        ' password because the username is already known.
        If Not String.IsNullOrWhiteSpace(Username) Then
            AltRadio.IsChecked = True
            UsernameCombo.Text = Username

            If Not String.IsNullOrWhiteSpace(Password) Then
                PassBox.Password = Password
            End If

            PassBox.Focus()
        End If
    End Sub

    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        'Set DialogResult to false to close window
        DialogResult = False
    End Sub
#End Region
End Class
