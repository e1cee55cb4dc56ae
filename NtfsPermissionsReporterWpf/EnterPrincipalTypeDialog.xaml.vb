' Lets the user pick a principal type with radio buttons and returns it as a FilterValue in Tag,
' with the type's name as RawValue. It closes with DialogResult True.
Imports System.Windows
Imports Prinovan.NtfsPermissions

Public Class EnterPrincipalTypeDialog

  Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
    DialogResult = False
  End Sub

  Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
    ' With no radio checked, no branch runs and the FilterValue is returned without a RawValue
    ' set.
    Dim value As New FilterValue
    If UserRadio.IsChecked.GetValueOrDefault Then
      value.RawValue = "User"
    ElseIf GroupRadio.IsChecked.GetValueOrDefault Then
      value.RawValue = "Group"
    ElseIf ComputerRadio.IsChecked.GetValueOrDefault Then
      value.RawValue = "Computer"
    ElseIf UnknownRadio.IsChecked.GetValueOrDefault Then
      value.RawValue = "Unknown"
    ElseIf OtherRadio.IsChecked.GetValueOrDefault Then
      value.RawValue = "Other"
    End If
    Tag = value
    DialogResult = True
  End Sub

End Class
