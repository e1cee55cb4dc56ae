' Options dialog that copies application-wide settings from the shared Core and Log state into
' checkboxes and a column list when the window loads, and writes them back when OK is pressed.
' Loading builds one checkable entry per key in PermissionsColumn.AllColumns, ticking those found
' in Core.VisibleColumns. OK rebuilds VisibleColumns from the ticked entries and then calls
' Core.SaveSettings. Cancel only sets DialogResult to False, so it leaves Core unchanged.
' StartOnTab has to be set before the window loads for it to take effect.
Imports System.Windows
Imports Prinovan.NtfsPermissions

Public Class OptionsWindow

    Enum Tab
        General
        Email
        Performance
    End Enum

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Read once in Window_Loaded, where only Performance selects a tab; any other value leaves the
    ''' tab chosen by the markup.
    ''' </summary>
    Property StartOnTab As Tab = Tab.General

    ''' <summary>
    ''' Backs VisibleColumnsListbox, and its Checked flags are what OK writes back to
    ''' Core.VisibleColumns.
    ''' </summary>
    Private _Columns As New List(Of CheckableColumn)

    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click

        Try

            Core.ThrottleCpuUsage = ThrottleCpuChk.IsChecked
            Core.AddDriveLettersOnLaunch = AddDriveLettersChk.IsChecked
            Core.ExpandGroupMembersByDefault = AutoExpandGroupsChk.IsChecked
            Core.CheckForUpdatesOnLaunch = UpdatesChk.IsChecked
            Core.ShowErrorLogOnError = ShowErrorLogChk.IsChecked
            Core.CachePrincipalDetails = CacheAccountsChk.IsChecked
            Core.NoPermissionColours = NoColoursChk.IsChecked
            ' The checkbox asks whether to check open windows, while the setting stores the
            ' opposite, so the value is negated here and again when loading.
            Core.DoNotCheckOpenWindowsOnClose = Not CheckOpenWindowsChk.IsChecked
            Core.LocalMachineSidLookups = LocalMachineSidLookupChk.IsChecked
            Core.HideExcludedPermissionsFromTree = HideExcludedFromTreeChk.IsChecked
            Core.CacheGroupMembership = CacheGroupMembershipChk.IsChecked
            Core.AutoExpandRootFolders = AutoExpandRootFoldersChk.IsChecked
            Core.EveryoneSidMatchesPrincipalFilter = EveryoneFilterChk.IsChecked
            ' Refilled in the order of AllColumns keys, so unticking every column leaves
            ' VisibleColumns empty.
            Core.VisibleColumns.Clear()
            For Each col In _Columns
                If col.Checked Then Core.VisibleColumns.Add(col.ColumnType)
            Next
            Log.DebugEnabled = DebugChk.IsChecked
            ' Saving happens only after every property is assigned; if an earlier step throws, the
            ' values already assigned stay in Core without being saved.
            Core.SaveSettings()

        Catch ex As Exception
            MessageBox.Show("Error saving settings: " & ex.Message, "Error Saving Settings", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

        ' Also reached after a save error, so the dialog still closes as accepted once the message
        ' is dismissed.
        DialogResult = True

    End Sub

    Private Sub MainTabControl_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles MainTabControl.SelectionChanged

        ' Child selector controls raise the same routed SelectionChanged event, so only changes
        ' coming from the tab control itself are handled, and selection made before loading
        ' finishes is ignored.
        If Not IsLoaded OrElse e.Source IsNot MainTabControl Then Exit Sub

        ' A tab with no matching branch keeps the previous heading and image.
        If GeneralTab.IsSelected Then
            TitleLbl.Text = "General Settings"
            MainImage.Source = New Media.Imaging.BitmapImage(New Uri("\..\Images\window_config_48.png", UriKind.Relative))
        ElseIf PerformanceTab.IsSelected Then
            TitleLbl.Text = "Performance Settings"
            MainImage.Source = New Media.Imaging.BitmapImage(New Uri("\..\Images\application_list_config_48.png", UriKind.Relative))
        ElseIf UpdateTab.IsSelected Then
            TitleLbl.Text = "Update Settings"
            MainImage.Source = New Media.Imaging.BitmapImage(New Uri("\..\Images\world_config_48.png", UriKind.Relative))
        End If

    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' A column key missing from AllColumns never gets an entry, so it drops out of
            ' VisibleColumns on OK.
            For i = 0 To PermissionsColumn.AllColumns.Keys.Count - 1
                Dim id = PermissionsColumn.AllColumns.Keys(i)
                _Columns.Add(New CheckableColumn(id, Core.VisibleColumns.Contains(id)))
            Next
            VisibleColumnsListbox.ItemsSource = _Columns
            AddDriveLettersChk.IsChecked = Core.AddDriveLettersOnLaunch
            AutoExpandRootFoldersChk.IsChecked = Core.AutoExpandRootFolders
            AutoExpandGroupsChk.IsChecked = Core.ExpandGroupMembersByDefault
            UpdatesChk.IsChecked = Core.CheckForUpdatesOnLaunch
            ShowErrorLogChk.IsChecked = Core.ShowErrorLogOnError
            LocalMachineSidLookupChk.IsChecked = Core.LocalMachineSidLookups
            CheckOpenWindowsChk.IsChecked = Not Core.DoNotCheckOpenWindowsOnClose
            EveryoneFilterChk.IsChecked = Core.EveryoneSidMatchesPrincipalFilter
            CacheAccountsChk.IsChecked = Core.CachePrincipalDetails
            ThrottleCpuChk.IsChecked = Core.ThrottleCpuUsage
            HideExcludedFromTreeChk.IsChecked = Core.HideExcludedPermissionsFromTree
            NoColoursChk.IsChecked = Core.NoPermissionColours
            CacheGroupMembershipChk.IsChecked = Core.CacheGroupMembership
            DebugChk.IsChecked = Log.DebugEnabled
        Catch ex As Exception
            MessageBox.Show("Error loading settings: " & ex.Message, "Error Loading Settings", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        ' Placed after the Try block so the requested tab is still selected when loading settings
        ' fails.
        If Me.StartOnTab = OptionsWindow.Tab.Performance Then Me.PerformanceTab.IsSelected = True
    End Sub

    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        Me.DialogResult = False
    End Sub

    Private Sub ProxyBtn_Click(sender As Object, e As RoutedEventArgs) Handles ProxyBtn.Click
        Try
            ' Errors from the proxy dialog are shown as a warning and leave this window open.
            Prinovan.Updater.UpdateManager.ShowProxySettingsDialog()
        Catch ex As Exception
            MessageBox.Show("Proxy configuration error: " & ex.Message, "Proxy Config Error", MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try
    End Sub

    Private Sub ViewLogsLnk_Click(sender As Object, e As RoutedEventArgs)
        Core.OpenLogFileLocation()
    End Sub


End Class
