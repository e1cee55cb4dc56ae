''' <summary>
''' Explains how the command line config files are run.
''' </summary>
Public Class CommandLineHelpWindow

    Private Sub CloseBtn_Click(sender As Object, e As RoutedEventArgs) Handles CloseBtn.Click
        Close()
    End Sub

End Class
