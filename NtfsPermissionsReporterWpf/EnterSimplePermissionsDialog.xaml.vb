' Offers the simple permission levels in a drop-down and returns the chosen one as a FilterValue.
' On load, ValueBox gets one SimplePermissionItem per level, from FullControl through Special, and
' the first is selected, so a choice exists from the start. OK casts the selected item and stores
' its Permission as RawValue in Tag. It then closes with DialogResult True.
Imports System.Windows
Imports Prinovan.NtfsPermissions

Public Class EnterSimplePermissionsDialog

  Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    Dim choices As New List(Of SimplePermissionItem) From {New SimplePermissionItem(PermissionsReporter.SimplePermission.FullControl),
                                                         New SimplePermissionItem(PermissionsReporter.SimplePermission.Modify),
                                                         New SimplePermissionItem(PermissionsReporter.SimplePermission.ReadAndExecute),
                                                         New SimplePermissionItem(PermissionsReporter.SimplePermission.ListDirectory),
                                                         New SimplePermissionItem(PermissionsReporter.SimplePermission.Read),
                                                         New SimplePermissionItem(PermissionsReporter.SimplePermission.Write),
                                                         New SimplePermissionItem(PermissionsReporter.SimplePermission.Special)}
    ValueBox.ItemsSource = choices
    ' Index 0 is FullControl, the first item in the list, so it is the preselected default.
    ValueBox.SelectedIndex = 0
  End Sub

  Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
    DialogResult = False
  End Sub

  Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
    Dim value As New FilterValue With {.RawValue = CType(ValueBox.SelectedItem, SimplePermissionItem).Permission}
    Tag = value
    DialogResult = True
  End Sub
End Class
