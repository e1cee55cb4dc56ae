' Builds an ExcludedDirectory from either a full path or a bare directory name, chosen by two
' radio buttons. The result is handed back through SelectedDirectory when OK closes the window
' with DialogResult True. Browse fills only the path box, using a Windows Forms folder picker. The
' radio handlers clear the other option once the window has loaded.
Imports Prinovan.NtfsPermissions
Imports System.Windows

Public Class AddExcludedDirectoryDialog

  Public Property SelectedDirectory As ExcludedDirectory

  Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
    Me.DialogResult = False
  End Sub

  Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click

    ' AndAlso binds tighter than OrElse, so only the box of the checked option is validated. If
    ' neither radio is checked, no check applies and the name branch below is taken.
    If FullPathRadio.IsChecked = True AndAlso String.IsNullOrWhiteSpace(DirectoryPathBox.Text) OrElse
       NameRadio.IsChecked = True AndAlso String.IsNullOrWhiteSpace(DirectoryNameBox.Text) Then
      MessageBox.Show("Please enter a directory path or name", "No Directory Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
    Else
      ' This is created only on valid input, so SelectedDirectory stays Nothing after Cancel.
      SelectedDirectory = New ExcludedDirectory

      If FullPathRadio.IsChecked = True Then
        SelectedDirectory.Type = ExcludedDirectory.ExcludedDirectoryType.Path
        SelectedDirectory.Path = DirectoryPathBox.Text
      Else
        SelectedDirectory.Type = ExcludedDirectory.ExcludedDirectoryType.DirectoryName
        ' In name mode, the Path property holds the bare directory name rather than a path.
        SelectedDirectory.Path = DirectoryNameBox.Text
      End If

      Me.DialogResult = True
    End If

  End Sub

  Private Sub BrowseBtn_Click(sender As Object, e As RoutedEventArgs) Handles BrowseBtn.Click
    Using dialog As New System.Windows.Forms.FolderBrowserDialog()
      dialog.Description = "Select the directory you want to exclude"
      dialog.ShowNewFolderButton = False
      ' Cancelling the picker leaves the path box unchanged.
      If dialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then
        DirectoryPathBox.Text = dialog.SelectedPath
      End If
    End Using
  End Sub

  Private Sub FullPathRadio_Checked(sender As Object, e As RoutedEventArgs) Handles FullPathRadio.Checked
    ' Checked can fire while the window is still being built from XAML. This guard leaves the
    ' initial states alone and mirrors only later changes.
    If Me.IsLoaded Then
      NameRadio.IsChecked = False
    End If
  End Sub

  Private Sub NameRadio_Checked(sender As Object, e As RoutedEventArgs) Handles NameRadio.Checked
    If Me.IsLoaded Then
      FullPathRadio.IsChecked = False
    End If
  End Sub

End Class
