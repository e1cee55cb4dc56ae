''' <summary>
''' Asks for a product key. DialogResult is True only when Activation accepts the key.
''' </summary>
Public Class ActivationWindow

    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
        If String.IsNullOrWhiteSpace(ProductKeyBox.Text) Then
            MessageBox.Show("Please enter your product key", "No Product Key", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        ElseIf Activation.Activate(ProductKeyBox.Text.Trim) Then
            DialogResult = True
        Else
            MessageBox.Show("This product key could not be activated", "Activation Failed", MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        DialogResult = False
    End Sub

End Class
