' Asks for a true or false filter value through two radio buttons and returns it as a FilterValue
' in Tag. OK will not close the window until one radio button is checked.
Imports Prinovan.NtfsPermissions
Imports System.Windows

''' <summary>
''' Interaction logic for EnterBooleanDialog.xaml
''' </summary>
Public Class EnterBooleanDialog
    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        Me.DialogResult = False
    End Sub

    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
        ' IsChecked is a nullable Boolean, so each test is True only when that radio button is
        ' definitely unchecked.
        If (Me.TrueRadio.IsChecked = False) AndAlso (Me.FalseRadio.IsChecked = False) Then
            MessageBox.Show("Please select a value before proceeding", "No Value Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        Dim Value As New FilterValue
        Value.RawValue = TrueRadio.IsChecked
        ' IsAllowOrDeny is set only when the label reads exactly "Allow"; otherwise Options keeps
        ' its default.
        If TrueRadioLbl.Text = "Allow" Then
            Value.Options = FilterValue.ValueOption.IsAllowOrDeny
        End If
        Me.Tag = Value

        DialogResult = True
    End Sub
End Class
