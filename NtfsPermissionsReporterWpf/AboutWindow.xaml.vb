''' <summary>
''' Shows the program's version and edition and how to reach the developer.
''' </summary>
Public Class AboutWindow

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        VersionLbl.Text = "Version " & My.Application.Info.Version.ToString
        EditionLbl.Text = If(Activation.IsFreeEdition, "Free Edition", "Standard Edition")
    End Sub

    Private Sub CloseBtn_Click(sender As Object, e As RoutedEventArgs) Handles CloseBtn.Click
        Close()
    End Sub

End Class
