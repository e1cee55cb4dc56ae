Imports Prinovan.NtfsPermissions
Imports Prinovan.NtfsPermissions.PermissionsTreeNode
Imports Xunit

Public Class ReportComparerTests

    ''' <summary>
    ''' Builds a folder node named by the last part of its path and attaches the children in
    ''' argument order.
    ''' </summary>
    Friend Shared Function Folder(FullPath As String, Type As PermissionsTreeNodeType, Owner As String, ParamArray Children As PermissionsTreeNode()) As PermissionsTreeNode
        Dim Node As New PermissionsTreeNode(Path.GetFileName(FullPath), FullPath, Type, False) With {.Owner = Owner}
        For Each Child In Children
            Node.Children.Add(Child)
        Next
        Return Node
    End Function

    ''' <summary>
    ''' Sets the principal name and SID separately, so a test can change one and keep the other.
    ''' </summary>
    Friend Shared Function Ace(FolderPath As String, Name As String, Sid As String, Rights As FileSystemRights) As PermissionsTreeNode
        Dim Node As New PermissionsTreeNode(Name, FolderPath, PermissionsTreeNodeType.User, True) With {
            .Permissions = Rights, .AllowOrDeny = True, .ApplyTo = PermissionsReporter.ApplyToOption.ThisFolderSubFoldersAndFiles}
        Node.Principal.PrincipalName = Name
        Node.Principal.Sid = Sid
        Return Node
    End Function

    ''' <summary>
    ''' Runs one comparison and records each ChangeFound event as "Type Path" in the order the
    ''' comparer raises it.
    ''' </summary>
    Private Shared Function Changes(Initial As PermissionsTreeNode(), Later As PermissionsTreeNode(), ChangesOnly As Boolean, Optional ByName As Boolean = False) As String()
        Dim Found As New List(Of String)
        Dim Comparer As New ReportComparer
        ' Item.Path of a permission change is the folder's path, so two changes on R give
        ' identical strings.
        AddHandler Comparer.ChangeFound, Sub(Item) Found.Add(Item.Type.ToString & " " & Item.Path)
        Comparer.Start(New ObservableCollection(Of PermissionsTreeNode)(Initial), New ObservableCollection(Of PermissionsTreeNode)(Later), ChangesOnly, ByName, False, False)
        Return Found.ToArray
    End Function

    Private Const Read = FileSystemRights.ReadAndExecute Or FileSystemRights.Synchronize
    Private Const Modify = FileSystemRights.Modify Or FileSystemRights.Synchronize

    <Fact>
    Public Sub ComparerReportsNewDeletedAndChangedFoldersPermissionsInheritanceAndOwner()
        ' Compared with Later, the root stops inheriting, its owner changes, b goes from Modify to
        ' FullControl, c is added, X stops inheriting, Y goes away and Z appears.
        Dim Initial = Folder("R", PermissionsTreeNodeType.DirectoryComplete, "CORP\ann",
                             Ace("R", "CORP\a", "S-1-5-21-1-1-1-1", Read),
                             Ace("R", "CORP\b", "S-1-5-21-1-1-1-2", Modify),
                             Folder("R\X", PermissionsTreeNodeType.DirectoryComplete, "CORP\ann", Ace("R\X", "CORP\a", "S-1-5-21-1-1-1-1", Read)),
                             Folder("R\Y", PermissionsTreeNodeType.DirectoryComplete, "CORP\ann"))
        Dim Later = Folder("R", PermissionsTreeNodeType.DirectoryNotInheriting, "CORP\bea",
                           Ace("R", "CORP\a", "S-1-5-21-1-1-1-1", Read),
                           Ace("R", "CORP\b", "S-1-5-21-1-1-1-2", FileSystemRights.FullControl),
                           Ace("R", "CORP\c", "S-1-5-21-1-1-1-3", Read),
                           Folder("R\X", PermissionsTreeNodeType.DirectoryNotInheriting, "CORP\ann", Ace("R\X", "CORP\a", "S-1-5-21-1-1-1-1", Read)),
                           Folder("R\Z", PermissionsTreeNodeType.DirectoryComplete, "CORP\ann"))

        ' The expected order puts each folder's own changes before its children's. The rights
        ' change of b shows up as a DeletedPermission plus a NewPermission rather than as a
        ' change. Both new permissions and the new directory follow after all deletions.
        Assert.Equal({"NoLongerInheriting R", "OwnerChanged R", "DeletedPermission R", "NoLongerInheriting R\X", "DeletedDirectory R\Y",
                      "NewPermission R", "NewPermission R", "NewDirectory R\Z"},
                     Changes({Initial}, {Later}, True))
    End Sub

    <Fact>
    Public Sub ComparerReportsSamenessMissingRootsAndMatchesByNameWhenAsked()
        Dim Initial = Folder("\\srv1\data", PermissionsTreeNodeType.DirectoryComplete, "o", Ace("\\srv1\data", "CORP\a", "S-1-5-21-1-1-1-1", Read))
        ' Same account name as in Initial but a different SID.
        Dim Later = Folder("\\srv1\data", PermissionsTreeNodeType.DirectoryComplete, "o", Ace("\\srv1\data", "CORP\a", "S-1-5-21-9-9-9-1", Read))
        Dim Gone = Folder("\\srv1\gone", PermissionsTreeNodeType.DirectoryComplete, "o")

        ' With ByName True the entry matches by name despite the SID, so nothing changed.
        ' ChangesOnly False also reports unchanged items. A root that exists only in Initial is
        ' RootDirectoryMissing.
        Assert.Equal({"DirectoryNoChange \\srv1\data", "PermissionNoChange \\srv1\data", "RootDirectoryMissing \\srv1\gone"},
                     Changes({Initial, Gone}, {Later}, False, ByName:=True))
        ' Matching by SID by default, the old entry reads as deleted and the new one as new.
        Assert.Equal({"DeletedPermission \\srv1\data", "NewPermission \\srv1\data"}, Changes({Initial}, {Later}, True))
    End Sub

End Class
