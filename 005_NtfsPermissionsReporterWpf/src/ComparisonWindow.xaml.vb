Imports System.Collections.ObjectModel
Imports Prinovan.NtfsPermissions

''' <summary>
''' Shows the changes between two reports.
''' </summary>
Public Class ComparisonWindow

    ' Placeholder: issue 10 (Compare two reports) runs ReportComparer here and lists its changes.
    Public Property InitialReportRootNodes As ObservableCollection(Of PermissionsTreeNode)
    Public Property LaterReportRootNodes As ObservableCollection(Of PermissionsTreeNode)
    Public Property ChangesOnly As Boolean
    Public Property CompareByAccountName As Boolean
    Public Property IgnoreServerNamesInUncPaths As Boolean
    Public Property InitialReportSettings As ReportSettings
    Public Property LaterReportSettings As ReportSettings

End Class
