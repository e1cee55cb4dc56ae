Imports System.Windows
Imports Prinovan.NtfsPermissions
Imports NtfsStandardLibrary
Imports Prinovan.WindowsApi
Imports Microsoft.Win32

''' <summary>
''' Builds or edits a CommandLineConfigFile that either runs a permissions report or compares two
''' .ntpr reports. When CurrentConfig is Nothing, a new file is created.
''' </summary>
Public Class EditCmdConfigWindow

#Region "Private properties"

    Private _CurrentConfig As CommandLineConfigFile
    ''' <summary>
    ''' Sets the order of the format combo. Loaded formats are found by searching this list, so the
    ''' order only affects display.
    ''' </summary>
    Private _FormatList As New Generic.List(Of ExportFormatVM) From {
        New ExportFormatVM(ExportSettings.ExportFormat.Excel2007),
        New ExportFormatVM(ExportSettings.ExportFormat.Excel2003),
        New ExportFormatVM(ExportSettings.ExportFormat.Csv),
        New ExportFormatVM(ExportSettings.ExportFormat.Html),
        New ExportFormatVM(ExportSettings.ExportFormat.HtmlTree),
        New ExportFormatVM(ExportSettings.ExportFormat.Ntpr)}
    Private _CurrentExportSettings As New ExportSettings
    Private _CurrentSmtpSettings As SmtpSettings
    Private _CurrentReportSettings As New ReportSettings
    ''' <summary>
    ''' Bound to TargetDirectoriesListbox in Window_Loaded. As an observable collection, its adds
    ''' and removes show in the list at once.
    ''' </summary>
    Private _Directories As New Prinovan.NtfsPermissions.SortableObservableCollection(Of String)

#End Region 'Private properties

#Region "Public properties"

    ''' <summary>
    ''' If this is an edit of an existing config file, this property is the 
    ''' configuration file to edit.
    ''' </summary>
    Public Property CurrentConfig As CommandLineConfigFile
        Get
            Return _CurrentConfig
        End Get
        Set(value As CommandLineConfigFile)
            _CurrentConfig = value
        End Set
    End Property

#End Region 'Public properties

#Region "Private methods"

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        'Setup for selecting directories and set the initial item in the report settings filter
        ExportFormatCombo.ItemsSource = _FormatList
        TargetDirectoriesListbox.ItemsSource = _Directories
        ' The filter is created before any config is read, so EditFilterBtn always has a filter to
        ' copy. Loading RunReportSettings below replaces it with the file's filter.
        _CurrentReportSettings.Filter = New FilterItem With {.IsRoot = True}
        _CurrentReportSettings.Filter.Children.Add(New FilterItem With {.OverrideDisplayText = "Current Filter", .IsExpanded = True, .IsSelected = True, .IsGroup = True, .IsRoot = True})

        Try

            'Get default values from registry
            _CurrentSmtpSettings = New SmtpSettings
            _CurrentSmtpSettings.Server = SettingsEditor.SmtpServer
            ' A port of 0 means none was saved, so the standard SMTP port 25 is used.
            If SettingsEditor.SmtpPort = 0 Then
                _CurrentSmtpSettings.Port = 25
            Else
                _CurrentSmtpSettings.Port = SettingsEditor.SmtpPort
            End If
            _CurrentSmtpSettings.Sender = SettingsEditor.SmtpFromAddress
            _CurrentSmtpSettings.UseSsl = SettingsEditor.SmtpUseSsl
            _CurrentSmtpSettings.Username = SettingsEditor.SmtpUser
            ' A plain-text password is encrypted into the settings, stored as SmtpPassEnc when none
            ' is stored yet, and then cleared from SettingsEditor.SmtpPass.
            If Not String.IsNullOrEmpty(SettingsEditor.SmtpPass) Then
                _CurrentSmtpSettings.EncryptedPassword = Crypto.EncryptString(SettingsEditor.SmtpPass)
                If String.IsNullOrEmpty(SettingsEditor.SmtpPassEnc) Then SettingsEditor.SmtpPassEnc = _CurrentSmtpSettings.EncryptedPassword
                SettingsEditor.SmtpPass = String.Empty
            End If
            ' A stored encrypted password takes priority over one just encrypted from the
            ' plain-text value above.
            If Not String.IsNullOrEmpty(SettingsEditor.SmtpPassEnc) Then _CurrentSmtpSettings.EncryptedPassword = SettingsEditor.SmtpPassEnc

        Catch ex As Exception
            MessageBox.Show("Error loading saved SMTP settings from registry: " & ex.Message, "Error Loading Settings", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

        If CurrentConfig Is Nothing Then
            Title = "New Command Line Configuration File"
            TitleLbl.Text = "New Command Line Configuration File"
        Else
            'Check whether this config is set to run a report or to compare reports
            If CurrentConfig.RunReport Then
                'If the config is to run a report
                'Load any settings that have already been included in the config XML file
                If CurrentConfig.RunReportSettings IsNot Nothing Then
                    ' This replaces the whole settings object, including the default filter built
                    ' above.
                    _CurrentReportSettings = CurrentConfig.RunReportSettings
                    LoadReportSettingsToWindow()
                End If
                ' With no saved paths the XAML default stays, which is to supply the directories
                ' on the command line.
                If CurrentConfig.TargetPaths IsNot Nothing AndAlso CurrentConfig.TargetPaths.Count > 0 Then
                    ManualPathsRadio.IsChecked = True
                    For Each DirPath In CurrentConfig.TargetPaths
                        _Directories.Add(DirPath)
                    Next
                End If
                If CurrentConfig.ExportOptions IsNot Nothing Then
                    _CurrentExportSettings = CurrentConfig.ExportOptions
                    ' An empty path in the file means the export file is given on the command
                    ' line. SaveBtn writes ExportFilePath only for a hard-coded path, so the two
                    ' stay in step.
                    If String.IsNullOrEmpty(CurrentConfig.ExportFilePath) Then
                        ExportCmdLineRadio.IsChecked = True
                    Else
                        ExportHardCodedRadio.IsChecked = True
                        ExportFilePathBox.Text = CurrentConfig.ExportFilePath
                    End If
                    ' Selects by matching Format rather than by position. If no entry matches, the
                    ' combo stays empty and Save refuses until a format is chosen.
                    For i = 0 To _FormatList.Count - 1
                        If _FormatList(i).Format = _CurrentExportSettings.SelectedFormat Then
                            ExportFormatCombo.SelectedIndex = i
                            Exit For
                        End If
                    Next
                End If
                If CurrentConfig.SendEmail Then
                    ' SMTP settings from the file replace the registry defaults only when present;
                    ' otherwise the defaults loaded above are kept.
                    If CurrentConfig.EmailSettings IsNot Nothing Then _CurrentSmtpSettings = CurrentConfig.EmailSettings
                    EmailChk.IsChecked = True
                    ExportFileEmailSubjectBox.Text = CurrentConfig.EmailSubject
                    ExportFileEmailRecipientBox.Text = CurrentConfig.EmailRecipient
                End If
            ElseIf CurrentConfig.CompareReports Then
                'If the config is to compare reports
                CompareReportsRadio.IsChecked = True
                OnlyDifferencesChk.IsChecked = CurrentConfig.ComparisonOnlyShowDifferences
                InitialFilePathBox.Text = CurrentConfig.ComparisonInitialFile
                LaterFilePathBox.Text = CurrentConfig.ComparisonLaterFile
                ComparisonExportFilePathBox.Text = CurrentConfig.ComparisonExportFilePath
                If CurrentConfig.SendEmail Then
                    If CurrentConfig.EmailSettings IsNot Nothing Then _CurrentSmtpSettings = CurrentConfig.EmailSettings
                    EmailComparisonChk.IsChecked = True
                    ComparisonEmailSubjectBox.Text = CurrentConfig.EmailSubject
                    ComparisonEmailRecipientBox.Text = CurrentConfig.EmailRecipient
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the appropriate report settings to the filter, expand groups and
    ''' get group members boxes. Used when loading settings either from registry
    ''' defaults or Xml configuration files
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadReportSettingsToWindow()
        'Load expand groups, get owner and get account details settings
        ExpandGroupsChk.IsChecked = _CurrentReportSettings.ExpandGroups
        GetAccountDetailsChk.IsChecked = _CurrentReportSettings.GetAccountDetails
        GetNestedGroupMembersChk.IsChecked = _CurrentReportSettings.GetNestedGroupMembers
        GetOwnerChk.IsChecked = _CurrentReportSettings.GetOwner
        GetPrimaryGroupMembersChk.IsChecked = _CurrentReportSettings.GetPrimaryGroupMembers
        'Add new line if you include more settings in the report settings object
    End Sub

    ''' <summary>
    ''' Show settings for running a report, hide compare reports settings
    ''' </summary>
    Private Sub RunReportRadio_Checked(sender As Object, e As RoutedEventArgs) Handles RunReportRadio.Checked
        ' Checked fires while the XAML applies IsChecked="True", before the window has loaded. The
        ' guard keeps this handler from switching panels during that initialization.
        If Me.IsLoaded Then
            CompareReportsGrid.Visibility = Visibility.Hidden
            RunReportTabControl.Visibility = Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Show settings for comparing reports, hide run report settings
    ''' </summary>
    Private Sub CompareReportsRadio_Checked(sender As Object, e As RoutedEventArgs) Handles CompareReportsRadio.Checked
        If Me.IsLoaded Then
            CompareReportsGrid.Visibility = Visibility.Visible
            RunReportTabControl.Visibility = Visibility.Hidden
        End If
    End Sub

    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        Close()
    End Sub

    Private Sub AddDirectoryButton_Click(sender As Object, e As RoutedEventArgs) Handles AddDirectoryButton.Click
        Try
            Dim AddDialog As New AddFolderDialog
            'Display the add folder dialog
            If AddDialog.ShowDialog Then
                'If the user clicked OK, add the folder(s) that they selected in the dialog
                'Only new folders are added
                For Each DirPath In AddDialog.SelectedPaths
                    ' Compared ignoring case, so "C:\Data" and "c:\data" count as one folder.
                    ' Paths loaded from a config file are added without this check.
                    If Not _Directories.Contains(DirPath, StringComparer.CurrentCultureIgnoreCase) Then
                        _Directories.Add(DirPath)
                    End If
                Next
            End If
        Catch ex As Exception
            MessageBox.Show("Error adding new directory to list of target directories: " & ex.Message, _
                            "Error Adding Directory", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub RemoveDirectoryBtn_Click(sender As Object, e As RoutedEventArgs) Handles RemoveDirectoryBtn.Click
        If TargetDirectoriesListbox.SelectedItem IsNot Nothing Then
            _Directories.Remove(CStr(TargetDirectoriesListbox.SelectedItem))
        End If
    End Sub

#Region "Run report settings button events"

    Private Sub ImportReportSettingsBtn_Click(sender As Object, e As RoutedEventArgs) Handles ImportReportSettingsBtn.Click
        Try
            'Load report settings from a saved Xml file
            'Create a new Open file dialog to let the user pick which file to load report settings from
            Dim Dialog As New OpenFileDialog With {.Filter = "XML Files (*.xml)|*.xml"}
            'Display the dialog
            If Dialog.ShowDialog Then
                _CurrentReportSettings = ReportSettings.LoadFromFile(Dialog.FileName)
                'Clear the username and password in case the config file being imported has the username and password set
                'They should not be saved to the CMD file in a format that can be read by other users
                If _CurrentReportSettings IsNot Nothing Then
                    _CurrentReportSettings.AltCredentialsUsername = Nothing
                    _CurrentReportSettings.AltCredentialsEncryptedPassword = Nothing
                End If
                LoadReportSettingsToWindow()
                MessageBox.Show("Report settings successfully imported from file", "Import Complete", MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        Catch ex As Exception
            MessageBox.Show("Error loading file: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ExpandGroupsChk_Unchecked(sender As Object, e As RoutedEventArgs) Handles ExpandGroupsChk.Unchecked
        'Make sure that "Get nested members" and "get primary group members" that aren't in the filter aren't checked
        If Me.IsLoaded Then
            ' Nested and primary-group member lookups apply only to expanded groups, so they are
            ' cleared along with it.
            GetNestedGroupMembersChk.IsChecked = False
            GetPrimaryGroupMembersChk.IsChecked = False
        End If

    End Sub

    Private Sub EditFilterBtn_Click(sender As Object, e As RoutedEventArgs) Handles EditFilterBtn.Click
        Try
            Dim FilterDialog As New ConfigureFilterWindow
            FilterDialog.MainTitle = "Configure Filter"
            FilterDialog.SubTitle = "This filter will determine which directories and permissions entries will be shown in the report"
            ' The dialog works on the copy returned by GetDeepCopy, and the filter is stored only
            ' on OK, so cancelling leaves the current filter as it was.
            FilterDialog.Filter = _CurrentReportSettings.Filter.GetDeepCopy
            If FilterDialog.ShowDialog Then
                _CurrentReportSettings.Filter = FilterDialog.Filter
            End If
        Catch ex As Exception
            MessageBox.Show("Error configuring filter: " & ex.Message, "Error Configuring Filter", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ExcludedDirsBtn_Click(sender As Object, e As RoutedEventArgs) Handles ExcludedDirsBtn.Click
        'Show dialog to edit excluded directories, limit levels and exclude system and reparse points
        Dim ExcludedDirsDialog As New EditExcludedDirectoriesDialog
        ' The dialog gets its own list of the entries. The settings are cleared and refilled only
        ' when the dialog returns OK.
        For Each ExcludedDir In _CurrentReportSettings.ExcludedDirectories
            ExcludedDirsDialog.ExcludedDirectories.Add(ExcludedDir)
        Next
        ExcludedDirsDialog.LimitLevels = _CurrentReportSettings.LimitLevels
        ExcludedDirsDialog.ExcludeSystem = _CurrentReportSettings.ExcludeSystemDirectories
        ExcludedDirsDialog.ExcludeReparse = _CurrentReportSettings.ExcludeReparsePoints
        If ExcludedDirsDialog.ShowDialog Then
            _CurrentReportSettings.ExcludedDirectories.Clear()
            For Each ExcludedDir In ExcludedDirsDialog.ExcludedDirectories
                _CurrentReportSettings.ExcludedDirectories.Add(ExcludedDir)
            Next
            _CurrentReportSettings.LimitLevels = ExcludedDirsDialog.LimitLevels
            _CurrentReportSettings.ExcludeSystemDirectories = ExcludedDirsDialog.ExcludeSystem
            _CurrentReportSettings.ExcludeReparsePoints = ExcludedDirsDialog.ExcludeReparse
        End If
    End Sub

    Private Sub ExcludedAccountsBtn_Click(sender As Object, e As RoutedEventArgs) Handles ExcludedAccountsBtn.Click
        'Show dialog to edit excluded accounts,
        Dim AccountsDialog As New EditExcludedAccountsDialog
        AccountsDialog.ExcludedAccounts = _CurrentReportSettings.ExcludedAccounts
        AccountsDialog.ExcludeDisabled = _CurrentReportSettings.ExcludeDisabled
        AccountsDialog.ExcludeUnresolvableSids = _CurrentReportSettings.ExcludeUnresolvable
        If AccountsDialog.ShowDialog Then
            _CurrentReportSettings.ExcludedAccounts.Clear()
            _CurrentReportSettings.ExcludeDisabled = AccountsDialog.ExcludeDisabled
            _CurrentReportSettings.ExcludeUnresolvable = AccountsDialog.ExcludeUnresolvableSids
            For Each Acc In AccountsDialog.ExcludedAccounts
                _CurrentReportSettings.ExcludedAccounts.Add(Acc)
            Next
        End If
    End Sub

    Private Sub BrowseFileBtn_Click(sender As Object, e As RoutedEventArgs) Handles BrowseFileBtn.Click
        Try
            'Show a Save dialog to let the user pick the file and location where the user would like the results to be saved
            'The filter and extension will be set according to the selected export format
            If ExportFormatCombo.SelectedItem Is Nothing Then
                'Don't allow the user to use a Save dialog if export format hasn't been specified
                MessageBox.Show("Please select the file format that you would like to export to", "No Format Selected", MessageBoxButton.OK, MessageBoxImage.Warning)
                Exit Sub
            End If
            'Determine the selected export format
            Dim Format As ExportSettings.ExportFormat = CType(ExportFormatCombo.SelectedItem, ExportFormatVM).Format
            'Create a Save dialog
            Dim Dialog As New SaveFileDialog
            'Set a default file name
            Dialog.FileName = "NTFS Permissions Report"
            'Set the dialog's filter according to the selected format
            If Format = ExportSettings.ExportFormat.Csv Then
                Dialog.Filter = "CSV Files (*.csv)|*.csv"
            ElseIf Format = ExportSettings.ExportFormat.Html OrElse Format = ExportSettings.ExportFormat.HtmlTree Then
                Dialog.Filter = "HTML Files (*.html)|*.html"
            ElseIf Format = ExportSettings.ExportFormat.Excel2007 Then
                Dialog.Filter = "Excel Files (*.xlsx)|*.xlsx"
            ElseIf Format = ExportSettings.ExportFormat.Excel2003 Then
                Dialog.Filter = "Excel 97-2003 Files (*.xls)|*.xls"
            ElseIf Format = ExportSettings.ExportFormat.Ntpr Then
                Dialog.Filter = "NTFS Permissions Reports (*.ntpr)|*.ntpr"
            End If
            'Display the dialog and populate the file path only if the user clicked OK on the dialog
            If Dialog.ShowDialog Then
                ExportFilePathBox.Text = Dialog.FileName
            End If
        Catch ex As Exception
            MessageBox.Show("Error: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ExportOptionsBtn_Click(sender As Object, e As RoutedEventArgs) Handles ExportOptionsBtn.Click
        If ExportFormatCombo.SelectedItem Is Nothing Then
            'Don't allow the user to set export options if export format hasn't been specified
            MessageBox.Show("Please select the file format that you would like to export to", "No Format Selected", MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        ElseIf CType(ExportFormatCombo.SelectedItem, ExportFormatVM).Format = ExportSettings.ExportFormat.Ntpr Then
            MessageBox.Show("There are no options to be configured for NTPR format exports", _
                            "NTPR Export Format Selected", MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        Else
            'Otherwise, open a dialog for the user to configure export settings for the selected format
            'Depending on the selected format, the dialog will show different options in the Format Specific Options tab
            Dim Dialog As New ExportOptionsDialog
            'Set whether the report will contain expanded groups or not so that the "include members in descendants" setting knows
            'whether it should be shown or not
            Dialog.ReportIncludesMembers = ExpandGroupsChk.IsChecked.Value
            Dialog.SelectedSettings = _CurrentExportSettings
            Dialog.SelectedSettings.SelectedFormat = CType(ExportFormatCombo.SelectedItem, ExportFormatVM).Format
            Dialog.CmdMode = True
            'Display the dialog
            If Dialog.ShowDialog Then
                _CurrentExportSettings = Dialog.SelectedSettings
            End If
        End If
    End Sub

    Private Sub SmtpSettingsBtn_Click(sender As Object, e As RoutedEventArgs) Handles SmtpSettingsBtn.Click
        'Open a dialog to edit the SMTP server settings
        Dim Dialog As New EditSmtpSettingsDialog
        ' The run-report and comparison SMTP buttons both edit the same _CurrentSmtpSettings, so
        ' settings entered in one mode carry into the other.
        Dialog.Settings = _CurrentSmtpSettings
        If Dialog.ShowDialog Then
            _CurrentSmtpSettings = Dialog.Settings
        End If
    End Sub

#End Region 'Run report settings button events

#Region "Compare reports button events"

    Private Sub BrowseInitialFileBtn_Click(sender As Object, e As RoutedEventArgs) Handles BrowseInitialFileBtn.Click
        'Open a dialog to allow the user to pick the initial file to use for comparison
        Dim Dialog As New OpenFileDialog With {.Filter = "NTPR Files (*.ntpr)|*.ntpr"}
        'Populate the file path text box only if the user clicked OK
        If Dialog.ShowDialog Then
            InitialFilePathBox.Text = Dialog.FileName
        End If
    End Sub

    Private Sub BrowseLaterFileBtn_Click(sender As Object, e As RoutedEventArgs) Handles BrowseLaterFileBtn.Click
        'Open a dialog to allow the user to pick the later file to use for comparison
        Dim Dialog As New OpenFileDialog With {.Filter = "NTPR Files (*.ntpr)|*.ntpr"}
        'Populate the file path text box only if the user clicked OK
        If Dialog.ShowDialog Then
            LaterFilePathBox.Text = Dialog.FileName
        End If
    End Sub

    Private Sub ComparisonSmtpSettingsBtn_Click(sender As Object, e As RoutedEventArgs) Handles ComparisonSmtpSettingsBtn.Click
        'Open a dialog to edit the SMTP server settings
        Dim Dialog As New EditSmtpSettingsDialog
        Dialog.Settings = _CurrentSmtpSettings
        If Dialog.ShowDialog Then
            _CurrentSmtpSettings = Dialog.Settings
        End If
    End Sub

    Private Sub ComparisonExportBrowseBtn_Click(sender As Object, e As RoutedEventArgs) Handles ComparisonExportBrowseBtn.Click
        'Show a Save dialog to let the user pick the file and location where the user would like to export results to
        'Only Excel is supported
        Dim Dialog As New SaveFileDialog
        ' Comparison results can only be exported as .xlsx.
        Dialog.Filter = "Excel Files (*.xlsx)|*.xlsx"
        If Dialog.ShowDialog Then
            ComparisonExportFilePathBox.Text = Dialog.FileName
        End If
    End Sub

#End Region 'Compare reports button events

    ''' <summary>
    ''' Wired by the Click attribute in the XAML rather than by a Handles clause, so renaming this
    ''' method means renaming it there too.
    ''' </summary>
    Private Sub PathsHelpLink_Click(sender As Object, e As RoutedEventArgs)
        Dim HelpWin As New CommandLineHelpWindow
        HelpWin.Show()
    End Sub

    Private Sub ExportHelpLink_Click(sender As Object, e As RoutedEventArgs)
        Dim HelpWin As New CommandLineHelpWindow
        HelpWin.Show()
    End Sub

    Private Sub SaveBtn_Click(sender As Object, e As RoutedEventArgs) Handles SaveBtn.Click
        'Get the form data, and check that it is valid, then create and save the xml file
        If Activation.IsFreeEdition Then
            MessageBox.Show("Command line functionality is only available in the Standard Edition of NTFS Permissions Reporter", "Standard Edition Feature", MessageBoxButton.OK, MessageBoxImage.Information)
        Else
            Try
                'Create a new CMD config file
                Dim NewFile As New CommandLineConfigFile
                'Set the required version to this application's version
                NewFile.RequiredCmdVersionString = "2.3.1.0"
                If RunReportRadio.IsChecked Then
                    'Get the RunReport settings
                    If ManualPathsRadio.IsChecked OrElse ManualPathsRadio.IsChecked Is Nothing Then
                        If _Directories.Count = 0 AndAlso ManualPathsRadio.IsChecked IsNot Nothing Then
                            'Don't allow the user to save the config file unless a directory is specified or 
                            'the user wants to manually specify directories at runtime (in which case ManualPathsRadio.IsChecked = Nothing)
                            MessageBox.Show("Please specify at least one directory to report permissions for, or choose to specify the directories at run time via the /paths command line argument", "Invalid Settings Specified", MessageBoxButton.OK, MessageBoxImage.Warning)
                            Exit Sub
                        End If
                    End If
                    If ExportFormatCombo.SelectedItem Is Nothing Then
                        'Export format must be specified
                        MessageBox.Show("Please specify the file format that you would like to export to", "Invalid Settings Specified", MessageBoxButton.OK, MessageBoxImage.Warning)
                        Exit Sub
                    End If
                    ' Written as Not ... = True so that an indeterminate ExportCmdLineRadio still
                    ' requires a path.
                    If String.IsNullOrEmpty(ExportFilePathBox.Text) AndAlso Not ExportCmdLineRadio.IsChecked = True Then
                        'Export file must be specified unless the user wants to specify the export file at runtime
                        MessageBox.Show("Please specify the file that you would like results to be exported to", "Invalid Settings Specified", MessageBoxButton.OK, MessageBoxImage.Warning)
                        Exit Sub
                    End If
                    ' An indeterminate EmailChk skips both e-mail checks without a message.
                    ' Because a Nothing nullable Boolean counts as False at the later If, no
                    ' e-mail settings are written either.
                    If EmailChk.IsChecked OrElse EmailChk.IsChecked Is Nothing Then
                        If String.IsNullOrEmpty(ExportFileEmailSubjectBox.Text) OrElse String.IsNullOrEmpty(ExportFileEmailRecipientBox.Text) OrElse Not ExportFileEmailRecipientBox.Text.Contains("@") Then
                            'New config file must not specify to email, or must have a specified subject and recipient
                            If EmailChk.IsChecked IsNot Nothing Then
                                MessageBox.Show("You have selected to send the results via email but have not specified an email subject or valid recipient email address", "Invalid Settings Specified", MessageBoxButton.OK, MessageBoxImage.Warning)
                                Exit Sub
                            End If
                        End If
                    End If
                    If EmailChk.IsChecked OrElse EmailChk.IsChecked Is Nothing Then
                        If _CurrentSmtpSettings Is Nothing OrElse Not _CurrentSmtpSettings.ValidSettings Then
                            'New config file must not specify to email, or must have valid SMTP server settings
                            If EmailChk.IsChecked IsNot Nothing Then
                                MessageBox.Show("You have selected to send the results via email but have not specified valid SMTP server settings", "Invalid Settings Specified", MessageBoxButton.OK, MessageBoxImage.Warning)
                                Exit Sub
                            End If
                        End If
                    End If
                    'Check that the File path chosen follows the standard file extension for that export format
                    If ExportHardCodedRadio.IsChecked Then
                        ' Runs only for a hard-coded path; a path supplied on the command line is
                        ' not checked here.
                        Select Case CType(ExportFormatCombo.SelectedItem, ExportFormatVM).Format
                            Case ExportSettings.ExportFormat.Csv
                                If Not ExportFilePathBox.Text.EndsWith(".csv", StringComparison.CurrentCultureIgnoreCase) Then
                                    MessageBox.Show("You have selected CSV format but the file path specified does not have a .csv extension", _
                                                    "Invalid Extension", MessageBoxButton.OK, MessageBoxImage.Warning)
                                    Exit Sub
                                End If
                            Case ExportSettings.ExportFormat.Excel2007
                                If Not ExportFilePathBox.Text.EndsWith(".xlsx", StringComparison.CurrentCultureIgnoreCase) Then
                                    MessageBox.Show("You have selected Excel 2007 format but the file path specified does not have a .xlsx extension", _
                                                    "Invalid Extension", MessageBoxButton.OK, MessageBoxImage.Warning)
                                    Exit Sub
                                End If
                            Case ExportSettings.ExportFormat.Excel2003
                                ' ".xlsx" does not end in ".xls", so a 2007-style path is rejected
                                ' here. The comparison ignores case, so "REPORT.XLS" passes.
                                If Not ExportFilePathBox.Text.EndsWith(".xls", StringComparison.CurrentCultureIgnoreCase) Then
                                    MessageBox.Show("You have selected Excel 2003 format but the file path specified does not have a .xls extension", _
                                                    "Invalid Extension", MessageBoxButton.OK, MessageBoxImage.Warning)
                                    Exit Sub
                                End If
                            Case ExportSettings.ExportFormat.Html, ExportSettings.ExportFormat.HtmlTree
                                ' Both HTML formats share this case and accept either .html or
                                ' .htm.
                                If Not ExportFilePathBox.Text.EndsWith(".html", StringComparison.CurrentCultureIgnoreCase) AndAlso Not ExportFilePathBox.Text.EndsWith(".htm", StringComparison.CurrentCultureIgnoreCase) Then
                                    MessageBox.Show("You have selected HTML format  but the file path specified does not have a .html or .htm extension", _
                                                    "Invalid Extension", MessageBoxButton.OK, MessageBoxImage.Warning)
                                    Exit Sub
                                End If
                            Case ExportSettings.ExportFormat.Ntpr
                                If Not ExportFilePathBox.Text.EndsWith(".ntpr", StringComparison.CurrentCultureIgnoreCase) Then
                                    MessageBox.Show("You have selected NTPR format but the file path specified does not have a .ntpr extension", _
                                                    "Invalid Extension", MessageBoxButton.OK, MessageBoxImage.Warning)
                                    Exit Sub
                                End If
                        End Select
                    End If
                    'Set the config file to run a report
                    NewFile.RunReport = True
                    ' When unchecked or indeterminate, TargetPaths is left unset and the
                    ' directories must come from /paths at run time.
                    If ManualPathsRadio.IsChecked Then
                        'If the paths are being specified in the configuration file, add the target paths
                        NewFile.TargetPaths = _Directories.ToList
                    End If
                    'Add the report settings
                    NewFile.RunReportSettings = New ReportSettings
                    NewFile.RunReportSettings.Filter = _CurrentReportSettings.Filter
                    ' IsChecked.Value throws when a box is indeterminate; the outer Catch then
                    ' reports it and nothing is saved. Any box read here must also be loaded in
                    ' LoadReportSettingsToWindow, so that a reopened file shows the same state.
                    NewFile.RunReportSettings.ExpandGroups = ExpandGroupsChk.IsChecked.Value
                    NewFile.RunReportSettings.GetNestedGroupMembers = GetNestedGroupMembersChk.IsChecked.Value
                    NewFile.RunReportSettings.GetPrimaryGroupMembers = GetPrimaryGroupMembersChk.IsChecked.Value
                    NewFile.RunReportSettings.GetOwner = GetOwnerChk.IsChecked.Value
                    NewFile.RunReportSettings.GetAccountDetails = GetAccountDetailsChk.IsChecked.Value
                    'Add the users selected excluded directories, levels and flags
                    NewFile.RunReportSettings.ExcludedDirectories.AddRange(_CurrentReportSettings.ExcludedDirectories)
                    NewFile.RunReportSettings.ExcludeReparsePoints = _CurrentReportSettings.ExcludeReparsePoints
                    NewFile.RunReportSettings.ExcludeSystemDirectories = _CurrentReportSettings.ExcludeSystemDirectories
                    NewFile.RunReportSettings.LimitLevels = _CurrentReportSettings.LimitLevels
                    'Add the users selected excluded accounts and flags
                    NewFile.RunReportSettings.ExcludeDisabled = _CurrentReportSettings.ExcludeDisabled
                    NewFile.RunReportSettings.ExcludeUnresolvable = _CurrentReportSettings.ExcludeUnresolvable
                    NewFile.RunReportSettings.ExcludedAccounts.AddRange(_CurrentReportSettings.ExcludedAccounts)
                    'Add export settings
                    NewFile.ExportOptions = _CurrentExportSettings
                    ' Guarantees an ExportSettings object so that SelectedFormat below can be set.
                    If NewFile.ExportOptions Is Nothing Then NewFile.ExportOptions = New ExportSettings
                    ' The combo decides the format, overriding any format held in the export
                    ' options.
                    NewFile.ExportOptions.SelectedFormat = CType(ExportFormatCombo.SelectedItem, ExportFormatVM).Format
                    'Write the export path and email settings, or leave them out if the user
                    'wants to have those decided at runtime
                    If ExportHardCodedRadio.IsChecked Then NewFile.ExportFilePath = ExportFilePathBox.Text
                    If EmailChk.IsChecked Then
                        NewFile.EmailSettings = _CurrentSmtpSettings
                        NewFile.EmailSubject = ExportFileEmailSubjectBox.Text
                        NewFile.SendEmail = True
                        NewFile.EmailRecipient = ExportFileEmailRecipientBox.Text
                    End If
                    'End of If run report
                ElseIf CompareReportsRadio.IsChecked Then
                    ' Only checks that the paths are not blank; whether the files exist is not
                    ' checked here.
                    If String.IsNullOrWhiteSpace(InitialFilePathBox.Text) OrElse String.IsNullOrWhiteSpace(LaterFilePathBox.Text) Then
                        'Don't allow the user to save the config file unless 2 report files have been chosen for comparison
                        MessageBox.Show("Please enter the full path to the initial report and more recent report that you would like to compare against each other", "Reports Not Specified", _
                                        MessageBoxButton.OK, MessageBoxImage.Warning)
                        Exit Sub
                    End If
                    ' Same rules as the run-report e-mail checks: an indeterminate box skips
                    ' validation and, at the If further down, writes no e-mail settings.
                    If EmailComparisonChk.IsChecked OrElse EmailComparisonChk.IsChecked Is Nothing Then
                        If String.IsNullOrEmpty(ComparisonEmailSubjectBox.Text) OrElse String.IsNullOrEmpty(ComparisonEmailRecipientBox.Text) OrElse Not ComparisonEmailRecipientBox.Text.Contains("@") Then
                            'New config file must not specify to email, or must have a specified subject and recipient
                            If EmailComparisonChk.IsChecked IsNot Nothing Then
                                MessageBox.Show("You have selected to send the results via email but have not specified an email subject or valid recipient email address", "Invalid Settings Specified", MessageBoxButton.OK, MessageBoxImage.Warning)
                                Exit Sub
                            End If
                        End If
                    End If
                    If EmailComparisonChk.IsChecked OrElse EmailComparisonChk.IsChecked Is Nothing Then
                        If _CurrentSmtpSettings Is Nothing OrElse Not _CurrentSmtpSettings.ValidSettings Then
                            'New config file must not specify to email, or must have valid SMTP server settings
                            If EmailComparisonChk.IsChecked IsNot Nothing Then
                                MessageBox.Show("You have selected to send the results via email but have not specified valid SMTP server settings", "Invalid Settings Specified", MessageBoxButton.OK, MessageBoxImage.Warning)
                                Exit Sub
                            End If
                        End If
                    End If
                    If String.IsNullOrWhiteSpace(ComparisonExportFilePathBox.Text) Then
                        'Don't allow the user to save the config file unless an export file has been specified
                        MessageBox.Show("Please enter the file that you would like the comparison results to be exported to", "No Export File Specified", _
                                        MessageBoxButton.OK, MessageBoxImage.Warning)
                        Exit Sub
                    End If
                    'The reports have been selected so set the config file to compare the reports
                    NewFile.CompareReports = True
                    NewFile.ComparisonInitialFile = InitialFilePathBox.Text
                    NewFile.ComparisonLaterFile = LaterFilePathBox.Text
                    NewFile.ComparisonOnlyShowDifferences = OnlyDifferencesChk.IsChecked.Value
                    NewFile.ComparisonExportFilePath = ComparisonExportFilePathBox.Text
                    ' SendEmail is set only here, so an unchecked box leaves it unset.
                    If EmailComparisonChk.IsChecked Then
                        'If the user wants to email the report, save the smtp server settings and email subject and recipient
                        NewFile.SendEmail = True
                        NewFile.EmailSettings = _CurrentSmtpSettings
                        NewFile.EmailSubject = ComparisonEmailSubjectBox.Text
                        NewFile.EmailRecipient = ComparisonEmailRecipientBox.Text
                    End If
                    'End of If compare reports
                End If
                Try
                    Dim FileTarget As String = String.Empty
                    ' An existing config is saved back over the file it came from without asking.
                    ' Only a new file, or one with no FilePath, prompts for a location.
                    If CurrentConfig IsNot Nothing AndAlso Not String.IsNullOrEmpty(CurrentConfig.FilePath) Then
                        FileTarget = CurrentConfig.FilePath
                    End If
                    If String.IsNullOrEmpty(FileTarget) Then
                        'If this is a new config file, let the user pick where to save it
                        Dim SaveDialog As New SaveFileDialog With {.Filter = "XML Files (*.xml)|*.xml", .FileName = "NTFS Permissions Reporter CMD Config"}
                        'Display the dialog
                        If SaveDialog.ShowDialog Then
                            FileTarget = SaveDialog.FileName
                        Else
                            ' Cancelling the save dialog returns without saving and leaves the
                            ' window open with its edits.
                            Exit Sub
                        End If
                    End If
                    NewFile.SaveToFile(FileTarget)
                    MessageBox.Show("Command line configuration successfully saved to file " & FileTarget, "File Saved", MessageBoxButton.OK, MessageBoxImage.Information)
                    ' The window closes only after a successful save; on failure it stays open so
                    ' the user can retry.
                    Close()
                Catch ex As Exception
                    MessageBox.Show("Error saving XML file: " & ex.Message, "Error Saving File", MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            Catch ex As Exception
                MessageBox.Show("Error checking settings and building file: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

#End Region 'Private methods


End Class
