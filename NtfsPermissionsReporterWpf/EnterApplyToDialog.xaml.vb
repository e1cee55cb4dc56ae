' Lets the user pick one ApplyToOption from a combo box and hands the choice back through Tag. On
' load, the combo box gets seven FilterValue items and the first is selected. OK copies the
' selected item into Tag and sets DialogResult to True, and Cancel sets DialogResult to False.
Imports Prinovan.NtfsPermissions
Imports System.Windows

''' <summary>
''' Interaction logic for EnterApplyToDialog.xaml
''' </summary>
Public Class EnterApplyToDialog
    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        ' Setting DialogResult closes the modal window and makes ShowDialog return False, and Tag
        ' is left unset.
        Me.DialogResult = False
    End Sub

    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
        ' Tag receives the whole FilterValue, so the IsApplyTo flag travels with the ApplyToOption
        ' held in RawValue.
        Me.Tag = ValueBox.SelectedItem
        Me.DialogResult = True
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'Set combo's options
        Dim ComboValues As New List(Of FilterValue)
        ' Every item is marked IsApplyTo so the FilterValue knows its RawValue is an
        ' ApplyToOption.
        ComboValues.Add(New FilterValue With {.Options = FilterValue.ValueOption.IsApplyTo, .RawValue = PermissionsReporter.ApplyToOption.SubFoldersAndFilesOnly})
        ComboValues.Add(New FilterValue With {.Options = FilterValue.ValueOption.IsApplyTo, .RawValue = PermissionsReporter.ApplyToOption.FilesOnly})
        ComboValues.Add(New FilterValue With {.Options = FilterValue.ValueOption.IsApplyTo, .RawValue = PermissionsReporter.ApplyToOption.ThisFolderSubFoldersAndFiles})
        ComboValues.Add(New FilterValue With {.Options = FilterValue.ValueOption.IsApplyTo, .RawValue = PermissionsReporter.ApplyToOption.ThisFolderAndFiles})
        ComboValues.Add(New FilterValue With {.Options = FilterValue.ValueOption.IsApplyTo, .RawValue = PermissionsReporter.ApplyToOption.ThisFolderAndSubFolders})
        ComboValues.Add(New FilterValue With {.Options = FilterValue.ValueOption.IsApplyTo, .RawValue = PermissionsReporter.ApplyToOption.ThisFolderOnly})
        ComboValues.Add(New FilterValue With {.Options = FilterValue.ValueOption.IsApplyTo, .RawValue = PermissionsReporter.ApplyToOption.SubFoldersOnly})

        Me.ValueBox.ItemsSource = ComboValues
        ' This line must follow the ItemsSource assignment, because index 0 exists only once the
        ' items are bound; here it selects SubFoldersAndFilesOnly, the first item added.
        Me.ValueBox.SelectedIndex = 0
    End Sub
End Class
