' Builds, shows and exports NTFS permission reports from a ribbon window: the user lists target
' folders, edits the report settings, runs a report on a worker thread, and reads the results as a
' tree or as a sortable table beside an error log. The constructor binds the target folders,
' results and errors lists to controls, so running, loading and the dialogs change only those
' lists and the window follows. Settings being edited live in _CurrentReportSettings and are
' deep-copied when a run starts. ReportIsRunning, written only by SetReportRunning, blocks
' exporting, loading and a second run. Loading and exporting hand the file work to
' LoadSaveProgressDialog.
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Windows
Imports System.IO
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Threading
Imports System.Windows.Threading
Imports Prinovan.NtfsPermissions
Imports Prinovan.WindowsApi
Imports Infragistics.Windows.Ribbon
Imports NtfsStandardLibrary

Partial Public Class MainWindow
    Inherits XamRibbonWindow


#Region " Main Window / All Views Area "
#Region " Declarations "
    ''' <summary>
    ''' The header of the last sort. A second click on the same header reverses the sort. It is
    ''' Nothing until a header is first clicked.
    ''' </summary>
    Private _LastColumnClicked As GridViewColumnHeader = Nothing
    ''' <summary>
    ''' Direction of the last sort. It is read together with _LastColumnClicked to decide the next
    ''' direction.
    ''' </summary>
    Private _LastDirection As ListSortDirection = ListSortDirection.Ascending
    ''' <summary>
    ''' Backing field for UiColumnElements. It is filled on first read and then reused.
    ''' </summary>
    Private _UiColumnElements As Dictionary(Of PermissionsColumnType, GridViewColumn)
    ''' <summary>
    ''' True while RefreshUpdateCheckbox sets the update check box. The Checked and Unchecked
    ''' handlers then skip writing the setting back.
    ''' </summary>
    Private _IgnoreUpdateChkChange As Boolean = False
    Private _LastSplitterHeight As GridLength

#End Region

    ''' <summary>
    ''' The named controls (fields that the XAML compiler generates) stay Nothing until
    ''' InitializeComponent returns, so nothing may touch them before this call.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' The window shows Core's lists; the engine's callbacks and the dialogs change them.
        TargetDirectoriesListbox.ItemsSource = TargetDirectoryList
        ' The tree shows the report's hierarchical results.
        ResultsTree.ItemsSource = ReportResults
        ' The table shows the same results as flat rows, sorted by ResultsListViewHeader_Click.
        ResultsListView.ItemsSource = ReportResultsTable
        ' The log lists the errors the report records, one ErrorDetails item per row.
        ErrorLogBox.ItemsSource = ErrorList
        ' The header's error count and the automatic opening of the log both follow every change
        ' to this list.
        AddHandler ErrorList.CollectionChanged, AddressOf ErrorList_CollectionChanged
        ' Checking the radio here runs its Checked handler, which shows the simple permissions
        ' list and hides the advanced one.
        SimplePermissionsRadio.IsChecked = True
        ' Puts the ribbon and panels into the idle state: Start Report enabled, Cancel Report
        ' disabled, and the target folders visible.
        SetReportRunning(False)
    End Sub

#Region " Properties "
    ''' <summary>
    ''' Maps each column type to a GridViewColumn declared as a window resource. The same column
    ''' objects are added back to the GridView on every RefreshColumns. Each key must name a
    ''' GridViewColumn resource, or the first read of this property fails.
    ''' </summary>
    Private ReadOnly Property UiColumnElements As Dictionary(Of PermissionsColumnType, GridViewColumn)
        Get
            ' Built only once. Later reads return the same dictionary, so column widths set by the
            ' user stay with the column objects.
            If _UiColumnElements Is Nothing Then
                _UiColumnElements = New Dictionary(Of PermissionsColumnType, GridViewColumn) From {
                    {PermissionsColumnType.FullPath, FindResource("PathCol")},
                    {PermissionsColumnType.RelativePath, FindResource("RelativePathCol")},
                    {PermissionsColumnType.PrincipalType, FindResource("AccountTypeCol")},
                    {PermissionsColumnType.PrincipalName, FindResource("AccountCol")},
                    {PermissionsColumnType.PrincipalDisplayName, FindResource("DisplayNameCol")},
                    {PermissionsColumnType.PrincipalDescription, FindResource("DescriptionCol")},
                    {PermissionsColumnType.PrincipalGroupScope, FindResource("GroupScopeCol")},
                    {PermissionsColumnType.FromGroup, FindResource("FromGroupCol")},
                    {PermissionsColumnType.AllowOrDeny, FindResource("TypeCol")},
                    {PermissionsColumnType.Owner, FindResource("OwnerCol")},
                    {PermissionsColumnType.SimplePermissions, FindResource("PermissionSimpleCol")},
                    {PermissionsColumnType.ApplyTo, FindResource("ApplyToCol")},
                    {PermissionsColumnType.IsInherited, FindResource("InheritedCol")},
                    {PermissionsColumnType.PrincipalSid, FindResource("SidCol")},
                    {PermissionsColumnType.AdvancedPermissions, FindResource("PermissionAdvancedCol")}
                }
            End If
            Return _UiColumnElements
        End Get
    End Property
#End Region
#End Region



#Region "Private fields"


#End Region


#Region "Ribbon - Report"

    ''' <summary>
    ''' Enables/disables options related to group members
    ''' </summary>
    Private Sub GetGroupMembersRibbonChk_Unchecked(sender As Object, e As RoutedEventArgs) Handles GetGroupMembersRibbonChk.Unchecked
        ' During loading the markup may set the box's state. Only a later uncheck clears the two
        ' member options that depend on it.
        If Me.IsLoaded Then
            GetPrimaryGroupMembersRibbonChk.IsChecked = False
            GetNestedGroupMembersRibbonChk.IsChecked = False
        End If
    End Sub

    ''' <summary>
    ''' Loads saved settings from file
    ''' </summary>
    Private Sub LoadReportSettingsRibbonBtn_Click(sender As Object, e As RoutedEventArgs) Handles LoadReportSettingsRibbonBtn.Click
        ' Opens an XML settings file and shows its values on the ribbon.
        PromptLoadReportSettings()
    End Sub

    ''' <summary>
    ''' Saves settings to file
    ''' </summary>
    Private Sub SaveReportSettingsRibbonBtn_Click(sender As Object, e As RoutedEventArgs) Handles SaveReportSettingsRibbonBtn.Click
        ' Saves the settings being edited, not those of the open report.
        PromptSaveReportSettings()
    End Sub

    ''' <summary>
    ''' Cancels the running report
    ''' </summary>
    Private Sub CancelReportRibbonBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelReportRibbonBtn.Click
        ' Only requests cancellation through this shared flag. The window returns to idle when the
        ' worker thread ends and calls SetReportRunning(False).
        PermissionsReporter.Cancelled = True
        ' Prevents repeated cancel requests. SetReportRunning enables the button again at the next
        ' run.
        CancelReportRibbonBtn.IsEnabled = False
        StatusLbl.Text = "Cancelling..."

    End Sub

    ''' <summary>
    ''' Exports report to file
    ''' </summary>
    Private Sub ExportReportRibbonBtn_Click(sender As Object, e As RoutedEventArgs) Handles ExportReportRibbonBtn.Click
        ExportReportToFile()
    End Sub

    ''' <summary>
    ''' Exports the current permissions report to file
    ''' </summary>
    Private Sub ExportReportToFile()
        ' Refused while a run is still adding to the results that would be written.
        If ReportIsRunning Then
            MessageBox.Show("Please wait for the report to finish running",
                            "Report Running", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        ' The table lists the results as flat rows, so an empty table means nothing to export.
        If ReportResultsTable.Count = 0 Then
            MessageBox.Show("Please run a report that returns at least one result before attempting to use " &
                            "this feature", "No Results Found",
                            MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        Try
            ' The dialog is told whether the open report's settings expanded groups into their
            ' members.
            Dim exportOptions As New ExportOptionsDialog
            'Configure report options
            exportOptions.ReportIncludesMembers = SettingsForOpenReport.ExpandGroups

            'Abort if escape is pressed
            If Not exportOptions.ShowDialog.GetValueOrDefault Then Exit Sub


            ' The filter follows the chosen format; Html and HtmlTree share the .html filter. For
            ' example, Excel2007 gives "*.xlsx". A format outside the five cases leaves the filter
            ' unset.
            Dim saveDialog As New SaveFileDialog
            'Configure the save dialog
            saveDialog.FileName = "NTFS Permissions Report"

            ' Each branch reads SelectedSettings again. The format is fixed once the options
            ' dialog has closed.
            If exportOptions.SelectedSettings.SelectedFormat = ExportSettings.ExportFormat.Csv Then
                saveDialog.Filter = "CSV Files (*.csv)|*.csv"

            ElseIf exportOptions.SelectedSettings.SelectedFormat = ExportSettings.ExportFormat.Html OrElse
                exportOptions.SelectedSettings.SelectedFormat = ExportSettings.ExportFormat.HtmlTree Then
                saveDialog.Filter = "HTML Files (*.html)|*.html"

            ElseIf exportOptions.SelectedSettings.SelectedFormat = ExportSettings.ExportFormat.Excel2007 Then
                saveDialog.Filter = "Excel Files (*.xlsx)|*.xlsx"

            ElseIf exportOptions.SelectedSettings.SelectedFormat = ExportSettings.ExportFormat.Excel2003 Then
                saveDialog.Filter = "Excel 97-2003 Files (*.xls)|*.xls"

            ElseIf exportOptions.SelectedSettings.SelectedFormat = ExportSettings.ExportFormat.Ntpr Then
                saveDialog.Filter = "NTFS Permissions Reports (*.ntpr)|*.ntpr"
            End If

            'Show the dialog
            If saveDialog.ShowDialog = False Then Exit Sub

            'Pass the file path and options to the export dialog
            Dim exportProgressDialog As New LoadSaveProgressDialog With
                {
                    .FilePath = saveDialog.FileName,
                    .ExportOptions = exportOptions.SelectedSettings,
                    .ExcludeDisabledAccounts = SettingsForOpenReport.ExcludeDisabled,
                    .ExcludeUnresolvable = SettingsForOpenReport.ExcludeUnresolvable
                }
            ' The progress dialog writes the file. Its exclusion flags come from the open report's
            ' settings, not from the settings being edited.
            exportProgressDialog.ShowDialog()
        Catch ex As Exception
            ' ex.ToString adds the stack trace; the other handlers show only ex.Message.
            MessageBox.Show("Error exporting results to file: " & ex.ToString,
                            "Error Exporting Results", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Loads a previously saved report
    ''' </summary>
    Private Sub LoadReportRibbonBtn_Click(sender As Object, e As RoutedEventArgs) Handles LoadReportRibbonBtn.Click
        LoadReportFile()
    End Sub

    ''' <summary>
    ''' Loads the report from disk
    ''' </summary>
    Private Sub LoadReportFile()
        ' Loading replaces the shown results, so a running report must finish first.
        Try
            If ReportIsRunning Then
                MessageBox.Show("Please wait for the current report to finish",
                                "Report Running", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            Else
                Dim openFileDialog As New OpenFileDialog With
                    {
                        .Filter = "NTFS Permissions Report Files (*.ntpr)|*.ntpr"
                    }

                ' ShowDialog returns a nullable Boolean; only an explicit True, meaning OK,
                ' continues.
                If openFileDialog.ShowDialog = True Then
                    'Load the open report on a seperate thread
                    Dim loadReportProgress As New LoadSaveProgressDialog With
                        {
                            .IsLoad = True,
                            .FilePath = openFileDialog.FileName
                        }

                    ' True means the dialog read the file and its Report holds the result; False
                    ' or a failed read leaves the window unchanged.
                    If loadReportProgress.ShowDialog = True Then
                        ' The window shows the report before ReportLoaded refreshes the error
                        ' header, so the header counts the list as it stands after opening.
                        LoadReportToWindow(loadReportProgress.Report)
                        ReportLoaded()
                    End If

                End If
            End If
        Catch ex As Exception
            ' Shows only the message, unlike the export error, which shows the full exception.
            MessageBox.Show("The following error was encountered whilst attempting to load the report: " & ex.Message,
                            "Error Loading Report", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Launches the report comparison window
    ''' </summary>
    Private Sub CompareReportsRibbonBtn_Click(sender As Object, e As RoutedEventArgs) Handles CompareReportsRibbonBtn.Click
        ' The comparison is limited to the Standard Edition, as the message tells the user.
        If Activation.IsFreeEdition Then
            MessageBox.Show("The report comparison feature is only available in the Standard Edition " &
                            "of NTFS Permissions Reporter",
                            "Standard Edition Feature", MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        Dim selectionDialog As New ComparisonSelectionDialog
        ' The dialog may offer the window's results as the later report only when the table has
        ' rows.
        selectionDialog.ReportLoadedInMainWindow = ReportResultsTable.Count <> 0

        If selectionDialog.ShowDialog = True Then
            Dim initialReport As NtprFile = selectionDialog.InitialReport
            Dim laterReport As NtprFile = Nothing

            ' The later report is built in memory from the window's tree results and the open
            ' report's settings, with the export time set to now.
            If selectionDialog.UseLoadedReport Then
                'Use main window results
                laterReport = New NtprFile With
                {
                    .DateExported = Now(),
                    .Settings = SettingsForOpenReport,
                    .Results = ReportResults
                }
            Else
                laterReport = selectionDialog.LaterReport
            End If

            'Let the user choose the comparison options
            Dim compareOptions As New CompareOptionsDialog With
            {
                .InitialReport = initialReport,
                .LaterReport = laterReport
            }

            ' A nullable result of Nothing counts as False in this If, so only OK opens the
            ' comparison.
            If compareOptions.ShowDialog Then

                ' The comparison window receives only the chosen root nodes and the two settings
                ' objects, not the report files.
                Dim compareWindow As New ComparisonWindow With
                    {
                        .InitialReportRootNodes = compareOptions.InitialRoot,
                        .LaterReportRootNodes = compareOptions.LaterRoot,
                        .ChangesOnly = compareOptions.OnlyShowDifferences,
                        .CompareByAccountName = compareOptions.CompareByAccountName,
                        .IgnoreServerNamesInUncPaths = compareOptions.IgnoreServerNames,
                        .InitialReportSettings = initialReport.Settings,
                        .LaterReportSettings = laterReport.Settings
                    }

                'Release these memory resources
                initialReport = Nothing
                laterReport = Nothing
                ' The options dialog also held both reports, so its references are dropped as well
                ' as the locals.
                compareOptions.InitialReport = Nothing
                compareOptions.LaterReport = Nothing

                ' Modal, so this handler returns only after the comparison window closes.
                compareWindow.ShowDialog()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Toggles listbox item checkboxes on/off when the user double-clicks on the row
    ''' </summary>
    Private Sub TargetDirectoriesListbox_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
        'Only fire if the user has double-clicked on a row (not a scrollbar)
        If e.OriginalSource.GetType IsNot GetType(Microsoft.Windows.Themes.ScrollChrome) Then
            'Just to be safe
            If TargetDirectoriesListbox.SelectedItem IsNot Nothing Then
                ' Items of the target list are CheckableItem objects. Toggling Checked decides
                ' whether the next run includes the folder.
                With CType(TargetDirectoriesListbox.SelectedItem, CheckableItem)
                    ' Flips the current state, so two double-clicks restore it.
                    .Checked = Not .Checked
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' Configures the context menu when it is opened
    ''' </summary>
    Private Sub ResultsTreeContextMenu_Opened(sender As Object, e As RoutedEventArgs)
        ' A failure while setting up the menu is only written to the debug log. The menu still
        ' opens in whatever state it reached.
        Try
            If ResultsTree.SelectedItem Is Nothing Then
                'Just disable everything on the menu
                For Each menuEntry In ResultsTreeContextMenu.Items
                    ' An exact type test: separators and any subclass of MenuItem are left as they
                    ' are.
                    If menuEntry.GetType Is GetType(MenuItem) Then
                        CType(menuEntry, MenuItem).IsEnabled = False
                    End If
                Next
                ' With no node selected, no command applies, so every item stays disabled.
                Exit Sub
            Else
                'Enable all menu items
                For Each menuEntry In ResultsTreeContextMenu.Items
                    If menuEntry.GetType Is GetType(MenuItem) Then
                        CType(menuEntry, MenuItem).IsEnabled = True
                    End If
                Next
            End If

            ' The tree's items are PermissionsTreeNode objects. Any other item type fails the cast
            ' and ends in the catch.
            Dim selectedItem As PermissionsTreeNode = CType(ResultsTree.SelectedItem, PermissionsTreeNode)

            ' Only permission entries carry an account, so the two account copy items are enabled
            ' only for those nodes.
            If selectedItem.IsPermissionsNode Then
                CopyAccountNameMenuItem.IsEnabled = True
                CopyAccountSidMenuItem.IsEnabled = True
            Else
                CopyAccountNameMenuItem.IsEnabled = False
                CopyAccountSidMenuItem.IsEnabled = False
            End If
        Catch ex As Exception
            Log.WriteDebugEntry("Error setting up context menu: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "AppMenu"

    ''' <summary>
    ''' The application menu's Load Report, which uses the same path as the ribbon button.
    ''' </summary>
    Private Sub LoadReportAppMenuBtn_Click(sender As Object, e As RoutedEventArgs)
        LoadReportFile()
    End Sub

    ''' <summary>
    ''' The application menu's Export, which uses the same checks and dialogs as the ribbon button.
    ''' </summary>
    Private Sub ExportReportAppMenuBtn_Click(sender As Object, e As RoutedEventArgs)
        ExportReportToFile()
    End Sub

#End Region

#Region "About Window and updates"

    Private Sub AboutBtn_Click(sender As Object, e As RoutedEventArgs) Handles AboutBtn.Click
        ' Modeless, so the main window stays usable while the About window is open.
        Dim window As New AboutWindow
        window.Show()
    End Sub

    Private Sub CheckForUpdatesBtn_Click(sender As Object, e As RoutedEventArgs) Handles CheckForUpdatesBtn.Click
        ' A check the user asks for is not silent, so errors are shown.
        CheckForUpdates(False)
    End Sub

    Private Sub ConfigProxyBtn_Click(sender As Object, e As RoutedEventArgs) Handles ConfigProxyBtn.Click
        Try
            ' The proxy dialog comes from the updater library; any failure opening it is reported.
            Prinovan.Updater.UpdateManager.ShowProxySettingsDialog()
        Catch ex As Exception
            MessageBox.Show("Error showing proxy settings window: " & ex.Message,
                         "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub CheckForUpdatesOnLaunchChk_Checked(sender As Object, e As RoutedEventArgs) Handles CheckForUpdatesOnLaunchChk.Checked
        ' Skipped while loading and while RefreshUpdateCheckbox sets the box, so only a user's
        ' change is stored.
        If Me.IsLoaded AndAlso _IgnoreUpdateChkChange = False Then
            Try
                ' The stored setting is written first. If that write throws, the in-memory flag
                ' below keeps its old value, although the box stays checked.
                SettingsEditor.CheckForUpdates = True
                CheckForUpdatesOnLaunch = True
            Catch ex As Exception
                MessageBox.Show("Error setting CheckForUpdates registry value: " & ex.Message,
                             "Error Setting Registry Value", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Sub RefreshUpdateCheckbox()
        ' The Checked or Unchecked event fires while IsChecked is being set, so the flag must be
        ' raised before the assignment and lowered after it.
        _IgnoreUpdateChkChange = True
        CheckForUpdatesOnLaunchChk.IsChecked = CheckForUpdatesOnLaunch
        _IgnoreUpdateChkChange = False
    End Sub

    Private Sub CheckForUpdatesOnLaunchChk_Unchecked(sender As Object, e As RoutedEventArgs) Handles CheckForUpdatesOnLaunchChk.Unchecked
        ' Mirrors the Checked handler for the off state.
        If Me.IsLoaded AndAlso _IgnoreUpdateChkChange = False Then
            Try
                SettingsEditor.CheckForUpdates = False
                CheckForUpdatesOnLaunch = False
            Catch ex As Exception
                MessageBox.Show("Error setting CheckForUpdates registry value: " & ex.Message,
                             "Error Setting Registry Value", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If

    End Sub

#End Region

#Region "Command line"

    Private Sub CreateCmdLineBtn_Click(sender As Object, e As RoutedEventArgs) Handles CreateCmdLineBtn.Click
        ' Opens the command-line configuration editor with no file loaded.
        Dim window As New EditCmdConfigWindow
        window.Show()
    End Sub

    Private Sub EditCmdLineBtn_Click(sender As Object, e As RoutedEventArgs) Handles EditCmdLineBtn.Click
        Try
            Dim openFileDlg As New OpenFileDialog With
            {
                .Filter = "XML Files (*.xml)|*.xml"
            }

            ' A nullable result of Nothing or False skips loading.
            If openFileDlg.ShowDialog Then
                Dim configFile As NtfsStandardLibrary.CommandLineConfigFile
                ' A file that cannot be read or parsed ends in the catch below, and no editor
                ' opens.
                configFile = NtfsStandardLibrary.CommandLineConfigFile.LoadFromFile(openFileDlg.FileName)

                Dim window As New EditCmdConfigWindow With
                {
                    .CurrentConfig = configFile
                }
                ' Modeless, like the other command-line windows.
                window.Show()

            End If
        Catch ex As Exception
            MessageBox.Show("Error loading config file: " & ex.Message, "Error Loading File", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub CmdLineHelpBtn_Click(sender As Object, e As RoutedEventArgs) Handles CmdLineHelpBtn.Click
        ' Modeless help window.
        Dim window As New CommandLineHelpWindow
        window.Show()
    End Sub

    ''' <summary>
    ''' Exports the highlighted node and everything below it as a report file of its own.
    ''' </summary>
    Private Sub TreeExportNtprFromHereMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' With nothing highlighted, the menu item does nothing.
            If ResultsTree.SelectedItem IsNot Nothing Then
                If ReportIsRunning Then
                    MessageBox.Show("Please wait for the report to finish running",
                                "Report Running", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Exit Sub
                End If

                ' The same limit as the export options: the free edition exports HTML only.
                If Activation.IsFreeEdition Then
                    MessageBox.Show("The free edition of NTFS Permissions Reporter only allows exporting reports in HTML format",
                                    "Standard Edition Feature", MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit Sub
                End If

                Dim saveDialog As New SaveFileDialog With
                    {
                        .FileName = "NTFS Permissions Report",
                        .Filter = "NTFS Permissions Reports (*.ntpr)|*.ntpr"
                    }

                If saveDialog.ShowDialog = True Then
                    ' Only the NTFS report format is used here. Unlike ExportReportToFile, no
                    ' exclusion flags are passed.
                    Dim exporter As New LoadSaveProgressDialog With
                    {
                        .FilePath = saveDialog.FileName,
                        .ExportOptions = New ExportSettings With {.SelectedFormat = ExportSettings.ExportFormat.Ntpr},
                        .ExportManualRoot = CType(ResultsTree.SelectedItem, PermissionsTreeNode)
                    }
                    ' Modal, so the export finishes before the tree can change again through this
                    ' window.
                    exporter.ShowDialog()
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Error configuring export: " & ex.Message, "Error Exporting", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

#End Region

#Region "Activation"

    Private Sub ActivateBtn_Click(sender As Object, e As RoutedEventArgs) Handles ActivateBtn.Click
        ' Ribbon entry point for activation.
        ActivateProduct()
    End Sub

    Private Sub ActivateAppMenuBtn_Click(sender As Object, e As RoutedEventArgs)
        ' Application menu entry point for activation.
        ActivateProduct()
    End Sub

    Private Sub ActivateProduct()
        Try
            ' An activated copy gets an explanation instead of the activation window.
            If Activation.IsFreeEdition = False Then
                MessageBox.Show(Me, "You are already using the Standard Edition of NTFS Permissions Reporter and " &
                                "do not need to enter a product key again. ",
                                "Already Activated", MessageBoxButton.OK, MessageBoxImage.Information)
            Else
                Dim window As New ActivationWindow
                ' True means the activation window accepted the key. The message asks for a
                ' restart, and nothing here changes the edition flag.
                If window.ShowDialog = True Then
                    MessageBox.Show(Me, "Activation successful. Thank you for purchasing the Standard Edition!" & vbNewLine &
                                    vbNewLine & "Please restart the application for the changes to take effect",
                                    "Activation Successful",
                                    MessageBoxButton.OK, MessageBoxImage.Information)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(Me, "Error encountering during activation: " & ex.Message,
                            "Error Activating", MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try
    End Sub

    Private Sub PurchaseBtn_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Opens the purchase page in the default browser.
            Process.Start("http://www.vendor.example/Software/NtfsReports/Purchase.html")
        Catch ex As Exception
            ' If no browser starts, the message gives the address so the user can open it by hand.
            MessageBox.Show(Me, "Error launching browser: " & ex.Message & vbNewLine & vbNewLine &
                            "Please manually browse to http://www.vendor.example/Software/NtfsReports/Purchase.html",
                                  "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

#End Region

#Region "Window"

    ''' <summary>
    ''' Loads the settings when the window opens, shows the update option and, when it is asked for,
    ''' checks for updates.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' Loaded first so that RefreshUpdateCheckbox and the launch check below read the
            ' loaded update setting. A failed load is reported and the window carries on.
            Core.LoadSettings()
        Catch ex As Exception
            MessageBox.Show("Error loading settings: " & ex.Message, "Error Loading Settings", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        RefreshUpdateCheckbox()
        ' A launch check is silent, so a failure here shows nothing.
        If CheckForUpdatesOnLaunch Then CheckForUpdates(True)
    End Sub

    ''' <summary>
    ''' Other windows of the program that are still open are listed first, unless
    ''' DoNotCheckOpenWindowsOnClose is set: they close with it, or the program stays open. The
    ''' settings are saved as the program closes.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If Not DoNotCheckOpenWindowsOnClose Then
            ' Lists the process's other windows through the native window helper, starting from
            ' this window's handle.
            Dim openWindows As List(Of NativeWindow) = NativeWindow.GetProcessWindows(New Interop.WindowInteropHelper(Me).Handle)
            If openWindows.Count > 0 Then
                Dim dialog As New WindowsStillOpenDialog With {.Owner = Me, .WindowList = openWindows}
                ' Declining in the dialog cancels the close. Settings are then not saved either,
                ' because the method exits first.
                If Not dialog.ShowDialog Then
                    e.Cancel = True
                    Exit Sub
                End If
                ' The user's choice not to be asked again is kept before the settings are saved
                ' below.
                DoNotCheckOpenWindowsOnClose = dialog.NoFuturePromptChk.IsChecked.GetValueOrDefault
                For Each openWindow In openWindows
                    ' Each listed window is closed before the main window goes.
                    openWindow.Close()
                Next
            End If
        End If

        Try
            ' Runs on every close that is not cancelled. A failed save is reported, but the window
            ' still closes.
            Core.SaveSettings()
        Catch ex As Exception
            MessageBox.Show("Error saving settings: " & ex.Message, "Error Saving Settings", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub OnMinimize(sender As Object, e As RoutedEventArgs)
        ' Handler for the window's own minimise button.
        WindowState = WindowState.Minimized
    End Sub

    Private Sub OnMaximize(sender As Object, e As RoutedEventArgs)
        ' The maximise button toggles: maximised returns to normal, and anything else maximises.
        WindowState = If(WindowState = WindowState.Maximized, WindowState.Normal, WindowState.Maximized)
    End Sub

    Private Sub OnClose(sender As Object, e As RoutedEventArgs)
        ' Close raises Closing, so the open-windows check and the settings save run.
        Close()
    End Sub

    ''' <summary>
    ''' The application menu's Exit button.
    ''' </summary>
    Private Sub OnCloseClick(sender As Object, e As RoutedEventArgs)
        ' Closing waits until the click has closed the menu, whose drop-down would otherwise be
        ' listed as a window still open.
        Dispatcher.BeginInvoke(New Action(AddressOf Close))
    End Sub

    Private Sub AppMenuOptionsBtn_Click(sender As Object, e As RoutedEventArgs)
        ' The window is given this window as its owner and shown modally.
        Dim window As New OptionsWindow With {.Owner = Me}
        ' The options window can change the update option that the ribbon's check box shows, and
        ' the table's columns.
        If window.ShowDialog Then
            RefreshUpdateCheckbox()
            ' Rebuilds the table's columns even while the tree is shown, so the table is current
            ' when it next opens.
            RefreshColumns()
        End If
    End Sub

    Private Sub FeedbackBtn_Click(sender As Object, e As RoutedEventArgs) Handles FeedbackBtn.Click
        Try
            ' Opens a new message in the default e-mail program.
            Process.Start("mailto:support@vendor.example?subject=NTFS Permissions Reporter")
        Catch ex As Exception
            ' If no e-mail program starts, the message gives the address to write to by hand.
            MessageBox.Show(Me, "Error launching e-mail program: " & ex.Message & vbNewLine & vbNewLine &
                            "Please send your feedback to support@vendor.example",
                            "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Checks for a newer version through the update service. A silent check, the one at launch,
    ''' reports no errors.
    ''' </summary>
    Private Sub CheckForUpdates(Silent As Boolean)
        Try
            ' The Silent flag is also passed to the update library.
            Prinovan.Updater.UpdateManager.CheckForUpdates(Silent)
        Catch ex As Exception
            ' Only a check the user asked for reports failures; a silent check swallows them.
            If Not Silent Then
                MessageBox.Show("Error checking for updates: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End Try
    End Sub

#End Region

#Region "Error log"

    ''' <summary>
    ''' The splitter above the error log shows only while the log is open.
    ''' </summary>
    Private Sub ErrorExpander_Expanded(sender As Object, e As RoutedEventArgs) Handles ErrorExpander.Expanded
        ' The splitter resizes the log only while the log is open.
        ErrorLogSplitter.Visibility = Visibility.Visible
        RefreshErrorLogHeader()
    End Sub

    Private Sub ErrorExpander_Collapsed(sender As Object, e As RoutedEventArgs) Handles ErrorExpander.Collapsed
        ' Hidden with the log, so the collapsed header cannot be dragged.
        ErrorLogSplitter.Visibility = Visibility.Collapsed
        RefreshErrorLogHeader()
    End Sub

    ''' <summary>
    ''' The error log's header tells what a click on it does and how many errors the log holds.
    ''' </summary>
    Private Sub RefreshErrorLogHeader()
        ' For example, a collapsed log holding 3 errors reads "Show Error Log (3)"; once expanded
        ' it reads "Hide Error Log (3)".
        ErrorLogHeaderLbl.Text = If(ErrorExpander.IsExpanded, "Hide", "Show") & " Error Log (" & ErrorList.Count & ")"
    End Sub

#End Region

#Region "Report settings, run and results"

    ''' <summary>
    ''' The settings of the next report, as the ribbon edits them. A run takes a copy, so editing
    ''' them while a report runs leaves that report as it was.
    ''' </summary>
    Private _CurrentReportSettings As New ReportSettings With {.Filter = NewEmptyFilter()}
    ''' <summary>
    ''' Written only by SetReportRunning, on the UI thread, including when the worker finishes
    ''' through the dispatcher.
    ''' </summary>
    Private ReportIsRunning As Boolean

    ''' <summary>
    ''' The root item of a filter holding the one empty group that every condition goes into.
    ''' </summary>
    Private Shared Function NewEmptyFilter() As FilterItem
        ' The outer item is the tree's invisible root.
        Dim filter As New FilterItem With {.IsRoot = True}
        ' The visible group is also marked IsRoot. It is shown expanded and selected.
        filter.Children.Add(New FilterItem With {.OverrideDisplayText = "Current Filter", .IsExpanded = True, .IsSelected = True, .IsGroup = True, .IsRoot = True})
        Return filter
    End Function

    ''' <summary>
    ''' Loads report settings saved as XML; the ribbon's check boxes then show them.
    ''' </summary>
    Private Sub PromptLoadReportSettings()
        Try
            Dim dialog As New OpenFileDialog With {.Filter = "XML Files (*.xml)|*.xml"}
            If dialog.ShowDialog Then
                ' A file that fails to load ends in the catch, and the current settings stay.
                Dim loaded As ReportSettings = ReportSettings.LoadFromFile(dialog.FileName)
                ' A file without a filter, or with an empty root, gets the default empty filter,
                ' so the filter dialog receives a filter rather than Nothing.
                If loaded.Filter Is Nothing OrElse loaded.Filter.Children.Count = 0 Then loaded.Filter = NewEmptyFilter()
                ' Called on every loaded filter, including the default one, before the settings
                ' are used.
                loaded.Filter.FixParents()
                ' The check boxes' handlers write to the settings being replaced, so the loaded
                ' ones take their place only after the boxes show them.
                GetGroupMembersRibbonChk.IsChecked = loaded.ExpandGroups
                ' Set after the group-members box, because unchecking that box runs its Unchecked
                ' handler, which clears these two. Setting them first would wipe the loaded
                ' values.
                GetNestedGroupMembersRibbonChk.IsChecked = loaded.GetNestedGroupMembers
                GetPrimaryGroupMembersRibbonChk.IsChecked = loaded.GetPrimaryGroupMembers
                GetOwnersRibbonChk.IsChecked = loaded.GetOwner
                GetAccountDetailsRibbonChk.IsChecked = loaded.GetAccountDetails
                ' From here on the ribbon edits the loaded object.
                _CurrentReportSettings = loaded
            End If
        Catch ex As Exception
            MessageBox.Show("Error loading report settings: " & ex.Message, "Error Loading Settings", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub PromptSaveReportSettings()
        Try
            ' Saves the object being edited, with whatever the ribbon and dialogs have changed in
            ' it.
            Core.SaveReportSettings(_CurrentReportSettings)
        Catch ex As Exception
            MessageBox.Show("Error saving report settings: " & ex.Message, "Error Saving Settings", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the report on the checked target folders on a worker thread; the engine's callbacks
    ''' reach the tree, the table and the error log through the dispatcher.
    ''' </summary>
    Private Sub OnRunReportClick(sender As Object, e As RoutedEventArgs)
        ' A click during a run is ignored, so two reports never run from this window at once.
        If ReportIsRunning Then Exit Sub
        ' Only checked folders are reported, by their display text. The list is a new one, so
        ' later edits to the target list do not reach the running report.
        Dim targetPaths = TargetDirectoryList.Where(Function(item) item.Checked).Select(Function(item) item.DisplayText).ToList
        If targetPaths.Count = 0 Then
            MessageBox.Show("Please add at least one directory and check the checkbox next to it before running a report",
                            "No Directories Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        ' The worker receives a deep copy, so it never shares an object with the ribbon's
        ' handlers.
        Dim settings As ReportSettings = _CurrentReportSettings.GetDeepCopy
        ' Set before the thread starts, so a second click is refused by the check above.
        SetReportRunning(True)
        Dim worker As New Thread(Sub()
                                     Try
                                         ' The engine hands its UI updates to this callback.
                                         ' Dispatcher.Invoke runs each one on the UI thread and
                                         ' blocks the worker until it is done.
                                         Core.RunReport(targetPaths, settings, Sub(a) Dispatcher.Invoke(a))
                                     Catch ex As Exception
                                         ' The message box is shown through the dispatcher, so it
                                         ' belongs to the UI thread rather than the worker.
                                         Dispatcher.Invoke(Sub() MessageBox.Show("Error running report: " & ex.Message, "Error Running Report", MessageBoxButton.OK, MessageBoxImage.Error))
                                     End Try
                                     ' Reached whether the run ended normally, was cancelled or
                                     ' failed, so the window returns to idle.
                                     Dispatcher.Invoke(Sub() SetReportRunning(False))
                                 End Sub) With {.IsBackground = True}
        ' A background thread, so a run in progress does not keep the process alive after the
        ' window closes.
        worker.Start()
    End Sub

    ''' <summary>
    ''' While a report runs, the running panel takes the place of the target folders, and only
    ''' Cancel Report is offered of the two report buttons.
    ''' </summary>
    Private Sub SetReportRunning(Running As Boolean)
        ' Only this method sets the flag, and it also switches the panels and buttons to match.
        ReportIsRunning = Running
        ' The progress panel shows only during a run.
        RunningReportPanel.Visibility = If(Running, Visibility.Visible, Visibility.Collapsed)
        DirectoriesGrid.Visibility = If(Running, Visibility.Collapsed, Visibility.Visible)
        StartReportRibbonBtn.IsEnabled = Not Running
        CancelReportRibbonBtn.IsEnabled = Running
        StatusLbl.Text = "Running Report..."
    End Sub

    Private Sub SetCredentials_Click(sender As Object, e As RoutedEventArgs)
        ' The dialog opens with the credentials already set. Both values may be Nothing.
        Dim dialog As New EnterCredentialsDialog With {
            .Username = _CurrentReportSettings.AltCredentialsUsername,
            .Password = _CurrentReportSettings.AltCredentialsPassword
        }
        If dialog.ShowDialog Then
            ' Nothing means the current logon's credentials. A name used is offered again next time.
            _CurrentReportSettings.AltCredentialsUsername = dialog.Username
            _CurrentReportSettings.AltCredentialsPassword = dialog.Password
            ' The comparison ignores case, so "Admin" after "admin" is not remembered twice. A
            ' Nothing username is never added.
            If dialog.Username IsNot Nothing AndAlso Not RememberedUsernames.Contains(dialog.Username, StringComparer.OrdinalIgnoreCase) Then
                RememberedUsernames.Add(dialog.Username)
            End If
        End If
    End Sub

    Private Sub OnSetFilterClick(sender As Object, e As RoutedEventArgs)
        Try
            ' The dialog edits a deep copy of the current filter, not the filter itself.
            Dim filterDialog As New ConfigureFilterWindow With {
                .MainTitle = "Configure Filter",
                .SubTitle = "This filter will determine which directories and permissions entries will be shown in the report",
                .Filter = _CurrentReportSettings.Filter.GetDeepCopy
            }
            ' The dialog edits a copy, so Cancel leaves the filter as it was.
            If filterDialog.ShowDialog Then
                ' On OK the copy replaces the current filter. Any previous reference to the old
                ' filter no longer reaches the settings.
                _CurrentReportSettings.Filter = filterDialog.Filter
            End If
        Catch ex As Exception
            MessageBox.Show("Error configuring filter: " & ex.Message, "Error Configuring Filter", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub OnGetGroupMembersClick(sender As Object, e As RoutedEventArgs)
        ' GetValueOrDefault turns an indeterminate box (Nothing) into False.
        _CurrentReportSettings.ExpandGroups = GetGroupMembersRibbonChk.IsChecked.GetValueOrDefault
    End Sub

    Private Sub OnGetNestedGroupMembersClick(sender As Object, e As RoutedEventArgs)
        ' Reads the box's state after the click, as the other option handlers do.
        _CurrentReportSettings.GetNestedGroupMembers = GetNestedGroupMembersRibbonChk.IsChecked.GetValueOrDefault
    End Sub

    Private Sub OnGetPrimaryGroupMembersClick(sender As Object, e As RoutedEventArgs)
        ' Same pattern: the ribbon box is the source, and the settings object follows it.
        _CurrentReportSettings.GetPrimaryGroupMembers = GetPrimaryGroupMembersRibbonChk.IsChecked.GetValueOrDefault
    End Sub

    Private Sub OnGetOwnersClick(sender As Object, e As RoutedEventArgs)
        ' Owner lookup is stored as an option of the next run.
        _CurrentReportSettings.GetOwner = GetOwnersRibbonChk.IsChecked.GetValueOrDefault
    End Sub

    Private Sub OnGetAccountDetailsClick(sender As Object, e As RoutedEventArgs)
        ' Account details are stored as an option of the next run.
        _CurrentReportSettings.GetAccountDetails = GetAccountDetailsRibbonChk.IsChecked.GetValueOrDefault
    End Sub

    Private Sub OnSetExcludedFoldersClick(sender As Object, e As RoutedEventArgs)
        ' The dialog's level limit and system and reparse switches start from the current
        ' settings.
        Dim excludedDirsDialog As New EditExcludedDirectoriesDialog With {
            .LimitLevels = _CurrentReportSettings.LimitLevels,
            .ExcludeSystem = _CurrentReportSettings.ExcludeSystemDirectories,
            .ExcludeReparse = _CurrentReportSettings.ExcludeReparsePoints
        }
        ' The excluded folders are copied into the dialog's own collection one by one, so Cancel
        ' leaves the settings' list untouched.
        For Each excludedDir In _CurrentReportSettings.ExcludedDirectories
            excludedDirsDialog.ExcludedDirectories.Add(excludedDir)
        Next
        If excludedDirsDialog.ShowDialog Then
            ' ToList stores a new list, not the dialog's collection.
            _CurrentReportSettings.ExcludedDirectories = excludedDirsDialog.ExcludedDirectories.ToList
            _CurrentReportSettings.LimitLevels = excludedDirsDialog.LimitLevels
            _CurrentReportSettings.ExcludeSystemDirectories = excludedDirsDialog.ExcludeSystem
            _CurrentReportSettings.ExcludeReparsePoints = excludedDirsDialog.ExcludeReparse
        End If
    End Sub

    Private Sub OnSetExcludedAccountsClick(sender As Object, e As RoutedEventArgs)
        ' The account picker searches with the report's credentials.
        Dim accountsDialog As New EditExcludedAccountsDialog With {
            .ExcludedAccounts = _CurrentReportSettings.ExcludedAccounts,
            .ExcludeDisabled = _CurrentReportSettings.ExcludeDisabled,
            .ExcludeUnresolvableSids = _CurrentReportSettings.ExcludeUnresolvable,
            .Username = _CurrentReportSettings.AltCredentialsUsername,
            .Password = _CurrentReportSettings.AltCredentialsPassword
        }
        ' Only OK writes the dialog's values back.
        If accountsDialog.ShowDialog Then
            ' Whatever list the dialog exposes becomes the settings' list.
            _CurrentReportSettings.ExcludedAccounts = accountsDialog.ExcludedAccounts
            _CurrentReportSettings.ExcludeDisabled = accountsDialog.ExcludeDisabled
            _CurrentReportSettings.ExcludeUnresolvable = accountsDialog.ExcludeUnresolvableSids
        End If
    End Sub

    Private Sub OnShowSettingsClick(sender As Object, e As RoutedEventArgs)
        ' The summary window receives the live settings object, not a copy.
        Dim window As New ReportSettingsSummaryWindow With {.Owner = Me, .Settings = _CurrentReportSettings}
        window.ShowDialog()
    End Sub

    Private Sub ViewResultsAsTree(sender As Object, e As RoutedEventArgs)
        ' The radio is checked from the markup before the grids exist; the tree shows by default.
        If Not IsLoaded Then Exit Sub
        ' Tree and table are exclusive: one grid shows, and the other is collapsed.
        ResultsTreeGrid.Visibility = Visibility.Visible
        ResultsTableGrid.Visibility = Visibility.Collapsed
    End Sub

    Private Sub ViewResultsAsTable(sender As Object, e As RoutedEventArgs)
        ' Columns are rebuilt each time the table is shown, so it follows the latest column
        ' choice.
        RefreshColumns()
        ResultsTableGrid.Visibility = Visibility.Visible
        ResultsTreeGrid.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' The table shows the columns of Core.VisibleColumns; the path column keeps its icon.
    ''' </summary>
    Private Sub RefreshColumns()
        ' The table's View must be a GridView; another view type fails this cast.
        Dim columns = DirectCast(ResultsListView.View, GridView).Columns
        ' Cleared before re-adding, because the same column objects are reused and could otherwise
        ' appear twice.
        columns.Clear()
        For Each columnType In VisibleColumns
            ' For example, visible columns {FullPath, PrincipalName} give PathColumn then the
            ' AccountCol resource. A column type with no dictionary entry raises an error here.
            columns.Add(If(columnType = PermissionsColumnType.FullPath, PathColumn, UiColumnElements(columnType)))
        Next
    End Sub

    ''' <summary>
    ''' A header click sorts the table by that column, ascending first and the other way on the
    ''' next click of the same header. The path column has no binding of its own and sorts by path.
    ''' </summary>
    Private Sub ResultsListViewHeader_Click(sender As Object, e As RoutedEventArgs)
        ' Clicks on the empty filler header, which has no Column, are ignored.
        Dim header = TryCast(e.OriginalSource, GridViewColumnHeader)
        If header Is Nothing OrElse header.Column Is Nothing Then Exit Sub
        ' Clicking Account sorts ascending, a second click on Account sorts descending, and a
        ' third sorts ascending again. A click on a different header always starts ascending.
        Dim direction = If(header Is _LastColumnClicked AndAlso _LastDirection = ListSortDirection.Ascending, ListSortDirection.Descending, ListSortDirection.Ascending)
        ' A column without a plain DisplayMemberBinding yields Nothing here.
        Dim binding = TryCast(header.Column.DisplayMemberBinding, Data.Binding)
        ResultsListView.Items.SortDescriptions.Clear()
        ' Only one sort applies at a time. The property path of the column's binding names the row
        ' property to sort by.
        ResultsListView.Items.SortDescriptions.Add(New SortDescription(If(binding Is Nothing, "FullPath", binding.Path.Path), direction))
        ' Both remembered values are updated only after the sort is set.
        _LastColumnClicked = header
        _LastDirection = direction
    End Sub

    ''' <summary>
    ''' The options window holds the list of visible columns.
    ''' </summary>
    Private Sub OnShowSelectColumns(sender As Object, e As RoutedEventArgs)
        ' The column choice is made in the options window, which also refreshes the table
        ' afterwards.
        AppMenuOptionsBtn_Click(sender, e)
    End Sub

    Private Sub ContextMenu_OpenInExplorer(sender As Object, e As RoutedEventArgs)
        ' The table's menu acts on the table's selection; the tree's handlers below act on the
        ' tree's.
        OpenInExplorer(ResultsListView.SelectedItem)
    End Sub

    Private Sub ContextMenu_OpenInExplorerProperties(sender As Object, e As RoutedEventArgs)
        ' Opens the selected row's folder in the shell's Properties dialog.
        OpenExplorerProperties(ResultsListView.SelectedItem)
    End Sub

    Private Sub ContextMenu_AddToDirList(sender As Object, e As RoutedEventArgs)
        ' Adds the selected row's folder to the target folders.
        AddToDirList(ResultsListView.SelectedItem)
    End Sub

    Private Sub ContextMenu_CopyPath(sender As Object, e As RoutedEventArgs)
        ' The lambda chooses what text of the row node is copied.
        CopyText(ResultsListView.SelectedItem, Function(node) node.FullPath)
    End Sub

    Private Sub ContextMenu_CopyAccountName(sender As Object, e As RoutedEventArgs)
        ' Copies the account name of the row's principal.
        CopyText(ResultsListView.SelectedItem, Function(node) node.Principal.PrincipalName)
    End Sub

    Private Sub ContextMenu_CopyAccountSid(sender As Object, e As RoutedEventArgs)
        ' Copies the SID of the row's principal.
        CopyText(ResultsListView.SelectedItem, Function(node) node.Principal.Sid)
    End Sub

    Private Sub ContextMenu_SelectDirectoriesColumns(sender As Object, e As RoutedEventArgs)
        ' Opens the options window, where the columns are chosen.
        AppMenuOptionsBtn_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Copy Full Details copies the time, severity, path and message; Copy Error Details the message.
    ''' </summary>
    Private Sub ContextMenu_CopyErrorDetails(sender As Object, e As RoutedEventArgs)
        ' Both copy items share this handler. The sender tells which one was clicked.
        Dim details = TryCast(ErrorLogBox.SelectedItem, ErrorDetails)
        If details Is Nothing Then Exit Sub
        ' Copy Full Details copies a full error line, in the same format the saved log uses.
        SetClipboardText(If(sender Is ErrorLogCopyFullDetailsMenuItem, ErrorLogLine(details), details.Message))
    End Sub

    Private Sub ContextMenu_CopyErrorPath(sender As Object, e As RoutedEventArgs)
        Dim details = TryCast(ErrorLogBox.SelectedItem, ErrorDetails)
        ' With no row selected, nothing is copied.
        If details IsNot Nothing Then SetClipboardText(details.Path)
    End Sub

    Private Shared Function ErrorLogLine(Details As ErrorDetails) As String
        ' Fields are joined by tabs in the order time, severity, path, message, for example
        ' "time<TAB>Error<TAB>path<TAB>message".
        Return String.Join(vbTab, Details.Time, Details.Severity.ToString, Details.Path, Details.Message)
    End Function

    ''' <summary>
    ''' Saves the error log as tab-separated text, one error a line.
    ''' </summary>
    Private Sub SaveErrorLogBtn_Click(sender As Object, e As RoutedEventArgs) Handles SaveErrorLogBtn.Click
        Try
            Dim saveDialog As New SaveFileDialog With {.Filter = "Text Files (*.txt)|*.txt", .FileName = "NTFS Permissions Reporter Errors"}
            If saveDialog.ShowDialog Then
                ' WriteAllLines replaces any existing file and writes the errors in list order.
                File.WriteAllLines(saveDialog.FileName, ErrorList.Select(AddressOf ErrorLogLine))
            End If
        Catch ex As Exception
            MessageBox.Show("Error saving error log: " & ex.Message, "Error Saving File", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the error log's header count, and opens the log on the first error when
    ''' ShowErrorLogOnError is set.
    ''' </summary>
    Private Sub ErrorList_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        ' Runs on every change, including clearing, so the count stays current.
        RefreshErrorLogHeader()
        ' Fires on every change that leaves the list non-empty. Setting IsExpanded runs the
        ' Expanded handler, which refreshes the header again.
        If ShowErrorLogOnError AndAlso ErrorList.Count > 0 Then ErrorExpander.IsExpanded = True
    End Sub

    Private Sub OpenInExplorerMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ' Opens the highlighted tree node's folder in the file browser.
        OpenInExplorer(ResultsTree.SelectedItem)
    End Sub

    Private Sub OpenExplorerPropertiesMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ' Shows the shell Properties dialog for the highlighted tree node's folder.
        OpenExplorerProperties(ResultsTree.SelectedItem)
    End Sub

    Private Sub AddToDirListMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ' Adds the highlighted tree node's folder to the target folders.
        AddToDirList(ResultsTree.SelectedItem)
    End Sub

    Private Sub CopyPathMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ' Copies the highlighted tree node's full path.
        CopyText(ResultsTree.SelectedItem, Function(node) node.FullPath)
    End Sub

    Private Sub CopyAccountNameMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ' CopyAccountNameMenuItem is enabled only for permission entries, as set when the menu
        ' opens.
        CopyText(ResultsTree.SelectedItem, Function(node) node.Principal.PrincipalName)
    End Sub

    Private Sub CopyAccountSidMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ' Enabled under the same rule as the account name copy.
        CopyText(ResultsTree.SelectedItem, Function(node) node.Principal.Sid)
    End Sub

    Private Sub ExpandAllSubMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ' TryCast gives Nothing when nothing is highlighted, and SetExpanded then does nothing.
        SetExpanded(TryCast(ResultsTree.SelectedItem, PermissionsTreeNode), True)
    End Sub

    Private Sub CollapseAllSubMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ' Collapses the highlighted node and everything below it.
        SetExpanded(TryCast(ResultsTree.SelectedItem, PermissionsTreeNode), False)
    End Sub

    ''' <summary>
    ''' Expands or collapses the node and every node below it.
    ''' </summary>
    Private Sub SetExpanded(Node As PermissionsTreeNode, Expanded As Boolean)
        ' Stops the recursion on a missing node.
        If Node Is Nothing Then Exit Sub
        Node.IsExpanded = Expanded
        For Each child In Node.Children
            ' The recursion goes as deep as the tree; each level sets its own node before visiting
            ' its children.
            SetExpanded(child, Expanded)
        Next
    End Sub

    ''' <summary>
    ''' A right click selects the node under the mouse, so that the tree's menu acts on it. Handled
    ''' stops the nodes above it from taking the selection.
    ''' </summary>
    Private Sub Node_MouseRightButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
        ' The handler sits on each TreeViewItem, and the event bubbles from the innermost item
        ' outwards.
        DirectCast(sender, TreeViewItem).IsSelected = True
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The menus of the tree and the table act on the path of the highlighted row; a permission
    ''' entry's path is its folder's, and an information row has none.
    ''' </summary>
    Private Shared Function SelectedPath(SelectedItem As Object) As String
        ' Anything other than a tree node yields an empty path, which every caller treats as
        ' nothing to do.
        Dim node = TryCast(SelectedItem, PermissionsTreeNode)
        Return If(node Is Nothing, String.Empty, node.FullPath)
    End Function

    Private Sub OpenInExplorer(SelectedItem As Object)
        ' Nothing is opened for an empty path.
        If SelectedPath(SelectedItem) = String.Empty Then Exit Sub
        Try
            ' The quotes keep a path with spaces as a single argument to explorer.exe.
            Process.Start("explorer.exe", """" & SelectedPath(SelectedItem) & """")
        Catch ex As Exception
            MessageBox.Show("Error opening the file browser: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub OpenExplorerProperties(SelectedItem As Object)
        If SelectedPath(SelectedItem) = String.Empty Then Exit Sub
        Try
            ' Shows the shell Properties dialog for the folder.
            NativeFileSystem.ShowExplorerProperties(SelectedPath(SelectedItem))
        Catch ex As Exception
            MessageBox.Show("Error showing the folder's properties: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub AddToDirList(SelectedItem As Object)
        ' Nodes without a path are ignored.
        If SelectedPath(SelectedItem) <> String.Empty Then AddTargetDirectory(SelectedPath(SelectedItem))
    End Sub

    ''' <summary>
    ''' Copies a text of the highlighted row; an information row has no path and no account.
    ''' </summary>
    Private Sub CopyText(SelectedItem As Object, Text As Func(Of PermissionsTreeNode, String))
        Dim node = TryCast(SelectedItem, PermissionsTreeNode)
        ' Error information rows are skipped, so nothing is copied for them.
        If node Is Nothing OrElse node.Type = PermissionsTreeNode.PermissionsTreeNodeType.ErrorInformation Then Exit Sub
        SetClipboardText(Text(node))
    End Sub

    Private Shared Sub SetClipboardText(Text As String)
        Try
            ' A busy clipboard, or a Nothing text, makes SetText throw. That failure is reported
            ' instead of escaping the menu handler.
            Clipboard.SetText(Text)
        Catch ex As Exception
            MessageBox.Show("Error copying to the clipboard: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub AddDirectoryButton_Click(sender As Object, e As RoutedEventArgs) Handles AddDirectoryButton.Click
        Dim addDialog As New AddFolderDialog
        ' A nullable Nothing counts as False, so only OK adds folders.
        If addDialog.ShowDialog Then
            For Each selection In addDialog.SelectedPaths
                ' Each chosen path goes through the same duplicate check as a single addition.
                AddTargetDirectory(selection)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Adds a folder to the target folders, checked so that the next report includes it. A folder
    ''' already listed is reported and skipped.
    ''' </summary>
    Private Sub AddTargetDirectory(DirectoryPath As String)
        ' The new item is checked, so the next report includes the folder. Contains relies on
        ' CheckableItem's own equality to find an existing entry.
        Dim newFolder As New CheckableItem With {.Checked = True, .DisplayText = DirectoryPath}
        If TargetDirectoryList.Contains(newFolder) Then
            MessageBox.Show("The specified directory (" & DirectoryPath & ") has already been added to the list of target directories. To use it in the current report, check the checkbox next to that directory", "Directory Already Added", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Else
            TargetDirectoryList.Add(newFolder)
            ' The list is sorted again after each addition.
            TargetDirectoryList.Sort()
        End If
    End Sub

    ''' <summary>
    ''' Removes the highlighted folders (not the checked ones).
    ''' </summary>
    Private Sub RemoveDirectoryBtn_Click(sender As Object, e As RoutedEventArgs) Handles RemoveDirectoryBtn.Click
        If TargetDirectoriesListbox.SelectedItems.Count = 0 Then
            MessageBox.Show("Please select the directory you would like to remove by clicking on the directory path to highlight it", "No Directory Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If
        ' The selection is copied first, because removing items changes SelectedItems while it is
        ' being enumerated.
        For Each selected In TargetDirectoriesListbox.SelectedItems.Cast(Of CheckableItem).ToList
            TargetDirectoryList.Remove(selected)
        Next
    End Sub

    ''' <summary>
    ''' The dialog edits copies of the target folders, which replace them on OK.
    ''' </summary>
    Private Sub ManageDirectoriesBtn_Click(sender As Object, e As RoutedEventArgs) Handles ManageDirectoriesBtn.Click
        Dim dialog As New ManageDirectoriesDialog With {.Owner = Me}
        For Each item In TargetDirectoryList
            ' The dialog gets new items, so Cancel leaves the target list and its check states
            ' unchanged.
            dialog.Directories.Add(New CheckableItem With {.DisplayText = item.DisplayText, .Checked = item.Checked})
        Next
        If dialog.ShowDialog Then
            ' On OK the whole list is replaced by the dialog's items, then sorted.
            TargetDirectoryList.Clear()
            For Each item In dialog.Directories
                TargetDirectoryList.Add(item)
            Next
            TargetDirectoryList.Sort()
        End If
    End Sub

    ''' <summary>
    ''' The details tabs show the highlighted node's folder.
    ''' </summary>
    Private Sub ResultsTree_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles ResultsTree.SelectedItemChanged
        ' A permission entry or an information row leads to its folder, so the tabs always
        ' describe a folder node.
        Dim folder = SelectedFolder()
        ' With nothing highlighted, the tabs keep showing the previous folder.
        If folder Is Nothing Then Exit Sub
        SelectedPathBox.Text = folder.FullPath
        SelectedPermissionsPathBox.Text = folder.FullPath
        OwnerLbl.Text = folder.Owner
        ' The list is kept so that a double-click's row index maps back to the same node.
        _ShownSubFolders = SubFolders(folder)
        ' Each row is a two-string array holding the sub-folder's name and type.
        SubDirectoriesListView.ItemsSource = _ShownSubFolders.Select(Function(child) {child.DisplayText, child.TypeDisplayName}).ToList

        ' Each entry's ticked permissions, one a row, through the converters that turn an entry
        ' into its list of permissions.
        Dim entries = folder.Children.Where(Function(child) child.IsPermissionsNode).ToList
        ' For example, an entry allowing Read and Write gives the rows {entry, "Allow Read"} and
        ' {entry, "Allow Write"}. Permissions neither allowed nor denied are left out.
        SimplePermissionsListView.ItemsSource = (From entry In entries
                                                 From item In CType(New PermissionsToSimplePermissionsListConverter().Convert(entry, Nothing, Nothing, Nothing), List(Of PermissionsEditorItem))
                                                 Where item.Allow OrElse item.Deny
                                                 Select {entry.DisplayText, If(item.Allow, "Allow ", "Deny ") & item.DisplayName}).ToList
        ' The advanced list keeps Allow or Deny in a column of its own, so each row has three
        ' strings.
        AdvancedPermissionsListView.ItemsSource = (From entry In entries
                                                   From item In CType(New PermissionsToAdvancedPermissionsListConverter().Convert(entry, Nothing, Nothing, Nothing), List(Of PermissionsEditorItem))
                                                   Where item.Allow OrElse item.Deny
                                                   Select {entry.DisplayText, If(item.Allow, "Allow", "Deny"), item.DisplayName}).ToList
    End Sub

    ''' <summary>
    ''' The folder of the highlighted node: a permission entry or an information row belongs to the
    ''' folder above it.
    ''' </summary>
    Private Function SelectedFolder() As PermissionsTreeNode
        Dim folder = TryCast(ResultsTree.SelectedItem, PermissionsTreeNode)
        ' Walks up while the node is a permission entry or an information row that has a parent.
        ' For example, an entry under a folder node returns that folder. A top node of either kind
        ' is returned as it is.
        Do While folder IsNot Nothing AndAlso folder.Parent IsNot Nothing AndAlso
            (folder.IsPermissionsNode OrElse folder.Type = PermissionsTreeNode.PermissionsTreeNodeType.ErrorInformation)
            folder = folder.Parent
        Loop
        Return folder
    End Function

    ''' <summary>
    ''' The sub-folders that the Directory tab lists, in its order; a running report may have
    ''' removed some of them from the tree since.
    ''' </summary>
    Private _ShownSubFolders As New List(Of PermissionsTreeNode)

    Private Shared Function SubFolders(Folder As PermissionsTreeNode) As List(Of PermissionsTreeNode)
        ' A sub-folder is any child that is neither a permission entry nor an information row.
        Return Folder.Children.Where(Function(child) Not child.IsPermissionsNode AndAlso child.Type <> PermissionsTreeNode.PermissionsTreeNodeType.ErrorInformation).ToList
    End Function

    ''' <summary>
    ''' A double-click on a sub-folder highlights it in the tree.
    ''' </summary>
    Private Sub SubDirectoriesListView_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles SubDirectoriesListView.MouseDoubleClick
        Dim folder = SelectedFolder()
        ' SelectedIndex is -1 when no row is selected.
        If folder Is Nothing OrElse SubDirectoriesListView.SelectedIndex < 0 Then Exit Sub
        ' The folder is expanded first, so the sub-folder's row is shown when it is selected.
        folder.IsExpanded = True
        ' The index matches _ShownSubFolders, because the list rows were built from it in the same
        ' order.
        _ShownSubFolders(SubDirectoriesListView.SelectedIndex).IsSelected = True
    End Sub

    Private Sub SimplePermissionsRadio_Checked(sender As Object, e As RoutedEventArgs) Handles SimplePermissionsRadio.Checked
        ' The simple and advanced permission lists are exclusive views of the same entries.
        SimplePermissionsListView.Visibility = Visibility.Visible
        AdvancedPermissionsListView.Visibility = Visibility.Collapsed
    End Sub

    Private Sub AdvancedPermissionsRadio_Checked(sender As Object, e As RoutedEventArgs) Handles AdvancedPermissionsRadio.Checked
        ' Shows the advanced list and collapses the simple one.
        AdvancedPermissionsListView.Visibility = Visibility.Visible
        SimplePermissionsListView.Visibility = Visibility.Collapsed
    End Sub

#End Region

#Region "Loaded reports"

    ''' <summary>
    ''' Shows a loaded report in place of the open one: the tree and the table show its results
    ''' (Core's collections), and its settings become those of the open report.
    ''' </summary>
    Private Sub LoadReportToWindow(Report As NtprFile)
        ' Core replaces its shared lists, and the tree and table follow because they are bound to
        ' them.
        Core.OpenReport(Report)
    End Sub

    ''' <summary>
    ''' The error log, cleared with the last run's results, shows its count again.
    ''' </summary>
    Private Sub ReportLoaded()
        ' The header is refreshed after opening, so its count matches the error list as it stands
        ' now.
        RefreshErrorLogHeader()
    End Sub

#End Region

End Class
