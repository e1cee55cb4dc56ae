' Lists the titles of windows passed in through WindowList and lets the user cancel or confirm
' closing them, returning the choice as DialogResult. WindowList must be set before the window
' loads, when titles are copied into a bound string list.
Imports System.Windows
Imports Prinovan.NtfsPermissions
Imports Prinovan.WindowsApi

Public Class WindowsStillOpenDialog

  Private _WindowListBoxSource As New List(Of String) ' To circumventmouse click selection problems
  Public Property WindowList As List(Of NativeWindow)

  Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
    Me.DialogResult = False
  End Sub

  Private Sub CloseAllBtn_Click(sender As Object, e As RoutedEventArgs) Handles CloseAllBtn.Click
    If Me.NoFuturePromptChk.IsChecked.GetValueOrDefault Then
      Try
        ' If saving this setting fails, the error is only logged and the dialog still returns
        ' True.
        SettingsEditor.DoNotCheckOpenWindowsOnClose = True
      Catch ex As Exception
        Log.WriteDebugEntry("Error setting registry value for DoNotCheckOpenWindowsOnClose: " & ex.Message)
      End Try

    End If
    Me.DialogResult = True
  End Sub

  Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    ' For some reason, assigning the WindowList directly to the ItemsSource doesn't work
    Try
      ' A WindowList of Nothing throws here, and the catch shows it as an error message.
      For Each Window In WindowList
        ' Blank titles get a placeholder so each window still has a readable row.
        _WindowListBoxSource.Add(IIf(String.IsNullOrWhiteSpace(Window.Title), "<Unable to get window title>", Window.Title))
      Next

      WindowListBox.ItemsSource = _WindowListBoxSource
    Catch ex As Exception
      MessageBox.Show("Error loading window list: " & ex.Message, "Error Loading Window List", MessageBoxButton.OK, MessageBoxImage.Error)
    End Try
  End Sub

End Class
