Imports Prinovan.NtfsPermissions
Imports Xunit

''' <summary>
''' Runs PermissionsReporter over a folder with the callbacks set as the program sets them, and
''' keeps what they receive. Mono cannot read an ACL, so ReadAcl may hand the walk the entries a
''' folder would have in place of its error node.
''' </summary>
Friend Class WalkRun
    ''' <summary>
    ''' Top-level nodes. A RemoveNodeCallback with a Nothing parent removes from this list, so a
    ''' root the filter rejects disappears from here.
    ''' </summary>
    Public ReadOnly Roots As New ObservableCollection(Of PermissionsTreeNode)
    ''' <summary>
    ''' Nodes in the order AddNodeToTableCallback delivers them, which is the row order of the
    ''' report table.
    ''' </summary>
    Public ReadOnly Table As New List(Of PermissionsTreeNode)
    Public ReadOnly Errors As New List(Of ErrorDetails)
    ''' <summary>
    ''' Root stays referenced here even if the filter removes it from Roots.
    ''' </summary>
    Public Root As PermissionsTreeNode

    Public Sub New(FolderPath As String, Settings As ReportSettings, Optional ReadAcl As Func(Of PermissionsTreeNode, ObservableCollection(Of PermissionsTreeNode), IEnumerable(Of PermissionsTreeNode)) = Nothing)
        ' Settings, callbacks and caches are shared statics. Reset clears the caches and the
        ' Cancelled flag, so each run starts clean; this shared state is why these tests run in
        ' one collection.
        PermissionsReporter.Reset()
        PermissionsReporter.Settings = Settings
        ' The child is linked both ways, so tests can follow Parent back up the tree.
        PermissionsReporter.AddNodeCallback = Sub(Parent, Node)
                                                  Node.Parent = Parent
                                                  Parent.Children.Add(Node)
                                              End Sub
        PermissionsReporter.AddNodesCallback = Sub(Parent, Nodes)
                                                   ' When ReadAcl is given, whatever it returns
                                                   ' replaces the entries the engine produced for that
                                                   ' folder. ToList takes a snapshot before the nodes
                                                   ' are attached.
                                                   For Each Node In If(ReadAcl Is Nothing, Nodes, ReadAcl(Parent, Nodes)).ToList
                                                       Node.Parent = Parent
                                                       Parent.Children.Add(Node)
                                                   Next
                                               End Sub
        PermissionsReporter.RemoveNodeCallback = Sub(Parent, Node)
                                                     ' A Nothing parent means a root. The comparison is
                                                     ' by reference (Is), so only that exact node is
                                                     ' removed, and only its first occurrence.
                                                     Dim List = If(Parent Is Nothing, Roots, Parent.Children)
                                                     For i = 0 To List.Count - 1
                                                         If List(i) Is Node Then List.RemoveAt(i) : Exit For
                                                     Next
                                                 End Sub
        PermissionsReporter.AddNodeToTableCallback = Sub(Node) Table.Add(Node)
        PermissionsReporter.ErrorCallback = Sub(Details) Errors.Add(Details)
        ' The root starts in the loading state with CheckingFilter, which the walk then updates to
        ' its final type and filter status.
        Root = New PermissionsTreeNode(Path.GetFileName(FolderPath), FolderPath, PermissionsTreeNode.PermissionsTreeNodeType.DirectoryLoading, False) With {
            .IsLoading = True, .FilterStatus = FilterItem.FilterMatchStatus.CheckingFilter}
        Roots.Add(Root)
        ' The walk is complete when the constructor returns; the tests read Roots, Table and
        ' Errors straight afterwards.
        Call New PermissionsReporter().RecursiveGetPermissions(Root, 1, FolderPath, True)
    End Sub

    ''' <summary>An empty filter: the root item holding one empty group, as the program builds it.</summary>
    Public Shared Function NewSettings(ParamArray Items As FilterItem()) As ReportSettings
        ' FixIndexes runs once every item is in the group, so it sees the final list.
        Dim Group As New FilterItem With {.IsGroup = True, .IsRoot = True}
        For Each Item In Items
            Group.Children.Add(Item)
        Next
        FilterItem.FixIndexes(Group)
        ' An outer root item wraps the group. With no items the group is empty, and the walk then
        ' keeps every folder, as the level-limit test shows.
        Dim Filter As New FilterItem With {.IsRoot = True}
        Filter.Children.Add(Group)
        Return New ReportSettings With {.Filter = Filter}
    End Function

    Public Shared Function SubFolders(Node As PermissionsTreeNode) As String()
        ' Only folders are kept: permission entries and error nodes are dropped. The names are
        ' sorted, so enumeration order does not matter.
        Return Node.Children.Where(Function(c) Not c.IsPermissionsNode AndAlso c.Type <> PermissionsTreeNode.PermissionsTreeNodeType.ErrorInformation).
            Select(Function(c) c.DisplayText).OrderBy(Function(t) t).ToArray
    End Function

    Public Shared Function Child(Node As PermissionsTreeNode, Name As String) As PermissionsTreeNode
        ' Single throws when no child, or more than one, has the name, so a missing or duplicated
        ' folder fails the test.
        Return Node.Children.Single(Function(c) c.DisplayText = Name)
    End Function
End Class

''' <summary>A folder tree a\a1 and b for a test to walk; deleted after it.</summary>
Public MustInherit Class FolderTreeTests
    Implements IDisposable

    ''' <summary>
    ''' The path is protected so derived tests can hand it to WalkRun.
    ''' </summary>
    Protected ReadOnly RootPath As String = Path.Combine(Path.GetTempPath(), "walk-" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        ' One CreateDirectory call makes both "a" and its subfolder "a1".
        Directory.CreateDirectory(Path.Combine(RootPath, "a", "a1"))
        Directory.CreateDirectory(Path.Combine(RootPath, "b"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The delete is recursive, so the whole tree is removed whatever the walk left behind.
        Directory.Delete(RootPath, True)
    End Sub
End Class

''' <summary>
''' This collection shares PermissionsReporter's static state with FilterTests, so xUnit does not
''' run the two in parallel.
''' </summary>
<Collection("Engine")>
Public Class EngineWalkTests
    Inherits FolderTreeTests

    <Fact>
    Public Sub WalkHonoursTheLevelLimitAndExcludedFolders()
        Dim Limited = WalkRun.NewSettings()
        ' With a limit of 1 the root's subfolders are listed, but "a1" under "a" is not.
        Limited.LimitLevels = 1
        Dim Run As New WalkRun(RootPath, Limited)
        Assert.Equal({"a", "b"}, WalkRun.SubFolders(Run.Root))
        Assert.Empty(WalkRun.SubFolders(WalkRun.Child(Run.Root, "a")))

        Dim Excluding = WalkRun.NewSettings()
        ' The name exclusion is written "A1" yet still drops "a1", so name matching ignores case.
        ' The path exclusion drops "b" by its full path.
        Excluding.ExcludedDirectories.Add(New ExcludedDirectory With {.Path = "A1", .Type = ExcludedDirectory.ExcludedDirectoryType.DirectoryName})
        Excluding.ExcludedDirectories.Add(New ExcludedDirectory With {.Path = Path.Combine(RootPath, "b"), .Type = ExcludedDirectory.ExcludedDirectoryType.Path})
        Run = New WalkRun(RootPath, Excluding)
        Assert.Equal({"a"}, WalkRun.SubFolders(Run.Root))
        Assert.Empty(WalkRun.SubFolders(WalkRun.Child(Run.Root, "a")))
    End Sub

    <Fact>
    Public Sub CancelStopsTheWalkAtTheNextFolder()
        ' The callback sets Cancelled on the first folder whose entries are read, which is the
        ' root. Each subfolder after that is refused.
        Dim Run As New WalkRun(RootPath, WalkRun.NewSettings(),
                               Function(Folder, Nodes)
                                   PermissionsReporter.Cancelled = True
                                   Return Nodes
                               End Function)
        For Each Name In {"a", "b"}
            Dim Folder = WalkRun.Child(Run.Root, Name)
            ' Each cancelled subfolder becomes DirectoryError, with a single child carrying the
            ' cancellation text.
            Assert.Equal(PermissionsTreeNode.PermissionsTreeNodeType.DirectoryError, Folder.Type)
            Assert.Equal("User cancelled report", Assert.Single(Folder.Children).DisplayText)
        Next
        ' Only one such error is recorded, even though two folders were cancelled.
        Assert.Equal(1, Run.Errors.Where(Function(e) e.Message.StartsWith("Error enumerating permissions")).Count)
    End Sub

    <Fact>
    Public Sub ResetClearsTheAccountCachesBetweenRuns()
        ' A value is seeded under the same key in both caches, so Reset has something to clear.
        PermissionsReporter.GroupMemberCache("S-1-5-21-1-2-3-513") = New List(Of SecurityPrincipalDetails)
        PermissionsReporter.PrimaryGroupMemberCache("S-1-5-21-1-2-3-513") = New List(Of SecurityPrincipalDetails)
        PermissionsReporter.Cancelled = True
        ' Reset must empty both caches and clear Cancelled, which a previous cancelled run would
        ' otherwise leave set.
        PermissionsReporter.Reset()
        Assert.Empty(PermissionsReporter.GroupMemberCache)
        Assert.Empty(PermissionsReporter.PrimaryGroupMemberCache)
        Assert.False(PermissionsReporter.Cancelled)
    End Sub

End Class
