' Lets the user pick one advanced permission from a list. On OK, the chosen item is wrapped in a
' FilterValue, stored in Tag, and the dialog closes with True. The caller reads Tag afterwards.
Imports Prinovan.NtfsPermissions

''' <summary>
''' Interaction logic for EnterAdvancedPermissionDialog.xaml
''' </summary>
Public Class EnterAdvancedPermissionDialog

  ''' <summary>
  ''' The list is fetched once, when the dialog is constructed.
  ''' </summary>
  Private _Permissions As List(Of AdvancedPermission) = PermissionsReporter.GetAdvancedPermissions()

  Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    ValueBox.ItemsSource = _Permissions
  End Sub

  Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
    DialogResult = False
  End Sub

  Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
    If ValueBox.SelectedItem Is Nothing Then
      MessageBox.Show("Please select a value from the permissions list", "No Value Selected", MessageBoxButton.OK, MessageBoxImage.Warning)
      Return
    End If
    ' The selected item is stored unchanged as RawValue; callers get the result from Tag.
    Tag = New FilterValue With {.RawValue = ValueBox.SelectedItem}
    DialogResult = True
  End Sub

End Class
