' Reads a user-chosen text file into a list of trimmed, non-blank lines with duplicates removed,
' then closes the dialog with a true result so the caller can read ExcludedDirList. Import runs
' either from OK or straight after a file is picked with Browse, and any read failure shows a
' message and leaves the dialog open.
Imports System.Windows
Imports System.Windows.Controls
Imports System.IO

Public Class ImportExcludedDirsDialog

    Public Property ExcludedDirList As List(Of String)


    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        Me.DialogResult = False
    End Sub

    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
        Import()
    End Sub

    Private Sub Import()
        If String.IsNullOrWhiteSpace(FilePathBox.Text) Then
            MessageBox.Show("Please specify the file you would like to import from", "No File Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        Try
            Dim toAdd As New List(Of String)
            For Each line In File.ReadAllLines(FilePathBox.Text)
                ' Duplicates are matched on trimmed text ignoring case, and the first spelling is
                ' kept, so "C:\Temp" followed by " c:\temp " yields the single entry "C:\Temp".
                If Not String.IsNullOrWhiteSpace(line) AndAlso Not toAdd.Contains(line.Trim, StringComparer.CurrentCultureIgnoreCase) Then
                    toAdd.Add(line.Trim)
                End If
            Next
            ' The property is replaced only after the whole file has been read, so a failed read
            ' leaves any earlier list untouched.
            ExcludedDirList = toAdd

            Me.DialogResult = True

        Catch ex As Exception
            MessageBox.Show("Error reading file: " & ex.Message, "Error Importing", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub BrowseBtn_Click(sender As Object, e As RoutedEventArgs) Handles BrowseBtn.Click
        Dim dlg As New Microsoft.Win32.OpenFileDialog
        dlg.Filter = "Text Files (*.txt)|*.txt|CSV Files (*.csv)|*.csv"
        ' A cancelled or closed picker gives a non-True result, so the path box and the list stay
        ' as they were.
        If dlg.ShowDialog Then
            FilePathBox.Text = dlg.FileName
            Import()
        End If
    End Sub
End Class
