' Ties each PermissionsColumnType to the header text shown for it, and keeps a reverse map from
' older text names back to types so saved column names can be turned into enum values again. A
' PermissionsColumn holds only its type and looks up its text in the shared AllColumns table each
' time DisplayText is read. The enum fixes each member's XML form to its number.
Imports System.Xml.Serialization

Public Class PermissionsColumn

    ''' <summary>
    ''' DisplayText indexes this table directly, so every PermissionsColumnType member needs an
    ''' entry here. It currently lists all 15 members, and removing one would make DisplayText throw
    ''' KeyNotFoundException for that column.
    ''' </summary>
    Public Shared AllColumns As New Dictionary(Of PermissionsColumnType, String) From {
            {PermissionsColumnType.FullPath, "Path"},
            {PermissionsColumnType.RelativePath, "Relative Path"},
            {PermissionsColumnType.PrincipalType, "Account Type"},
            {PermissionsColumnType.PrincipalName, "Account"},
            {PermissionsColumnType.PrincipalDisplayName, "Display Name"},
            {PermissionsColumnType.PrincipalDescription, "Account Description"},
            {PermissionsColumnType.PrincipalGroupScope, "Group Scope"},
            {PermissionsColumnType.FromGroup, "From Group"},
            {PermissionsColumnType.AllowOrDeny, "Type"},
            {PermissionsColumnType.Owner, "Directory Owner"},
            {PermissionsColumnType.SimplePermissions, "Permission (Simple)"},
            {PermissionsColumnType.ApplyTo, "Apply To"},
            {PermissionsColumnType.IsInherited, "Inherited"},
            {PermissionsColumnType.PrincipalSid, "SID"},
            {PermissionsColumnType.AdvancedPermissions, "Permissions (Advanced)"}
        }

    ''' <summary>
    ''' English-language names of fields for fields as they appeared in 1.4.3 and earlier.
    ''' May differentiate from new DisplayText values.
    ''' </summary>
    Public Shared LegacyColumnNameMap As New Dictionary(Of String, PermissionsColumnType) From {
            {"Path", PermissionsColumnType.FullPath},
            {"Relative Path", PermissionsColumnType.RelativePath},
            {"Account Type", PermissionsColumnType.PrincipalType},
            {"Account", PermissionsColumnType.PrincipalName},
            {"Display Name", PermissionsColumnType.PrincipalDisplayName},
            {"Account Description", PermissionsColumnType.PrincipalDescription},
            {"Group Scope", PermissionsColumnType.PrincipalGroupScope},
            {"From Group", PermissionsColumnType.FromGroup},
            {"Type", PermissionsColumnType.AllowOrDeny},
            {"Directory Owner", PermissionsColumnType.Owner},
            {"Permission (Simple)", PermissionsColumnType.SimplePermissions},
            {"Apply To", PermissionsColumnType.ApplyTo},
            {"Inherited", PermissionsColumnType.IsInherited},
            {"SID", PermissionsColumnType.PrincipalSid},
            {"Permissions (Advanced)", PermissionsColumnType.AdvancedPermissions}
        }

    Private _Type As PermissionsColumnType
    Public Property Type As PermissionsColumnType
        Get
            Return _Type
        End Get
        Set(value As PermissionsColumnType)
            _Type = value
        End Set
    End Property

    Public ReadOnly Property DisplayText As String
        Get
            ' The text is looked up on every read, so a column built with
            ' PermissionsColumnType.Owner shows "Directory Owner". An integer outside the enum
            ' cast into Type has no entry and throws.
            Return AllColumns(Type)
        End Get
    End Property

    ''' <summary>
    ''' Nothing checks that columnType is a defined member; an undefined value only fails later,
    ''' when DisplayText is read.
    ''' </summary>
    Public Sub New(columnType As PermissionsColumnType)
        Type = columnType
    End Sub

End Class

''' <summary>
''' Integers are XML serialised as strings - facilitates save/restore for fields with max values >9.
''' </summary>
<Serializable()>
Public Enum PermissionsColumnType
    ''' <summary>
    ''' Every member's XmlEnum text equals its numeric value, so XmlSerializer writes AllowOrDeny as
    ''' "10" rather than its name. These numbers must stay fixed, because they are also what
    ''' SettingsEditor.VisibleColumns stores in the registry.
    ''' </summary>
    <XmlEnum("1")>
    FullPath = 1
    <XmlEnum("2")>
    RelativePath = 2
    <XmlEnum("3")>
    PrincipalType = 3
    <XmlEnum("4")>
    PrincipalName = 4
    <XmlEnum("5")>
    PrincipalDisplayName = 5
    <XmlEnum("6")>
    PrincipalDescription = 6
    <XmlEnum("7")>
    PrincipalSid = 7
    <XmlEnum("8")>
    PrincipalGroupScope = 8
    <XmlEnum("9")>
    FromGroup = 9
    <XmlEnum("10")>
    AllowOrDeny = 10
    <XmlEnum("11")>
    Owner = 11
    <XmlEnum("12")>
    SimplePermissions = 12
    <XmlEnum("13")>
    ApplyTo = 13
    <XmlEnum("14")>
    IsInherited = 14
    <XmlEnum("15")>
    AdvancedPermissions = 15
End Enum
