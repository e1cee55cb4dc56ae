Imports NtfsPermissionsReporterWpf
Imports Prinovan.NtfsPermissions
Imports Xunit

''' <summary>
''' Runs a report through Core.RunReport as the main window does, with the callbacks' work run in
''' place (Sub(a) a()) instead of through the dispatcher. Mono cannot read an ACL, so every folder
''' is an unreadable ACL for the error log.
''' </summary>
<Collection("Engine")>
Public Class RunReportTests
    Inherits FolderTreeTests

    Private Sub Run(Settings As ReportSettings)
        Core.RunReport({RootPath}, Settings, Sub(a) a())
    End Sub

    Private Shared Function SubFolderNames(Node As PermissionsTreeNode) As String()
        Return Node.Children.Where(Function(c) c.FullPath <> "").Select(Function(c) c.DisplayText).OrderBy(Function(t) t).ToArray
    End Function

    ''' <summary>
    ''' An unreadable folder keeps its error node when unresolvable accounts are excluded, and is
    ''' not counted as a folder that does not inherit.
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ReportFindsTheFoldersAndLogsTheUnreadableAcls(ExcludeUnresolvable As Boolean)
        Dim Settings = WalkRun.NewSettings()
        Settings.ExcludeUnresolvable = ExcludeUnresolvable
        Run(Settings)

        Dim Root = Assert.Single(Core.ReportResults)
        Assert.Equal(RootPath, Root.FullPath)
        Assert.Equal({"a", "b"}, SubFolderNames(Root))
        Dim A = WalkRun.Child(Root, "a")
        Assert.Equal({"a1"}, SubFolderNames(A))
        Assert.Same(Root, A.Parent)
        Assert.False(A.IsLoading)
        Dim AclErrors = Core.ErrorList.Where(Function(e) e.Message.StartsWith("Error enumerating permissions")).ToList
        Assert.Equal({RootPath, Path.Combine(RootPath, "a"), Path.Combine(RootPath, "a", "a1"), Path.Combine(RootPath, "b")},
                     AclErrors.Select(Function(e) e.Path).OrderBy(Function(p) p))
        Assert.All(AclErrors, Sub(e) Assert.Equal(ErrorDetails.ErrorSeverity.MinorError, e.Severity))
        ' Each folder's error node is in the tree and is the table's row for it.
        For Each Folder In {Root, A, WalkRun.Child(A, "a1"), WalkRun.Child(Root, "b")}
            Dim ErrorNode = Folder.Children.Single(Function(c) c.Type = PermissionsTreeNode.PermissionsTreeNodeType.ErrorInformation)
            Assert.Contains(ErrorNode, Core.ReportResultsTable)
            Assert.Equal(PermissionsTreeNode.PermissionsTreeNodeType.DirectoryComplete, Folder.Type)
            Assert.Equal(0, Folder.NumberOfChildrenNotInheriting)
        Next
        Assert.Equal(4, Core.ReportResultsTable.Count)
        Assert.Same(Settings, Core.SettingsForOpenReport)
        Assert.Equal(RootPath, Settings.TargetDirectoriesSummary)
    End Sub

    <Fact>
    Public Sub ARunAfterACancelledOneStartsClear()
        Run(WalkRun.NewSettings())
        Dim ErrorCount = Core.ErrorList.Count
        PermissionsReporter.Cancelled = True
        Run(WalkRun.NewSettings())

        Dim Root = Assert.Single(Core.ReportResults)
        Assert.Equal({"a", "b"}, SubFolderNames(Root))
        Assert.Equal(ErrorCount, Core.ErrorList.Count)
        Assert.Equal(4, Core.ReportResultsTable.Count)
    End Sub

End Class
