Imports Infragistics.Windows.Ribbon

Partial Public Class MainWindow
    Inherits XamRibbonWindow

#Region " Menus "
#Region " Main Menu "
#Region " Declarations "
    ''' <summary>
    ''' Each field here matches an element Name in MainWindow.xaml, so renaming one side without the
    ''' other leaves the field unbound. The XAML attaches the Click handlers itself, so WithEvents
    ''' is needed only for Handles clauses.
    ''' </summary>
    Friend WithEvents MainRibbonMenu As XamRibbon
    Friend WithEvents LoadSettingsAppMenuBtn As ButtonTool
    Friend WithEvents ExportSettingsAppMenuBtn As ButtonTool
    ''' <summary>
    ''' LoadReportAppMenuBtn and LoadReportRibbonBtn both call OnLoadReportClick, and the two Export
    ''' Report buttons both call OnExportReportClick, so a change to either handler affects both
    ''' menus.
    ''' </summary>
    Friend WithEvents LoadReportAppMenuBtn As ButtonTool
    Friend WithEvents ExportReportAppMenuBtn As ButtonTool
    Friend WithEvents ActivateAppMenuBtn As ButtonTool
    Friend WithEvents ExitBtn As ButtonTool
    Friend WithEvents AppMenuOptionsBtn As ButtonTool
#End Region

#Region " Home Ribbon "
#Region " Declarations "
    Friend WithEvents HomeRibbonTab As RibbonTabItem
    Friend WithEvents RunReportRibbonGroup As RibbonGroup
    Friend WithEvents StartReportRibbonBtn As ButtonTool
    Friend WithEvents CancelReportRibbonBtn As ButtonTool
    Friend WithEvents CredentialsRibbonBtn As ButtonTool
    Friend WithEvents EditFilterRibbonBtn As ButtonTool
    ''' <summary>
    ''' The XAML sends both Checked and Unchecked of each check box to one handler. A handler must
    ''' therefore read IsChecked rather than assume which way the box changed.
    ''' </summary>
    Friend WithEvents GetGroupMembersRibbonChk As CheckBoxTool
    Friend WithEvents GetNestedGroupMembersRibbonChk As CheckBoxTool
    Friend WithEvents GetPrimaryGroupMembersRibbonChk As CheckBoxTool
    Friend WithEvents GetOwnersRibbonChk As CheckBoxTool
    Friend WithEvents GetAccountDetailsRibbonChk As CheckBoxTool
    Friend WithEvents ExcludeFoldersRibbonBtn As ButtonTool
    Friend WithEvents ExcludeAccountsRibbonBtn As ButtonTool
#End Region
#End Region

#Region " Reports Ribbon "
#Region " Declarations "
    Friend WithEvents ReportsRibbonTab As RibbonTabItem
    Friend WithEvents LoadReportSettingsRibbonBtn As ButtonTool
    Friend WithEvents SaveReportSettingsRibbonBtn As ButtonTool
    Friend WithEvents LoadReportRibbonBtn As ButtonTool
    Friend WithEvents ExportReportRibbonBtn As ButtonTool
    Friend WithEvents CompareReportsRibbonBtn As ButtonTool
#End Region
#End Region

#Region " Command Line Ribbon "
#Region " Declarations "
    Friend WithEvents CmdLineRibbonTab As RibbonTabItem
    Friend WithEvents CreateCmdLineBtn As ButtonTool
    Friend WithEvents EditCmdLineBtn As ButtonTool
    Friend WithEvents CmdLineHelpBtn As ButtonTool
#End Region
#End Region

#Region " Options and Support Ribbon "
#Region " Declarations "
    Friend WithEvents FeedbackBtn As ButtonTool
    Friend WithEvents CheckForUpdatesBtn As ButtonTool
    Friend WithEvents ConfigProxyBtn As ButtonTool
    Friend WithEvents CheckForUpdatesOnLaunchChk As CheckBoxTool
    Friend WithEvents ActivationMenuPanel As RibbonGroup
    Friend WithEvents PurchaseBtn As ButtonTool
    Friend WithEvents ActivateBtn As ButtonTool
    Friend WithEvents AboutBtn As ButtonTool
#End Region
#End Region
#End Region

#End Region
End Class
