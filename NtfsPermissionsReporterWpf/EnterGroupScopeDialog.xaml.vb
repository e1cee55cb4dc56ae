Imports Prinovan.NtfsPermissions
Imports System.Windows

''' <summary>
''' Interaction logic for EnterGroupScopeDialog.xaml
''' </summary>
Partial Public Class EnterGroupScopeDialog

    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        Me.DialogResult = False
    End Sub

    ''' <summary>
    ''' ConfigureFilterItemDialog reads the chosen FilterValue from Tag.
    ''' </summary>
    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
        'Return the selected value
        Me.Tag = Me.ValueBox.SelectedItem
        'Return true
        Me.DialogResult = True
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.ValueBox.ItemsSource = New List(Of FilterValue) From {
        New FilterValue() With {.RawValue = PermissionsReporter.GroupScopeOption.DomainLocal},
        New FilterValue() With {.RawValue = PermissionsReporter.GroupScopeOption.[Global]},
        New FilterValue() With {.RawValue = PermissionsReporter.GroupScopeOption.Universal},
        New FilterValue() With {.RawValue = PermissionsReporter.GroupScopeOption.BuiltIn}}
        ' Preselecting the first option means Tag is not left empty when OK is pressed.
        Me.ValueBox.SelectedIndex = 0
    End Sub
End Class
