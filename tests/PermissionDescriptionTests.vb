Imports Prinovan.NtfsPermissions
Imports Prinovan.NtfsPermissions.PermissionsReporter
Imports Xunit

Public Class PermissionDescriptionTests

    ''' <summary>
    ''' Builds a User node marked as allow that carries only the given rights and apply-to scope, so
    ''' its description properties can be read without running a report.
    ''' </summary>
    Private Shared Function Described(Rights As FileSystemRights, ApplyTo As ApplyToOption) As PermissionsTreeNode
        Return New PermissionsTreeNode("x", "x", PermissionsTreeNode.PermissionsTreeNodeType.User, True) With {.Permissions = Rights, .ApplyTo = ApplyTo, .AllowOrDeny = True}
    End Function

    <Fact>
    Public Sub SimpleDescriptionsFollowTheSecurityTab()
        Dim All = ApplyToOption.ThisFolderSubFoldersAndFiles
        Assert.Equal("Full Control", Described(FileSystemRights.FullControl, All).SimplePermissionsDescription)
        ' Adding Synchronize to Modify still yields plain "Modify", so Synchronize never pushes a
        ' set into "Special".
        Assert.Equal("Modify", Described(FileSystemRights.Modify Or FileSystemRights.Synchronize, All).SimplePermissionsDescription)
        ' TakeOwnership goes beyond Modify, so the leftover right is reported as ", Special" after
        ' the named level.
        Assert.Equal("Modify, Special", Described(FileSystemRights.Modify Or FileSystemRights.TakeOwnership, All).SimplePermissionsDescription)
        Assert.Equal("Read and Execute, Write", Described(FileSystemRights.ReadAndExecute Or FileSystemRights.Write Or FileSystemRights.Synchronize, All).SimplePermissionsDescription)
        ' The same ReadAndExecute mask gets its name from the scope: folders and subfolders only
        ' give "List Folder Contents", while this folder only falls to "Special" on the next line.
        Assert.Equal("List Folder Contents", Described(FileSystemRights.ReadAndExecute, ApplyToOption.ThisFolderAndSubFolders).SimplePermissionsDescription)
        Assert.Equal("Special", Described(FileSystemRights.ReadAndExecute, ApplyToOption.ThisFolderOnly).SimplePermissionsDescription)
        Assert.Equal("Read, Special", Described(FileSystemRights.Read Or FileSystemRights.Delete, All).SimplePermissionsDescription)
    End Sub

    <Fact>
    Public Sub AdvancedDescriptionsNameSingleRightsOnly()
        Assert.Equal("List Folder / Read Data", GetAdvancedPermissionsDescription(FileSystemRights.ReadData))
        ' Read is a combination of several flags, so the single-right lookup finds no match.
        Assert.Equal("Unrecognised Permission", GetAdvancedPermissionsDescription(FileSystemRights.Read))
        ' The node's advanced description splits that combination into its single rights, joined
        ' by commas.
        Assert.Equal("List Folder / Read Data, Read Attributes, Read Extended Attributes, Read Permissions",
                     Described(FileSystemRights.Read, ApplyToOption.ThisFolderOnly).AdvancedPermissionsDescription)
    End Sub

    <Fact>
    Public Sub GenericRightsMapToFileSystemRights()
        ' Expected results are given as raw masks.
        Assert.Equal(CType(&H1200A9, FileSystemRights), MapGenericRightsToFileSystemRights(GenericRights.GENERIC_READ Or GenericRights.GENERIC_EXECUTE))
        Assert.Equal(FileSystemRights.FullControl, MapGenericRightsToFileSystemRights(GenericRights.GENERIC_ALL))
        Assert.Equal(CType(&H120116, FileSystemRights), MapGenericRightsToFileSystemRights(GenericRights.GENERIC_WRITE))
        ' Modify is passed where generic rights are expected, and the mapping is expected to give
        ' zero.
        Assert.Equal(CType(0, FileSystemRights), MapGenericRightsToFileSystemRights(FileSystemRights.Modify))
    End Sub

End Class
