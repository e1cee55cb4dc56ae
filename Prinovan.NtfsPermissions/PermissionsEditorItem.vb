' Represents one row of a permissions editor: a FileSystemRights value with its display name, an
' optional simple permission, and allow and deny flags. The three-argument constructor sets Deny
' to the opposite of Allow, so exactly one flag is True. The two-argument and empty constructors
' leave both flags False, and no constructor sets SimpleType.
Imports System.Security.AccessControl

<Serializable()>
Public Class PermissionsEditorItem
#Region " Private Members "
	Private _Type As FileSystemRights
	Private _SimpleType As PermissionsReporter.SimplePermission
	Private _DisplayName As String
	''' <summary>
	''' After construction, Allow and Deny are independent, so setting one does not clear the other.
	''' </summary>
	Private _Allow As Boolean
	Private _Deny As Boolean
#End Region

#Region " Public Properties "
	Public Property Type As FileSystemRights
		Get
			Return _Type
		End Get
		Set(value As FileSystemRights)
			_Type = value
		End Set
	End Property

	Public Property SimpleType As PermissionsReporter.SimplePermission
		Get
			Return _SimpleType
		End Get
		Set(value As PermissionsReporter.SimplePermission)
			_SimpleType = value
		End Set
	End Property

	Public Property DisplayName As String
		Get
			Return _DisplayName
		End Get
		Set(value As String)
			_DisplayName = value
		End Set
	End Property

	Public Property Allow As Boolean
		Get
			Return _Allow
		End Get
		Set(value As Boolean)
			_Allow = value
		End Set
	End Property

	Public Property Deny As Boolean
		Get
			Return _Deny
		End Get
		Set(value As Boolean)
			_Deny = value
		End Set
	End Property
#End Region

#Region " Constructors "
	Public Sub New()
	End Sub

	Public Sub New(PermissionDisplayName As String,
								 PermissionType As FileSystemRights)
		Me.DisplayName = PermissionDisplayName
		Me.Type = PermissionType
	End Sub

	Public Sub New(PermissionDisplayName As String,
								 PermissionType As FileSystemRights,
								 IsAllow As Boolean)
		Me.DisplayName = PermissionDisplayName
		Me.Type = PermissionType
		Me.Allow = IsAllow
		Me.Deny = Not IsAllow
	End Sub
#End Region
End Class
