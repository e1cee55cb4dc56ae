' Wraps one SimplePermission value so it can be listed or bound as an object. Its Description and
' ToString both return the text that GetSimplePermissionsDescriptionFromEnum gives for that value.
Imports Prinovan.NtfsPermissions.PermissionsReporter

''' <summary>
''' Wrapper to expose PermissionsReporter.SimplePermission to controls requiring a public class.
''' </summary>
<Serializable()>
Public Class SimplePermissionItem

    Private _Permission As SimplePermission
    Public Property Permission As SimplePermission
        Get
            Return _Permission
        End Get
        Set(value As SimplePermission)
            _Permission = value
        End Set
    End Property

    Public ReadOnly Property Description As String
        Get
            Return GetSimplePermissionsDescriptionFromEnum(Permission)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Description
    End Function

    ''' <summary>
    ''' This lets the type be created before Permission is set, which then holds the enum's default
    ''' value.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(PermissionValue As SimplePermission)
        Permission = PermissionValue
    End Sub

End Class
