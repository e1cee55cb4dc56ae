''' <summary>
''' One difference (or sameness) that ReportComparer finds between two reports.
''' </summary>
Public Class ComparisonResultItem

    ''' <summary>
    ''' Members take the default values 0 through 9 in declaration order, so OwnerChanged is 0 and
    ''' NewDirectory is 9; inserting or reordering members changes the number behind each name.
    ''' </summary>
    Public Enum ChangeType
        OwnerChanged
        NowInheriting
        NoLongerInheriting
        DirectoryNoChange
        RootDirectoryMissing
        PermissionNoChange
        DeletedPermission
        DeletedDirectory
        NewPermission
        NewDirectory
    End Enum

    Public Property Type As ChangeType
    Public Property Path As String
    Public Property Details As String

    ''' <summary>
    ''' Maps each change type to a short display label. The Select has no separate case for
    ''' NewDirectory; that label comes from the final branch.
    ''' </summary>
    Public Shared Function GetTypeDisplayText(Type As ChangeType) As String
        Select Case Type
            Case ChangeType.OwnerChanged
                Return "Owner changed"
            Case ChangeType.NowInheriting
                Return "Now inheriting"
            Case ChangeType.NoLongerInheriting
                Return "No longer inheriting"
            Case ChangeType.DirectoryNoChange
                Return "Directory unchanged"
            Case ChangeType.RootDirectoryMissing
                Return "Root directory missing"
            Case ChangeType.PermissionNoChange
                Return "Permission unchanged"
            Case ChangeType.DeletedPermission
                Return "Permission removed"
            Case ChangeType.DeletedDirectory
                Return "Directory removed"
            Case ChangeType.NewPermission
                Return "New permission"
            ' The Else branch covers NewDirectory and also any value outside the enum, so
            ' CType(99, ChangeType) is shown as "New directory".
            Case Else
                Return "New directory"
        End Select
    End Function

End Class
