' Shows a ReportSettings object's values in a summary window and offers to save it. The caller
' must assign Settings before the window loads, because the Loaded handler reads it to fill the
' labels, checkboxes, exclusion lists and filter tree. Save passes that same object to
' Core.SaveReportSettings.
Imports System.Windows

''' <summary>
''' Interaction logic for ReportSettingsSummaryWindow.xaml
''' </summary>
Public Class ReportSettingsSummaryWindow
    Private _Settings As Prinovan.NtfsPermissions.ReportSettings
#Region "init"
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    
#End Region

#Region "properties"
    Public Property Settings As Prinovan.NtfsPermissions.ReportSettings
        Get
            Return _Settings
        End Get
        Set(value As Prinovan.NtfsPermissions.ReportSettings)
            _Settings = value
        End Set
    End Property
#End Region

#Region "events"
    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        Me.Close()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' A Settings value of Nothing fails here with a NullReferenceException.
        Me.AuthorLbl.Text = Me.Settings.Author
        Me.SavedDateLbl.Text = Me.Settings.SavedDate.ToString
        ' Requires Filter to have at least one child. The first child is treated as the filter
        ' root and relabeled by whether it holds any conditions.
        If Me.Settings.Filter.Children(0).Children.Count = 0 Then
            Me.Settings.Filter.Children(0).OverrideDisplayText = "No Filter Specified"
        Else
            Me.Settings.Filter.Children(0).OverrideDisplayText = "Filter"
        End If
        ' With no level limit, the checkbox and number box keep the values set in XAML.
        If Me.Settings.LimitLevels.HasValue Then
            Me.LimitLevelsChk.IsChecked = True
            Me.LevelsNumberBox.Text = Me.Settings.LimitLevels.Value
        End If
        'expand the root item of the filter
        Me.Settings.Filter.Children(0).IsExpanded = True
        Me.FilterTree.ItemsSource = Me.Settings.Filter.Children
        Me.GetOwnerChk.IsChecked = Me.Settings.GetOwner
        Me.GetNestedGroupMembersChk.IsChecked = Me.Settings.GetNestedGroupMembers
        Me.GetPrimaryGroupMembersChk.IsChecked = Me.Settings.GetPrimaryGroupMembers
        Me.ExcludeReparseChk.IsChecked = Me.Settings.ExcludeReparsePoints
        Me.GetAccountDetailsChk.IsChecked = Me.Settings.GetAccountDetails
        Me.ExpandGroupsChk.IsChecked = Me.Settings.ExpandGroups
        Me.ExcludeSystemChk.IsChecked = Me.Settings.ExcludeSystemDirectories
        Me.ExcludedDirBox.ItemsSource = Me.Settings.ExcludedDirectories
        Me.ExcludedAccountsBox.ItemsSource = Me.Settings.ExcludedAccounts
        Me.ExcludeDisabledAccountsChk.IsChecked = Me.Settings.ExcludeDisabled
    End Sub

    Private Sub SaveBtn_Click(sender As Object, e As RoutedEventArgs) Handles SaveBtn.Click
        ' The window stays open after saving; only Cancel closes it.
        Core.SaveReportSettings(Me.Settings)
    End Sub

#End Region

End Class
