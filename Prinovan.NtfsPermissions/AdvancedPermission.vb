Imports System.Security.AccessControl

''' <summary>
''' One advanced (single) file system right, as offered in the filter's value list.
''' </summary>
<Serializable()>
Public Class AdvancedPermission

    Public Property RawValue As FileSystemRights

    Public Sub New()
    End Sub

    Public Sub New(Permission As FileSystemRights)
        Me.RawValue = Permission
    End Sub

    Public Overrides Function ToString() As String
        Return PermissionsReporter.GetAdvancedPermissionsDescription(Me.RawValue)
    End Function

End Class
