Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.IO
Imports System.ComponentModel
Imports System.Threading
Imports Prinovan.WindowsApi.NativeFileSystem
Imports Prinovan.NtfsPermissions

''' <summary>
''' Returns the chosen paths through SelectedPaths. They are only filled when DialogResult is True.
''' </summary>
Public Class AddFolderDialog
    'List that will hold the selected paths
    Private _SelectedPaths As New List(Of String)
    'Collection that holds the items in the list of shares
    Private _ShareList As New SortableObservableCollection(Of CheckableShare)

    Public Sub New()
      'Initialise the dialog
      InitializeComponent()
    End Sub

    Public Property SelectedPaths() As List(Of String)
        Get
            Return _SelectedPaths
        End Get
        Set(ByVal value As List(Of String))
            ' OK clears this list before filling it, so a list assigned here loses its existing
            ' contents.
            _SelectedPaths = value
        End Set
    End Property

    'Displays the dialog for selecting a folder
    Private Sub BrowseBtn_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles BrowseBtn.Click
        'Create the dialog
        Using dbox As New Windows.Forms.FolderBrowserDialog
            'Set the description of the dialog
            dbox.Description = "Select target directory"
            'Show the dialog and continue if the user clicked OK
            If (dbox.ShowDialog() = Windows.Forms.DialogResult.OK) Then
                'Put the selected path in the path box
                DirectoryPathBox.Text = dbox.SelectedPath
            End If
        End Using
    End Sub

    'Initialise the dialog
    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        'Connect the source list to the ListView that will show the checkbox list
        ShareListView.ItemsSource = _ShareList

        'Obtain the default view for the source list
        Dim DefaultView As System.ComponentModel.ICollectionView = CollectionViewSource.GetDefaultView(ShareListView.ItemsSource)

        'Remove any sort descriptions in the default view
        DefaultView.SortDescriptions.Clear()

        'Define the sort description to use

        'Sort based on the display text of the share
        Dim sort As New SortDescription("DisplayText", System.ComponentModel.ListSortDirection.Ascending)

        'Add the sort description to the control
        DefaultView.SortDescriptions.Add(sort)

        'Refresh the control
        DefaultView.Refresh()

        'Set the focus
        DirectoryPathBox.Focus()

        'Disable/enable controls
        ManualSelected()

    End Sub

    ''' <summary>
    ''' Each Exit Sub leaves DialogResult unset, so the dialog stays open for correction. Manual and
    ''' file paths are added as typed, without trimming, and duplicate lines from the file are kept.
    ''' </summary>
    Private Sub OKBtn_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles OKBtn.Click
        'Clear previously selected items
        SelectedPaths.Clear()

        ' File read errors, such as a missing or unreadable file, land in the Catch. The dialog
        ' then stays open without a result.
        Try
            'User specified a path manually
            If ManualRadio.IsChecked = True Then
                'Ensure that a path was entered
                If String.IsNullOrWhiteSpace(DirectoryPathBox.Text) Then
                    MessageBox.Show("Please enter the path to the directory you would like to add to the list of available target directories", "No Path Entered", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Exit Sub
                End If

                'If the specified directory does not exist, ask the user if they would like to proceed
                If Not Directory.Exists(DirectoryPathBox.Text) Then
                    'Display a warning to the user
                    If MessageBox.Show("Could not confirm that the specified directory exists, are you sure you want to continue?", "Path Not Found", MessageBoxButton.YesNo, MessageBoxImage.Warning) <> System.Windows.MessageBoxResult.Yes Then
                        ' Answering No keeps the dialog open. Answering Yes adds the unconfirmed
                        ' path anyway.
                        Exit Sub
                    End If
                End If

                'Add the specified path
                SelectedPaths.Add(DirectoryPathBox.Text)

                'Targets enumerated from server
            ElseIf EnumShareRadio.IsChecked = True Then
                'Loop over the items in the share list
                For Each Share As CheckableShare In _ShareList
                    'If the item is checked, add it to the list
                    If Share.Checked Then
                        ' This iterates the collection, not the sorted view, so paths come out in
                        ' the order the server returned them.
                        SelectedPaths.Add(Share.UncPath)
                    End If
                Next

                'If there are no items selected, display an error message and exit
                If SelectedPaths.Count = 0 Then
                    ' SelectedPaths was cleared at the start of OK, so a count of zero means no
                    ' share is ticked.
                    MessageBox.Show("Please select at least one share or enter a directory path manually", "No Shares Selected", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Exit Sub
                End If
                'Targets are from file
            ElseIf FromFileRadio.IsChecked = True Then

                'Ensure that a path was entered
                If String.IsNullOrWhiteSpace(FilePathBox.Text) Then
                    MessageBox.Show("Please enter the path to the file that contains the list of directories you would like to add to the list of available target directories", "No File Path Entered", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Exit Sub
                End If

                'Get the lines of the file
                Dim lines As String() = File.ReadAllLines(FilePathBox.Text)

                'Loop over the lines
                For Each line As String In lines
                    'Ignore empty lines
                    If String.IsNullOrWhiteSpace(line) = False Then
                        'Add the path
                        SelectedPaths.Add(line)
                    End If
                Next
            End If

            'Set the dialog result to true
            Me.DialogResult = True
        Catch ex As Exception
            'Display a warning to the user
            MessageBox.Show("Error adding selected directory paths: " & ex.Message, "Error Adding Path", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' ManualRadio is checked in XAML, so its Checked event fires before the window loads and is
    ''' ignored by the guard. Window_Loaded calls this method directly to apply the initial state.
    ''' </summary>
    Private Sub ManualSelected()
        'Guard against running before the form has loaded
        If Not Me.IsLoaded Then Exit Sub

        'Enable the controls required to enter a path manually
        ImportPanel.IsEnabled = False
        ManualPanel.IsEnabled = True

        'Set the labels to indicate which controls are being used and which are disabled
        DirectoryPathLbl.Foreground = Brushes.Black
        ServerLbl.Foreground = Brushes.Gray
        FilePathLbl.Foreground = Brushes.Gray
    End Sub

    Private Sub ManualRadio_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ManualRadio.Checked
        ManualSelected()
    End Sub

    ''' <summary>
    ''' Same load guard as ManualSelected. Loaded sets the initial state, so early events are
    ''' ignored.
    ''' </summary>
    Private Sub EnumShareRadio_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles EnumShareRadio.Checked
        'Guard against running before the form has loaded
        If Not Me.IsLoaded Then Exit Sub

        'Enable the controls required to import shares from a remote computer
        ImportPanel.IsEnabled = True
        ManualPanel.IsEnabled = False

        'Set the labels to indicate which controls are being used and which are disabled
        DirectoryPathLbl.Foreground = Brushes.Gray
        ServerLbl.Foreground = Brushes.Black
        FilePathLbl.Foreground = Brushes.Gray

        'Set the focus
        ServerNameBox.Focus()
    End Sub

    'Start enumerating shares on a remote computer
    Private Sub GetSharesBtn_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles GetSharesBtn.Click
        'Check a server name was specified
        If String.IsNullOrWhiteSpace(ServerNameBox.Text) OrElse ServerNameBox.Text.Contains("\") Then
            ' Blank names and names containing a backslash are rejected, because the name is later
            ' joined into a UNC path.
            MessageBox.Show("Please enter the name of the computer you would like to get a list of shared folders from (just the server name, not a full UNC path)", "No Server Specified", MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        'Disable form elements and display progress bar
        OKBtn.IsEnabled = False
        ' Disabling the whole upper grid also disables Get Shares, so a second enumeration cannot
        ' start. OK sits outside this grid and is disabled separately. Cancel stays usable.
        MainGridRow.IsEnabled = False
        ProgBar.Visibility = Windows.Visibility.Visible

        'Start a background thread to enumerate the shares on the server
        Dim worker As New Thread(AddressOf GetShares)
        worker.Name = "ENUM_SHARES_THREAD"
        ' A background thread does not keep the process alive if the app exits mid-enumeration.
        worker.IsBackground = True
        ' The server name is read here on the UI thread and passed in, since the worker thread
        ' cannot read the TextBox.
        worker.Start(ServerNameBox.Text)
    End Sub

    ''' <summary>
    ''' Runs on the worker thread, so it must not touch any control. The Finally block always
    ''' reports back, even on failure, so the form never stays disabled.
    ''' </summary>
    Private Sub GetShares(ByVal Server As Object)
        'Item that will hold the any error message
        Dim ErrorMessage As String = String.Empty
        'List that will hold the results
        Dim Results As New List(Of CheckableShare)
        'Name of the server to enumerate
        Dim ServerName As String = CType(Server, String)

        ' If enumeration throws partway through, Results may hold some shares, but the non-empty
        ' ErrorMessage makes GetSharesFinished discard them.
        Try
            'Enumerate shares on the remote computer and add them to the results
            For Each share As SharedFolderInfo In GetSharedFolders(ServerName)
                ' Builds the path as "\\" + server + "\" + share, for example "\\fs01\Data". This
                ' relies on the earlier check that the server name contains no backslash.
                Results.Add(New CheckableShare With {.DisplayText = share.Name, .Description = share.Description, .UncPath = "\\" & ServerName & "\" & share.Name})
            Next
        Catch ex As Exception
            'Save the error message
            ErrorMessage = ex.Message
        Finally
            'Complete the routine on the UI thread
            GetSharesFinished(Results, ErrorMessage)
        End Try
    End Sub

    Private Sub GetSharesFinished(ByVal Results As List(Of CheckableShare), ByVal ErrorMessage As String)
        'Complete the routine on the UI thread
        If Me.CheckAccess = False Then
            ' GetShares calls this from the worker thread, so it re-invokes itself on the UI
            ' thread. Invoke is synchronous, so the worker thread waits until the UI work
            ' finishes.
            Me.Dispatcher.Invoke(New Action(Of List(Of CheckableShare), String)(AddressOf GetSharesFinished), Results, ErrorMessage)
        Else

            ' If the dialog was closed while shares were still being enumerated, the late result
            ' is dropped instead of touching a closed window.
            If Me.IsLoaded Then
                'Enable form elements and hide progress bar
                ProgBar.Visibility = Windows.Visibility.Hidden
                MainGridRow.IsEnabled = True
                OKBtn.IsEnabled = True

                'Process the error message or results
                If String.IsNullOrEmpty(ErrorMessage) Then
                    'Clear previously added items
                    _ShareList.Clear()

                    'Add the results to the collection
                    If Not Results Is Nothing Then
                        ' Insertion order does not matter for display, because the default view
                        ' sorts by DisplayText.
                        For Each item As CheckableShare In Results
                            _ShareList.Add(item)
                        Next
                    End If
                Else
                    'Display the error message
                    MessageBox.Show("The following error was encountered whilst attempting to enumerate shares on the specified server: " & ErrorMessage, "Error Getting Shares", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The cell checkboxes bind TwoWay to Checked, which is also what OK reads.
    ''' </summary>
    Private Sub SelectAllBtn_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles SelectAllBtn.Click
        'Set all items in the collection to checked
        For Each item As CheckableShare In _ShareList
            item.Checked = True
        Next
    End Sub

    Private Sub DeselectAllBtn_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles DeselectAllBtn.Click
        'Set all items in the collection to un-checked
        For Each item As CheckableShare In _ShareList
            item.Checked = False
        Next
    End Sub

    'Display a file open dialog to allow the user to select the text file
    Private Sub FileBrowseBtn_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles FileBrowseBtn.Click
        'Create the dialog
        Dim fileDialog As New Microsoft.Win32.OpenFileDialog()

        'Set the filter to only show text files
        fileDialog.Filter = "Text Files (*.txt)|*.txt"

        'Show the dialog
        If fileDialog.ShowDialog() Then
            'Populate the file path box
            FilePathBox.Text = fileDialog.FileName
        End If
    End Sub

    ''' <summary>
    ''' Only the label colour changes for the file panel; its controls are not toggled here.
    ''' </summary>
    Private Sub FromFileRadio_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles FromFileRadio.Checked
        'Guard against running before the form has loaded
        If Not Me.IsLoaded Then Exit Sub

        'Enable the controls required to import targets from a text file
        ImportPanel.IsEnabled = False
        ManualPanel.IsEnabled = False

        'Set the labels to indicate which controls are being used and which are disabled
        DirectoryPathLbl.Foreground = Brushes.Gray
        ServerLbl.Foreground = Brushes.Gray
        FilePathLbl.Foreground = Brushes.Black

        'Set the focus
        FilePathBox.Focus()
    End Sub
End Class
