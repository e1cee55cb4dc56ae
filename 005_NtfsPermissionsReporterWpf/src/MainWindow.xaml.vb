Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports Prinovan.NtfsPermissions
Imports Infragistics.Windows.Ribbon

Partial Public Class MainWindow
    Inherits XamRibbonWindow


#Region " Main Window / All Views Area "
#Region " Declarations "
    ''' <summary>
    ''' Header-click sort state. This field holds the last header clicked and is Nothing before the
    ''' first click; the direction starts as Ascending.
    ''' </summary>
    Private _LastColumnClicked As GridViewColumnHeader = Nothing
    Private _LastDirection As ListSortDirection = ListSortDirection.Ascending
    ''' <summary>
    ''' Backing field for UiColumnElements. It stays Nothing until the first read succeeds.
    ''' </summary>
    Private _UiColumnElements As Dictionary(Of PermissionsColumnType, GridViewColumn)
    Private _IgnoreUpdateChkChange As Boolean = False
    Private _LastSplitterHeight As GridLength

    Friend WithEvents DirectoriesGridRow As RowDefinition
    Friend WithEvents RunningReportPanel As Grid
    Friend WithEvents StatusLbl As TextBlock
    Friend WithEvents ProgBar As ProgressBar
    Friend WithEvents DirectoriesGrid As Grid
    Friend WithEvents TargetDirectoriesListbox As ListBox
    Friend WithEvents AddDirectoryButton As Button
    Friend WithEvents RemoveDirectoryBtn As Button
    Friend WithEvents ManageDirectoriesBtn As Button
    Friend WithEvents DirectoriesPanelSplitter As GridSplitter
    Friend WithEvents ViewReportSettingsLink As Hyperlink
    Friend WithEvents ResultsViewTreeRadio As RadioButton
    Friend WithEvents ResultsViewTableRadio As RadioButton
    Friend WithEvents ManageColumnsLink As Hyperlink
    Friend WithEvents ErrorLogGridRow As RowDefinition
    Friend WithEvents ResultsTableGrid As Grid
    Friend WithEvents ResultsListView As ListView
    Friend WithEvents TableOpenInExplorerMenuItem As MenuItem
    Friend WithEvents TableOpenExplorerPropertiesMenuItem As MenuItem
    Friend WithEvents TableAddToDirListMenuItem As MenuItem
    Friend WithEvents TableCopyPathMenuitem As MenuItem
    Friend WithEvents TableCopyAccountNameMenuitem As MenuItem
    Friend WithEvents TableCopyAccountSidMenuitem As MenuItem
    Friend WithEvents TableSelectColumnsMenuitem As MenuItem
    Friend WithEvents PathColumn As GridViewColumn
    Friend WithEvents ResultsTreeGrid As Grid
    Friend WithEvents ResultsTree As TreeView
    Friend WithEvents ResultsTreeContextMenu As ContextMenu
    Friend WithEvents OpenInExplorerMenuItem As MenuItem
    Friend WithEvents OpenExplorerPropertiesMenuItem As MenuItem
    Friend WithEvents AddToDirListMenuItem As MenuItem
    Friend WithEvents CopyPathMenuItem As MenuItem
    Friend WithEvents CopyAccountNameMenuItem As MenuItem
    Friend WithEvents CopyAccountSidMenuItem As MenuItem
    Friend WithEvents TreeExportNtprFromHereMenuItem As MenuItem
    Friend WithEvents ExpandAllSubMenuItem As MenuItem
    Friend WithEvents CollapseAllSubMenuItem As MenuItem
    Friend WithEvents DetailsTabControl As TabControl
    Friend WithEvents DirectoryTab As TabItem
    Friend WithEvents SelectedPathBox As TextBox
    Friend WithEvents OwnerLbl As TextBlock
    Friend WithEvents SubDirectoriesListView As ListView
    Friend WithEvents TreeNameCol As GridViewColumn
    Friend WithEvents TreeTypeCol As GridViewColumn
    Friend WithEvents PermissionsTab As TabItem
    Friend WithEvents SelectedPermissionsPathBox As TextBox
    Friend WithEvents SimplePermissionsRadio As RadioButton
    Friend WithEvents AdvancedPermissionsRadio As RadioButton
    Friend WithEvents SimplePermissionsListView As ListView
    Friend WithEvents AdvancedPermissionsListView As ListView
    Friend WithEvents ErrorLogSplitter As GridSplitter
    Friend WithEvents ErrorExpander As Expander
    Friend WithEvents ErrorLogHeaderLbl As TextBlock
    Friend WithEvents SaveErrorLogBtn As Button
    Friend WithEvents ErrorLogBox As ListView
    Friend WithEvents ErrorLogCopyFullDetailsMenuItem As MenuItem
    Friend WithEvents ErrorLogCopyDetailsMenuItem As MenuItem
    Friend WithEvents ErrorLogCopyPathMenuItem As MenuItem
#End Region

    ''' <summary>
    ''' The named controls declared above stay Nothing until InitializeComponent returns, so nothing
    ''' may touch them before this call.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

#Region " Properties "
    ''' <summary>
    ''' Maps each PermissionsColumnType to its GridViewColumn resource. The map is built once on
    ''' first read, and the same instance is returned after that.
    ''' </summary>
    Private ReadOnly Property UiColumnElements As Dictionary(Of PermissionsColumnType, GridViewColumn)
        Get
            ' The map is filled on first read, not at construction, so FindResource runs only
            ' after InitializeComponent has loaded the window's resources. If any step below
            ' throws, the field keeps Nothing and the next read tries again.
            If _UiColumnElements Is Nothing Then
                ' Each key must resolve, or FindResource throws. Each resource must be a
                ' GridViewColumn, or the implicit conversion throws InvalidCastException. A column
                ' type listed twice makes the initializer's Add throw on the duplicate. A type
                ' that is left out has no entry, so indexing the map with it throws
                ' KeyNotFoundException.
                _UiColumnElements = New Dictionary(Of PermissionsColumnType, GridViewColumn) From {
                    {PermissionsColumnType.Path, FindResource("PathCol")},
                    {PermissionsColumnType.PathRelative, FindResource("RelativePathCol")},
                    {PermissionsColumnType.AccountTypeName, FindResource("AccountTypeCol")},
                    {PermissionsColumnType.AccountName, FindResource("AccountCol")},
                    {PermissionsColumnType.AccountDisplayName, FindResource("DisplayNameCol")},
                    {PermissionsColumnType.AccountDescription, FindResource("DescriptionCol")},
                    {PermissionsColumnType.AccountGroupScope, FindResource("GroupScopeCol")},
                    {PermissionsColumnType.AccountFromGroup, FindResource("FromGroupCol")},
                    {PermissionsColumnType.AccountType, FindResource("TypeCol")},
                    {PermissionsColumnType.OwnerName, FindResource("OwnerCol")},
                    {PermissionsColumnType.PermissionSimple, FindResource("PermissionSimpleCol")},
                    {PermissionsColumnType.PermissionApplyTo, FindResource("ApplyToCol")},
                    {PermissionsColumnType.PermissionInherited, FindResource("InheritedCol")},
                    {PermissionsColumnType.AccountSid, FindResource("SidCol")},
                    {PermissionsColumnType.PermissionAdvanced, FindResource("PermissionAdvancedCol")}
                }
            End If
            Return _UiColumnElements
        End Get
    End Property
#End Region
#End Region

End Class
