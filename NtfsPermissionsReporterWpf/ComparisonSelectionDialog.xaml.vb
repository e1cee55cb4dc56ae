Imports Prinovan.NtfsPermissions
Imports Microsoft.Win32

''' <summary>
''' A dialog that loads two NTPR reports on separate worker threads and closes with True only once
''' both have loaded or the loaded report is reused.
''' </summary>
Public Class ComparisonSelectionDialog

    ''' <summary>
    ''' Indicates whether the initial report has completed loading
    ''' </summary>
    Private _InitialLoadComplete As Boolean = False

    ''' <summary>
    ''' Indicates whether the later report has completed loading
    ''' </summary>
    Private _LaterLoadComplete As Boolean = False

    ''' <summary>
    ''' The initial report
    ''' </summary>
    Private _InitialReport As NtprFile

    ''' <summary>
    ''' The more recent report
    ''' </summary>
    Private _LaterReport As NtprFile

    ''' <summary>
    ''' Indicates whether a report has been loaded in the main window
    ''' </summary>
    Private _ReportLoadedInMainWindow As Boolean

    ''' <summary>
    ''' A flag indicating whether to use the loaded report or not
    ''' </summary>
    Private _UseLoadedReport As Boolean

    ''' <summary>
    ''' The initial report
    ''' </summary>
    Public Property InitialReport() As NtprFile
        Get
            Return _InitialReport
        End Get
        Set(ByVal value As NtprFile)
            _InitialReport = value
        End Set
    End Property

    ''' <summary>
    ''' The more recent report
    ''' </summary>
    Public Property LaterReport() As NtprFile
        Get
            Return _LaterReport
        End Get
        Set(ByVal value As NtprFile)
            _LaterReport = value
        End Set
    End Property

    ''' <summary>
    ''' Indicates whether a report has been loaded in the main window
    ''' </summary>
    Public Property ReportLoadedInMainWindow() As Boolean
        Get
            Return _ReportLoadedInMainWindow
        End Get
        Set(ByVal value As Boolean)
            _ReportLoadedInMainWindow = value
        End Set
    End Property

    ''' <summary>
    ''' A flag indicating whether to use the loaded report or not
    ''' </summary>
    Public Property UseLoadedReport() As Boolean
        Get
            Return _UseLoadedReport
        End Get
        Set(ByVal value As Boolean)
            _UseLoadedReport = value
        End Set
    End Property

    ''' <summary>
    ''' Handles the click event of the 'Cancel' button, which closes the dialog
    ''' </summary>
    ''' <param name="sender">The sender object</param>
    ''' <param name="e">The event arguments</param>
    Private Sub CancelBtn_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancelBtn.Click
        ' Closing while loads are running is allowed. Their completion handlers then find the
        ' window unloaded and do nothing.
        DialogResult = False
    End Sub

    ''' <summary>
    ''' Handles the click event of the 'Initial Report Browse' button, which opens a file dialog to browse for
    ''' NTPR files
    ''' </summary>
    ''' <param name="sender">The sender object</param>
    ''' <param name="e">The event arguments</param>
    Private Sub InitialBrowseBtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles InitialBrowseBtn.Click
        Dim OpenFileDlg As Microsoft.Win32.OpenFileDialog

        OpenFileDlg = New Microsoft.Win32.OpenFileDialog
        OpenFileDlg.FileName = String.Empty
        OpenFileDlg.Filter = "NTPR Files (*.ntpr)|*.ntpr"

        ' ShowDialog returns a nullable Boolean, and both Nothing and False leave the path box
        ' unchanged.
        If OpenFileDlg.ShowDialog() Then
            InitialPathBox.Text = OpenFileDlg.FileName
        End If
    End Sub

    ''' <summary>
    ''' Handles the click event of the 'Later Report Browse' button, which opens a file dialog to browse for
    ''' NTPR files
    ''' </summary>
    ''' <param name="sender">The sender object</param>
    ''' <param name="e">The event arguments</param>
    Private Sub LaterBrowseBtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles LaterBrowseBtn.Click
        Dim OpenFileDlg As Microsoft.Win32.OpenFileDialog

        OpenFileDlg = New Microsoft.Win32.OpenFileDialog
        OpenFileDlg.FileName = String.Empty
        OpenFileDlg.Filter = "NTPR Files (*.ntpr)|*.ntpr"

        If OpenFileDlg.ShowDialog() Then
            LaterPathBox.Text = OpenFileDlg.FileName
        End If
    End Sub

    ''' <summary>
    ''' Handles the click event of the 'Next' button. This button starts loading the reports for comparison
    ''' </summary>
    ''' <param name="sender">The sender object</param>
    ''' <param name="e">The event arguments</param>
    Private Sub NextBtn_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles NextBtn.Click
        ' The initial path is always required. The later path can be blank only when a report is
        ' loaded in the main window and the checkbox is ticked.
        If Not String.IsNullOrWhiteSpace(InitialPathBox.Text) AndAlso ((ReportLoadedInMainWindow AndAlso UseLoadedReportChk.IsChecked.GetValueOrDefault()) OrElse
        Not String.IsNullOrWhiteSpace(LaterPathBox.Text)) Then
            ' Load the specified reports
            NextBtn.IsEnabled = False

            ' Setup the UI so that we can show progress
            InitialProgBar.Visibility = System.Windows.Visibility.Visible
            InitialProgBar.IsIndeterminate = True
            MoreRecentProgBar.Visibility = System.Windows.Visibility.Visible
            MoreRecentProgBar.IsIndeterminate = True
            UseLoadedReportChk.Visibility = Windows.Visibility.Collapsed
            InitialPanel.Visibility = Windows.Visibility.Collapsed
            MoreRecentPanel.Visibility = Windows.Visibility.Collapsed
            MoreRecentTitleLbl.Text = "Loading report..."
            InitialTitleLbl.Text = "Loading report..."

            ' Load the initial report
            Dim LoadInitialThread As System.Threading.Thread = New System.Threading.Thread(AddressOf LoadInitialReport)
            ' Background threads do not keep the process alive if the application exits during a
            ' load.
            LoadInitialThread.IsBackground = True
            LoadInitialThread.Name = "LOAD_REPORT_THREAD"

            ' Load the later report
            If UseLoadedReportChk.IsChecked Then
                ' We are re-using the loaded report
                LoadLaterReportFinished(Nothing)
            Else
                ' We need to load the later report from file
                Dim LoadLaterThread As System.Threading.Thread = New System.Threading.Thread(AddressOf LoadLaterReport)
                ' Background threads do not keep the process alive if the application exits during
                ' a load.
                LoadLaterThread.IsBackground = True
                LoadLaterThread.Name = "LOAD_REPORT_THREAD"
                LoadLaterThread.Start(LaterPathBox.Text)
            End If

            ' Start loading initial report
            LoadInitialThread.Start(InitialPathBox.Text)
        Else
            System.Windows.MessageBox.Show("Please specify an NTPR file path for both reports that you would like to compare", _
                                           "No Files Specified", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Load the initial report
    ''' </summary>
    ''' <param name="FilePath">The path of the initial report file to load</param>
    Private Sub LoadInitialReport(ByVal FilePath As Object)
        Dim LoadErrorMessage As String = String.Empty

        Try
            InitialReport = Core.LoadReportFromFile(CStr(FilePath))
        Catch ex As Exception
            LoadErrorMessage = ex.Message
        Finally
            ' Finally guarantees the completion handler always runs, so the UI never stays stuck
            ' in the loading state. An empty message means success.
            LoadInitialReportFinished(LoadErrorMessage)
        End Try
    End Sub

    ''' <summary>
    ''' Load the later report
    ''' </summary>
    ''' <param name="FilePath">The path of the later report file to load</param>
    Private Sub LoadLaterReport(ByVal FilePath As Object)
        Dim LoadErrorMessage As String = String.Empty

        Try
            LaterReport = Core.LoadReportFromFile(CStr(FilePath))
        Catch ex As Exception
            LoadErrorMessage = ex.Message
        Finally
            ' Finally guarantees the completion handler always runs, so the UI never stays stuck
            ' in the loading state. An empty message means success.
            LoadLaterReportFinished(LoadErrorMessage)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the initial report has completed loading
    ''' </summary>
    ''' <param name="ErrorMessage">The error message encountered during loading, or Nothing or String.Empty if the
    '''   initial report loaded successfully</param>
    Private Sub LoadInitialReportFinished(ByVal ErrorMessage As String)
        If Dispatcher.CheckAccess() Then
            ' If the dialog was closed while a load was running, the result is dropped instead of
            ' touching controls or setting DialogResult on a window that is gone.
            If IsLoaded Then
                InitialProgBar.IsIndeterminate = False

                If Not String.IsNullOrEmpty(ErrorMessage) Then
                    ' The initial report failed to load
                    InitialProgBar.Visibility = Windows.Visibility.Collapsed
                    InitialPanel.Visibility = Windows.Visibility.Visible
                    InitialTitleLbl.Text = "Error encountered"
                    NextBtn.IsEnabled = True
                    ' Resetting the flag means a later success cannot close the dialog until the
                    ' initial report loads again through another Next click.
                    _InitialLoadComplete = False
                    System.Windows.MessageBox.Show("Error encountered whilst loading initial report from file: " & ErrorMessage, _
                                    "Error Loading Initial Report", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Error)
                Else
                    ' The initial report loaded successfully
                    InitialProgBar.Value = 100
                    InitialTitleLbl.Text = "Report loaded"
                    _InitialLoadComplete = True

                    ' Whichever load finishes second closes the dialog. Both completion handlers
                    ' run on the UI thread, so the two flags cannot be checked and set at the same
                    ' moment.
                    If _LaterLoadComplete Then
                        ' The later report has already completed loading
                        UseLoadedReport = UseLoadedReportChk.IsChecked
                        ' Setting DialogResult on a dialog shown with ShowDialog closes it and
                        ' returns True to the caller, who then reads InitialReport, LaterReport
                        ' and UseLoadedReport.
                        DialogResult = True
                    End If
                End If

            End If
        Else
            ' The worker thread calls back here, so the call is re-run on the UI thread. Invoke is
            ' synchronous, so the worker stays blocked until the UI has handled the result,
            ' including any error message box.
            Dispatcher.Invoke(New System.Action(Of String)(AddressOf LoadInitialReportFinished), ErrorMessage)
        End If
    End Sub

    ''' <summary>
    ''' Runs when the later report has completed loading
    ''' </summary>
    ''' <param name="ErrorMessage">The error message encountered during loading, or Nothing or String.Empty if the
    '''   later report loaded successfully</param>
    Private Sub LoadLaterReportFinished(ByVal ErrorMessage As String)
        If Dispatcher.CheckAccess() Then
            ' If the dialog was closed while a load was running, the result is dropped instead of
            ' touching controls or setting DialogResult on a window that is gone.
            If IsLoaded Then
                MoreRecentProgBar.IsIndeterminate = False

                If Not String.IsNullOrEmpty(ErrorMessage) Then
                    ' The later report failed to load
                    MoreRecentProgBar.Visibility = System.Windows.Visibility.Collapsed
                    MoreRecentPanel.Visibility = System.Windows.Visibility.Visible
                    MoreRecentPanel.IsEnabled = True

                    If ReportLoadedInMainWindow Then
                        ' Make the 'Use Loaded Report' checkbox visible
                        UseLoadedReportChk.Visibility = Windows.Visibility.Visible

                        ' The panel was just re-enabled above, so it is disabled again here to
                        ' keep the path box unusable while the loaded report is chosen.
                        If UseLoadedReportChk.IsChecked Then
                            MoreRecentPanel.IsEnabled = False
                        End If
                    End If

                    NextBtn.IsEnabled = True
                    MoreRecentTitleLbl.Text = "Error encountered"
                    ' Resetting the flag means an initial success cannot close the dialog until
                    ' the later report loads again through another Next click.
                    _LaterLoadComplete = False

                    System.Windows.MessageBox.Show("Error encountered whilst loading more recent report from file: " & ErrorMessage, _
                                                   "Error Loading Recent Report", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Error)
                Else
                    ' The later report loaded successfully
                    MoreRecentProgBar.Value = 100
                    MoreRecentTitleLbl.Text = "Report loaded"
                    _LaterLoadComplete = True

                    ' Whichever load finishes second closes the dialog. Both completion handlers
                    ' run on the UI thread, so the two flags cannot be checked and set at the same
                    ' moment.
                    If _InitialLoadComplete Then
                        ' The initial report has already completed loading
                        UseLoadedReport = UseLoadedReportChk.IsChecked
                        DialogResult = True
                    End If
                End If

            End If
        Else
            ' The worker thread calls back here, so the call is re-run on the UI thread. The
            ' worker stays blocked until the UI has finished handling the result.
            Dispatcher.Invoke(New System.Action(Of String)(AddressOf LoadLaterReportFinished), ErrorMessage)
        End If
    End Sub

    ''' <summary>
    ''' Runs when the 'Use Loaded Report' checkbox is checked
    ''' </summary>
    ''' <param name="sender">The sender object</param>
    ''' <param name="e">The event arguments</param>
    Private Sub UseLoadedReportChk_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles UseLoadedReportChk.Checked
        ' While the loaded report is used, the later path box is disabled because its text is
        ' ignored.
        MoreRecentPanel.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Handles the Loaded event of the Window control, which will hide the 'Use Loaded Report' checkbox
    ''' if the report has not been loaded into the main window
    ''' </summary>
    ''' <param name="sender">The sender object</param>
    ''' <param name="e">The event arguments</param>
    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The option to reuse the loaded report is only offered when the main window has a report
        ' open.
        If Not ReportLoadedInMainWindow Then
            UseLoadedReportChk.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Runs when the 'Use Loaded Report' checkbox is unchecked
    ''' </summary>
    ''' <param name="sender">The sender object</param>
    ''' <param name="e">The event arguments</param>
    Private Sub UseLoadedReportChk_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles UseLoadedReportChk.Unchecked
        MoreRecentPanel.IsEnabled = True
    End Sub
End Class
