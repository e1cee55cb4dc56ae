Imports System.DirectoryServices.AccountManagement
Imports System.Security.Principal
Imports Prinovan.NtfsPermissions.PermissionsReporter

''' <summary>
''' Stores properties for objects such as users and groups.
''' </summary>
<Serializable()>
Public Class SecurityPrincipalDetails
    Implements IEquatable(Of SecurityPrincipalDetails)

#Region "--- Inner types ---"

    ''' <summary>
    ''' The numbers have gaps and are set explicitly. Serialized instances keep the number, so
    ''' changing one changes what saved data reads back as.
    ''' </summary>
    Public Enum PrincipalType
        NotSet = 0
        User = 4
        [Group] = 5
        Computer = 6
        Unknown = 7
        Other = 8
        DisabledUser = 13
        DisabledComputer = 14

    End Enum

#End Region

#Region "--- Member variables ---"

    ''' <summary>
    ''' No initializer, so a new instance has type NotSet (0) until a caller assigns one.
    ''' </summary>
    Private _Type As PrincipalType
    Private _DisplayName As String = String.Empty
    Private _Description As String = String.Empty
    Private _AccountName As String = String.Empty
    Private _IsEmptyGroup As Boolean
    Private _Sid As String = String.Empty
    Private _GroupScope As GroupScopeOption = GroupScopeOption.Unknown

    ''' <summary>
    ''' This field is left out of both binary and XML serialization, so after deserializing it
    ''' is Nothing. SidObject rebuilds it from Sid on first read.
    ''' </summary>
    <NonSerialized()>
    <Xml.Serialization.XmlIgnore>
    Private _SidObject As SecurityIdentifier = Nothing 'set this to null

    ''' <summary>
    ''' Starts as True, so a new instance counts as unresolved until a caller explicitly clears
    ''' the flag.
    ''' </summary>
    Private _NameCannotBeResolved As Boolean = True
    Private _DomainNetbiosName As String = String.Empty
    Private _DomainDnsName As String = String.Empty
    Private _GroupMembers As List(Of SecurityPrincipalDetails)
    Private _PrimaryGroupMembers As List(Of SecurityPrincipalDetails)
    Private _BuiltinComputerName As String
    Private _ParentGroupName As String

#End Region

#Region "--- Properties ---"

    ''' <summary>
    ''' Directory object type.
    ''' </summary>
    Public Property Type As PrincipalType
        Get
            Return _Type
        End Get
        Set(value As PrincipalType)
            _Type = value
        End Set
    End Property

    ''' <summary>
    ''' Type of object. - readonly.
    ''' </summary>
    Public ReadOnly Property TypeDisplayText As String
        Get
            ' Only the two disabled types get custom text. Every other value shows its enum
            ' name, e.g. Group gives "Group" and NotSet gives "NotSet".
            Select Case _Type
                Case PrincipalType.DisabledUser
                    Return "Disabled User"
                Case PrincipalType.DisabledComputer
                    Return "Disabled Computer"
                Case Else
                    Return _Type.ToString
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Colloquial name of object.
    ''' </summary>
    Public Property DisplayName As String
        Get
            Return _DisplayName
        End Get
        Set(value As String)
            _DisplayName = value
        End Set
    End Property

    ''' <summary>
    ''' Custom description of the object.
    ''' </summary>
    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(value As String)
            _Description = value
        End Set
    End Property

    ''' <summary>
    ''' Login name (account name) of object.
    ''' </summary>
    ''' <remarks>This will not include any prefix (i.e. 'domain/') or suffix(i.e. '@domain.com').</remarks>
    Public Property PrincipalName As String
        Get
            Return _AccountName
        End Get
        Set(value As String)
            _AccountName = value
        End Set
    End Property

    ''' <summary>
    ''' Flags whether the object is an empty group. Only applies to objects with type = Group.
    ''' </summary>
    Public Property IsEmptyGroup As Boolean
        Get
            Return _IsEmptyGroup
        End Get
        Set(value As Boolean)
            _IsEmptyGroup = value
        End Set
    End Property

    ''' <summary>
    ''' SID used to identify this object in Windows systems. Expected format is "S-1-[version]-[first subauthority]-...-[last subauthority]"
    ''' </summary>
    Public Property Sid As String
        Get
            Return _Sid
        End Get
        Set(value As String)
            _Sid = value
        End Set
    End Property

    ''' <summary>
    ''' Group scope (for Groups).
    ''' </summary>
    Public Property GroupScope As GroupScopeOption
        Get
            Return _GroupScope
        End Get
        Set(value As GroupScopeOption)
            _GroupScope = value
        End Set
    End Property

    ''' <summary>
    ''' Group scope (for Groups) as text. - readonly.
    ''' </summary>
    Public ReadOnly Property GroupScopeDisplayText As String
        Get
            ' Any scope not listed here, including the Unknown default, yields Nothing rather
            ' than an empty string, so callers must allow for null.
            Select Case _GroupScope
                Case GroupScopeOption.Builtin
                    Return "Builtin"
                Case GroupScopeOption.DomainLocal
                    Return "Domain Local"
                Case GroupScopeOption.Global
                    Return "Global"
                Case GroupScopeOption.Universal
                    Return "Universal"
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property

    ''' <summary>
    ''' SID as SecurityIdentifier object - readonly.
    ''' </summary>
    Public ReadOnly Property SidObject As SecurityIdentifier
        Get
            ' Built lazily from Sid and cached. A later change to Sid does not replace the
            ' cached object. The SecurityIdentifier constructor throws if Sid is not a valid
            ' SID string, so the first read can throw.
            If _SidObject Is Nothing Then
                _SidObject = New SecurityIdentifier(Sid)
            End If
            Return _SidObject
        End Get
    End Property

    ''' <summary>
    ''' Flags whether the name equivalent of the security identifier cannot be resolved.
    ''' </summary>
    Public Property NameCannotBeResolved As Boolean
        Get
            Return _NameCannotBeResolved
        End Get
        Set(value As Boolean)
            _NameCannotBeResolved = value
        End Set
    End Property

    ''' <summary>
    ''' Netbios Domain name of object.
    ''' </summary>
    Public Property DomainNetbiosName As String
        Get
            Return _DomainNetbiosName
        End Get
        Set(value As String)
            _DomainNetbiosName = value
        End Set
    End Property

    ''' <summary>
    ''' Active Directory domain name of object (i.e. dc=my,dc=domain,dc=com).
    ''' </summary>
    Public Property DomainDnsName As String
        Get
            Return _DomainDnsName
        End Get
        Set(value As String)
            _DomainDnsName = value
        End Set
    End Property

    ''' <summary>
    ''' A collection of group members. Only applies to objects with type = Group.
    ''' </summary>
    Public Property GroupMembers As List(Of SecurityPrincipalDetails)
        Get
            ' The getter never returns Nothing, even after the setter was given Nothing; a
            ' fresh empty list is created on demand.
            If _GroupMembers Is Nothing Then
                _GroupMembers = New List(Of SecurityPrincipalDetails)
            End If
            Return _GroupMembers
        End Get
        Set(value As List(Of SecurityPrincipalDetails))
            _GroupMembers = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy creation as GroupMembers, so reading this never yields Nothing.
    ''' </summary>
    Public Property PrimaryGroupMembers As List(Of SecurityPrincipalDetails)
        Get
            If _PrimaryGroupMembers Is Nothing Then _PrimaryGroupMembers = New List(Of SecurityPrincipalDetails)
            Return _PrimaryGroupMembers
        End Get
        Set(value As List(Of SecurityPrincipalDetails))
            _PrimaryGroupMembers = value
        End Set
    End Property

    ''' <summary>
    ''' Hostname of the computer. Only applies to objects with type = Computer.
    ''' </summary>
    Public Property BuiltinComputerName As String
        Get
            Return _BuiltinComputerName
        End Get
        Set(value As String)
            _BuiltinComputerName = value
        End Set
    End Property

    Public Property ParentGroupName As String
        Get
            Return _ParentGroupName
        End Get
        Set(value As String)
            _ParentGroupName = value
        End Set
    End Property

#End Region

#Region "--- Constructors ---"
    ''' <summary>
    ''' Creates a new instance of the SecurityPrincipalDetails class.
    ''' </summary>
    Public Sub New()
        ' These two start as empty strings while the other unset fields stay Nothing, so text
        ' checks on these need no null test.
        BuiltinComputerName = String.Empty
        ParentGroupName = String.Empty
    End Sub

#End Region

#Region "--- Public functions ---"

    ''' <summary>
    ''' Creates a new instance of the object with the same values.
    ''' </summary>
    ''' <returns>A clone of the object.</returns>
    ''' <remarks>To prevent inadvertent editing of common objects (i.e. from the user/group cache),
    ''' clone the object before returning it to the application.</remarks>
    Public Function ShallowCopy() As SecurityPrincipalDetails
        ' MemberwiseClone copies field values, so the copy and the original share the same
        ' GroupMembers, PrimaryGroupMembers and SidObject instances if they already exist.
        ' Adding a member through the copy also changes the original. A list first created
        ' lazily on the copy is its own.
        Return DirectCast(MemberwiseClone(), SecurityPrincipalDetails)
    End Function

    ''' <summary>
    ''' Identity is the SID alone, compared case-insensitively, so "s-1-5-32-544" equals
    ''' "S-1-5-32-544" whatever the names. Passing Nothing throws when other.Sid is read. Only
    ''' this typed overload compares SIDs; calls through Object use the inherited reference
    ''' comparison.
    ''' </summary>
    Public Overloads Function Equals(other As SecurityPrincipalDetails) As Boolean Implements IEquatable(Of SecurityPrincipalDetails).Equals
        Return (String.Compare(Sid, other.Sid, True) = 0)
    End Function

#End Region

End Class
