' A modal dialog edits scan exclusion settings: a list of excluded directories, an optional level
' limit, and flags for system and reparse entries. The caller sets the public properties before
' showing it. On load, Window_Loaded copies them into the controls and into a working list, and
' the add, remove and import buttons edit only that list. Only OK writes results back: it replaces
' ExcludedDirectories with the working list and sets DialogResult to True. Cancel leaves the
' properties as the caller set them. Adds go through AddToList, which refuses items already in the
' list.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports Prinovan.NtfsPermissions

Public Class EditExcludedDirectoriesDialog

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Starts as an empty collection, so the loop in Window_Loaded has items to copy only if the
    ''' caller assigns its own collection.
    ''' </summary>
    Public Property ExcludedDirectories As ObservableCollection(Of ExcludedDirectory) = New ObservableCollection(Of ExcludedDirectory)

    Public Property LimitLevels As Integer?

    Public Property ExcludeSystem As Boolean

    Public Property ExcludeReparse As Boolean


    ''' <summary>
    ''' Used to obtain the final list of excluded directories
    ''' </summary>
    Private TempExcludedDirectories As New ObservableCollection(Of ExcludedDirectory)

    ''' <summary>
    ''' Holds a copy of LimitLevels taken at load and is read only to fill the level controls.
    ''' </summary>
    Private TempLimitlevels As Integer?

    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        Me.DialogResult = False
    End Sub

    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
        If LimitLevelsChk.IsChecked Then
            ' IsNumeric also accepts decimals, so "3.7" passes this check and CInt below rounds it
            ' to 4.
            If String.IsNullOrWhiteSpace(LevelsNumberBox.Text) OrElse Not IsNumeric(LevelsNumberBox.Text) Then
                MessageBox.Show("Please enter a valid number in the levels limit field",
                                "Invalid Number Of Levels Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                ' Returning without setting DialogResult keeps the dialog open so the user can
                ' correct the field.
                Exit Sub
            End If

            LimitLevels = CInt(LevelsNumberBox.Text)
        Else
            LimitLevels = Nothing
        End If

        ExcludeReparse = ExcludeReparseChk.IsChecked.Value
        ' The property now refers to the working list itself, so the caller gets the edited
        ' collection while its original collection keeps its old items.
        ExcludedDirectories = TempExcludedDirectories
        ExcludeSystem = ExcludeSystemChk.IsChecked.Value
        ' Setting DialogResult closes the window and makes ShowDialog return True to the caller.
        DialogResult = True
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'Populate our temporary list with the actual list of excluded directories
        If ExcludedDirectories IsNot Nothing Then
            ' Items are copied one by one, so removals and additions stay out of the caller's
            ' collection until OK is pressed.
            For count As Integer = 0 To ExcludedDirectories.Count - 1 Step 1
                TempExcludedDirectories.Add(ExcludedDirectories(count))
            Next
        End If

        'Add the temp list as the items source used to populate the listbox
        ExcludedDirsListBox.ItemsSource = TempExcludedDirectories

        'Set the value of the system and reparse excludes
        ExcludeSystemChk.IsChecked = ExcludeSystem
        ExcludeReparseChk.IsChecked = ExcludeReparse

        'Set the value of the limit levels
        TempLimitlevels = LimitLevels

        ' With no limit set, the checkbox and text box keep their initial XAML state.
        If TempLimitlevels.HasValue Then
            LimitLevelsChk.IsChecked = True
            LevelsNumberBox.Text = CStr(TempLimitlevels.Value)
        End If

    End Sub

    Private Sub RemoveBtn_Click(sender As Object, e As RoutedEventArgs) Handles RemoveBtn.Click

        If ExcludedDirsListBox.SelectedItem IsNot Nothing Then
            ' Because the list box is bound to the working list, removing the item also drops it
            ' from the display.
            TempExcludedDirectories.Remove(CType(ExcludedDirsListBox.SelectedItem, ExcludedDirectory))
        End If
    End Sub

    Private Sub AddBtn_Click(sender As Object, e As RoutedEventArgs) Handles AddBtn.Click
        Dim AddDialog As New AddExcludedDirectoryDialog

        ' ShowDialog returns a nullable Boolean, and If treats a Nothing result as False, so only
        ' an OK result adds the item.
        If AddDialog.ShowDialog Then
            AddToList(AddDialog.SelectedDirectory, True)
        End If
    End Sub

    ''' <summary>
    ''' Adds DirectoryToExclude to the list of excluded directories if it's not already present
    ''' </summary>
    Private Function AddToList(DirectoryToExclude As ExcludedDirectory, AlertOnDuplicate As Boolean) As Boolean

        ' Contains compares items with ExcludedDirectory's own equality, so that type decides what
        ' counts as a duplicate.
        If TempExcludedDirectories.Contains(DirectoryToExclude) Then
            If AlertOnDuplicate Then MessageBox.Show("The specified directory exclusion already exists in the list of excluded directories",
                                "Exclusion Rule Already Exists", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return False
        Else
            TempExcludedDirectories.Add(DirectoryToExclude)
            Return True
        End If

    End Function

    Private Sub ImportBtn_Click(sender As Object, e As RoutedEventArgs) Handles ImportBtn.Click
        Dim Dlg As New ImportExcludedDirsDialog

        If Dlg.ShowDialog Then
            Try
                ' If the import dialog returns no list, nothing is added and no summary message
                ' appears.
                If Dlg.ExcludedDirList IsNot Nothing Then
                    Dim AddedCount As Integer = 0

                    For Each Folder As String In Dlg.ExcludedDirList
                        ' Imported folders always get the Path type, and
                        ' duplicates are skipped without a prompt; a file of 5 paths with 2
                        ' already listed reports "Imported 3".
                        If AddToList(New ExcludedDirectory With {.Path = Folder,
                                                                    .Type = ExcludedDirectory.ExcludedDirectoryType.Path},
                                     False) Then AddedCount += 1
                    Next

                    MessageBox.Show("Imported " & AddedCount.ToString & " excluded directories from file",
                                    "Import Complete", MessageBoxButton.OK, MessageBoxImage.Information)
                End If
            Catch ex As Exception
                ' Entries added before the exception stay in the working list, because the loop is
                ' not rolled back.
                MessageBox.Show("Error importing excluded directories from file: " & ex.Message,
                                "Error Importing", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try

        End If
    End Sub

End Class
