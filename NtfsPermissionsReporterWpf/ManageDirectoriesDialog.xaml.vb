' Code-behind for a modal dialog that edits a list of checkable directory entries, which the
' window binds to its listbox when it loads. The buttons check or uncheck every entry, remove the
' highlighted entries or, after confirmation, all of them, and add paths chosen in
' AddFolderDialog. Double-clicking an entry toggles its check. OK and Cancel only set
' DialogResult, so the caller reads the edited collection afterwards.
Imports System.Windows
Imports Prinovan.NtfsPermissions

Public Class ManageDirectoriesDialog

    ''' <summary>
    ''' Each entry has a check, which marks it for use, and a separate listbox highlight, which the
    ''' Remove button acts on.
    ''' </summary>
    Public Property Directories As New SortableObservableCollection(Of CheckableItem)

    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        ' Setting DialogResult closes a window opened with ShowDialog, and that call returns this
        ' value.
        Me.DialogResult = False
    End Sub

    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
        Me.DialogResult = True
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' This binding is made once, so the property must be filled or replaced before the window
        ' loads.
        TargetDirectoriesListbox.ItemsSource = Directories
    End Sub

    Private Sub SelectAllBtn_Click(sender As Object, e As RoutedEventArgs) Handles SelectAllBtn.Click
        For Each item In Directories
            item.Checked = True
        Next
    End Sub

    Private Sub DeselectAllBtn_Click(sender As Object, e As RoutedEventArgs) Handles DeselectAllBtn.Click
        For Each item In Directories
            item.Checked = False
        Next
    End Sub

    Private Sub RemoveAllBtn_Click(sender As Object, e As RoutedEventArgs) Handles RemoveAllBtn.Click
        If MessageBox.Show("Are you sure you want to remove all available target directories?", "Remove All", MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.Yes Then
            Directories.Clear()
        End If
    End Sub

    Private Sub RemoveBtn_Click(sender As Object, e As RoutedEventArgs) Handles RemoveBtn.Click
        If TargetDirectoriesListbox.SelectedItems.Count > 0 Then
            ' Removing an item from the bound collection also drops it from SelectedItems, so the
            ' loop counts down. With three selected, it removes indexes 2, 1 and 0, and the
            ' remaining indexes stay valid.
            For i = TargetDirectoriesListbox.SelectedItems.Count - 1 To 0 Step -1
                Directories.Remove(DirectCast(TargetDirectoriesListbox.SelectedItems(i), CheckableItem))
            Next
        Else
            MessageBox.Show("No directory selected. Please select the directory you would like to remove by clicking on the directory path to highlight it (not by checking the checkbox next to it)", "No Directory Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End If
    End Sub

    Private Sub AddBtn_Click(sender As Object, e As RoutedEventArgs) Handles AddBtn.Click
        Dim addDialog As New AddFolderDialog
        ' ShowDialog returns a nullable Boolean, so False or Nothing both skip the additions.
        If addDialog.ShowDialog = True Then
            For Each selection In addDialog.SelectedPaths
                ' New entries start checked, so they are used at once.
                Dim newFolder As New CheckableItem With {.Checked = True, .DisplayText = selection}
                ' A path already in this dialog's list is reported and skipped; the remaining
                ' selected paths are still processed.
                If Directories.Contains(newFolder) Then
                    MessageBox.Show("The specified directory (" & selection & ") has already been added to the list of target directories. To use it in the current report, check the checkbox next to that directory", "Directory Already Added", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Else
                    Directories.Add(newFolder)
                End If
            Next
        End If
    End Sub

    Private Sub TargetDirectoriesListbox_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
        Dim selectedDirectory = TryCast(TargetDirectoriesListbox.SelectedItem, CheckableItem)
        ' Double-clicks on the scrollbar come from ScrollChrome and are ignored, so they don't
        ' toggle the highlighted entry.
        If selectedDirectory IsNot Nothing AndAlso e.OriginalSource.GetType IsNot GetType(Microsoft.Windows.Themes.ScrollChrome) Then
            selectedDirectory.Checked = Not selectedDirectory.Checked
        End If
    End Sub

End Class
