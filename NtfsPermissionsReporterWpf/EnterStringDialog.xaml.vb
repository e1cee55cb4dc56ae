' Modal WPF dialog that collects one non-blank string, puts it in a FilterValue on the window's
' Tag, and closes with DialogResult True; Cancel closes with False.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class EnterStringDialog
    Sub New()
        InitializeComponent()
    End Sub


    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        DialogResult = False
    End Sub

    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
        ' Empty or whitespace-only text only shows a warning, and the dialog stays open because
        ' DialogResult is left unset.
        If String.IsNullOrWhiteSpace(ValueBox.Text) Then
            System.Windows.MessageBox.Show("Please enter a value before proceeding", "No Value Entered", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
        Else
            ' Callers read the entered value from Tag after ShowDialog returns True.
            Me.Tag = New Prinovan.NtfsPermissions.FilterValue With {.RawValue = ValueBox.Text}
            DialogResult = True
        End If
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ValueBox.Focus()
    End Sub
End Class
