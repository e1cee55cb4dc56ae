' Describes one property of a permission entry that a filter condition can test, identified only
' by the TargetPropertyType held in Type. From that one value, ExpectedValueType, AllowedOperators
' and DisplayText are worked out on every read through Select Case tables, so they always stay in
' step with Type and are left out of XML serialization. GetAvailableTargetProperties builds one
' instance per property kind and sorts them through CompareTo, which orders by DisplayText.
' Equality through the IEqualityComparer implementation depends only on Type.
Imports System.Xml.Serialization

''' <summary>
''' Represents a possible target property (property of a NtfsPermission object) that can be
''' used as a Filter condition
'''	</summary>
<Serializable()> Public Class FilterTargetProperty
	Implements IComparable(Of FilterTargetProperty)
	Implements IEqualityComparer(Of FilterTargetProperty)

#Region " Public Enums "
	''' <summary>
	''' Numbering starts at 1, so the default value 0 of an unset Type matches no member and falls
	''' to the Case Else branches: UnknownType, an empty operator list and the text "Unrecognised
	''' target property type".
	''' </summary>
	Public Enum TargetPropertyType
		PrincipalName = 1
		PrincipalSid
		PrincipalType
		PermissionSimple
		AllowOrDeny
		Inherited
		DirectoryInherits
		DomainNetbiosName
		DomainSid
		AccountDisabled
		GroupEmpty
		PermissionsMatchParent
		PermissionAdvanced
		NameCannotBeResolved
		DomainDnsName
		ApplyTo
		DirectoryFullPermissionsList
		GroupScope
	End Enum

	''' <summary>
	''' Tells callers what kind of value a filter must supply for a target; ExpectedValueType picks
	''' one of these for each target property.
	''' </summary>
	Public Enum TargetPropertyValueType
		UnknownType
		BooleanType
		StringType
		SimplePermissionType
		AdvancedPermissionType
		ApplyToType
		PermissionEntry
		GroupScopeType
	End Enum
#End Region

#Region " Private Members "
	''' <summary>
	''' The only stored state; every other property of the class is derived from it.
	''' </summary>
	Private _Type As TargetPropertyType
#End Region

#Region " Public Properties "
	''' <summary>
	''' Expected value type that should match to this property
	'''	</summary>
	<XmlIgnore()> Public ReadOnly Property ExpectedValueType As TargetPropertyValueType
		Get
			' Yes/no conditions map to BooleanType, names and SIDs to StringType, and permission,
			' apply-to and group-scope targets to their own value types; PrincipalType also yields
			' StringType. For example, a target built with DomainSid returns StringType.
			Select Case Me.Type
				Case TargetPropertyType.AccountDisabled
					Return TargetPropertyValueType.BooleanType
				Case TargetPropertyType.AllowOrDeny
					Return TargetPropertyValueType.BooleanType
				Case TargetPropertyType.DirectoryInherits
					Return TargetPropertyValueType.BooleanType
				Case TargetPropertyType.DomainNetbiosName
					Return TargetPropertyValueType.StringType
				Case TargetPropertyType.DomainSid
					Return TargetPropertyValueType.StringType
				Case TargetPropertyType.GroupEmpty
					Return TargetPropertyValueType.BooleanType
				Case TargetPropertyType.GroupScope
					Return TargetPropertyValueType.GroupScopeType
				Case TargetPropertyType.Inherited
					Return TargetPropertyValueType.BooleanType
				Case TargetPropertyType.PermissionAdvanced
					Return TargetPropertyValueType.AdvancedPermissionType
				Case TargetPropertyType.PermissionSimple
					Return TargetPropertyValueType.SimplePermissionType
				Case TargetPropertyType.PermissionsMatchParent
					Return TargetPropertyValueType.BooleanType
				Case TargetPropertyType.PrincipalName
					Return TargetPropertyValueType.StringType
				Case TargetPropertyType.PrincipalSid
					Return TargetPropertyValueType.StringType
				Case TargetPropertyType.PrincipalType
					Return TargetPropertyValueType.StringType
				Case TargetPropertyType.NameCannotBeResolved
					Return TargetPropertyValueType.BooleanType
				Case TargetPropertyType.DomainDnsName
					Return TargetPropertyValueType.StringType
				Case TargetPropertyType.ApplyTo
					Return TargetPropertyValueType.ApplyToType
				Case TargetPropertyType.DirectoryFullPermissionsList
					Return TargetPropertyValueType.StringType
				Case Else
					Return TargetPropertyValueType.UnknownType
			End Select
		End Get
	End Property

	''' <summary>
	''' Builds a new list on each read, so a caller can change the returned list without affecting
	''' later reads.
	''' </summary>
	<XmlIgnore()> Public ReadOnly Property AllowedOperators As List(Of FilterPropertyOperator)
		Get
			Dim oValidOperators As List(Of FilterPropertyOperator) = Nothing
			Select Case Me.Type
				Case TargetPropertyType.AllowOrDeny
					oValidOperators = New List(Of FilterPropertyOperator) _
							From {
								New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.IsOperator),
								New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.IsNotOperator)
							}

				' The full permissions list is tested only for containment, not for equality.
				Case TargetPropertyType.DirectoryFullPermissionsList
					oValidOperators = New List(Of FilterPropertyOperator) _
							From {
								New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.Contains),
								New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.DoesNotContain)
							}

				' Yes/no targets accept only Is and Is not, so the value is matched exactly.
				Case TargetPropertyType.AccountDisabled,
					 TargetPropertyType.DirectoryInherits,
					 TargetPropertyType.GroupEmpty,
					 TargetPropertyType.Inherited,
					 TargetPropertyType.PermissionsMatchParent,
					 TargetPropertyType.NameCannotBeResolved
					oValidOperators = New List(Of FilterPropertyOperator) _
							From {
								New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.IsOperator),
								New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.IsNotOperator)
							}
				' Text targets add prefix, suffix and substring tests and their negations, eight
				' operators in all.
				Case TargetPropertyType.DomainNetbiosName,
					 TargetPropertyType.DomainSid,
					 TargetPropertyType.PrincipalName,
					 TargetPropertyType.PrincipalSid,
					 TargetPropertyType.DomainDnsName
					oValidOperators = New List(Of FilterPropertyOperator) _
							From {
								New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.IsOperator),
								New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.IsNotOperator),
								New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.BeginsWith),
								New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.EndsWith),
								New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.DoesNotBeginWith),
								New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.DoesNotEndWith),
								New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.Contains),
								New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.DoesNotContain)
							}

				' Both permission targets offer only the two containment tests.
				Case TargetPropertyType.PermissionAdvanced,
					 TargetPropertyType.PermissionSimple
					oValidOperators = New List(Of FilterPropertyOperator) _
							From {
								New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.Contains),
								New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.DoesNotContain)
							}

				' Enumerated targets accept only Is and Is not.
				Case TargetPropertyType.ApplyTo,
					 TargetPropertyType.PrincipalType,
					 TargetPropertyType.GroupScope
					oValidOperators = New List(Of FilterPropertyOperator) _
							From {
								New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.IsOperator),
								New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.IsNotOperator)
							}

				' Unknown types get an empty list rather than Nothing, so the Sort below and
				' callers need no null check.
				Case Else
					oValidOperators = New List(Of FilterPropertyOperator)
			End Select
			' Sorting uses FilterPropertyOperator's default comparison, so the order written in
			' each branch does not decide the order returned.
			oValidOperators.Sort()
			Return oValidOperators
		End Get
	End Property

	''' <summary>
	''' These strings are shown to the user and also set the sort order through CompareTo, so
	''' renaming one can move it in any sorted list.
	''' </summary>
	<XmlIgnore()> Public ReadOnly Property DisplayText() As String
		Get
			Select Case Me.Type
				Case TargetPropertyType.AccountDisabled
					Return "Account disabled"
				Case TargetPropertyType.AllowOrDeny
					Return "Permission access type"
				Case TargetPropertyType.DirectoryInherits
					Return "Directory inherits permissions"
				Case TargetPropertyType.DomainNetbiosName
					Return "Domain name (NetBIOS)"
				Case TargetPropertyType.DomainSid
					Return "Domain SID"
				Case TargetPropertyType.GroupEmpty
					Return "Group contains no members"
				Case TargetPropertyType.Inherited
					Return "Permission is inherited"
				Case TargetPropertyType.PermissionAdvanced
					Return "Permission (advanced)"
				Case TargetPropertyType.PermissionSimple
					Return "Permission (simple)"
				Case TargetPropertyType.PermissionsMatchParent
					Return "Permissions are identical to parent directory"
				Case TargetPropertyType.PrincipalName
					Return "Account name"
				Case TargetPropertyType.PrincipalSid
					Return "Account SID"
				Case TargetPropertyType.PrincipalType
					Return "Account type"
				Case TargetPropertyType.NameCannotBeResolved
					Return "SID cannot be resolved to account name"
				Case TargetPropertyType.DomainDnsName
					Return "Domain name (DNS)"
				Case TargetPropertyType.ApplyTo
					Return "Apply To"
				Case TargetPropertyType.DirectoryFullPermissionsList
					Return "Directory full permissions list"
				Case TargetPropertyType.GroupScope
					Return "Group Scope"
				Case Else
					Return "Unrecognised target property type"
			End Select
		End Get
	End Property

	Public Property Type As TargetPropertyType
		Get
			Return _Type
		End Get
		Set(ByVal Value As TargetPropertyType)
			_Type = Value
		End Set
	End Property
#End Region

#Region " Public Shared Methods "
	''' <summary>
	''' Lists each TargetPropertyType member once, 18 in all; a new enum member must be added here
	''' as well as to the Select Case tables before it appears. After sorting, the list begins
	''' "Account disabled", "Account name", "Account SID", "Account type", "Apply To".
	''' </summary>
	Public Shared Function GetAvailableTargetProperties() As List(Of FilterTargetProperty)
		Dim oResult As New List(Of FilterTargetProperty) From {
			New FilterTargetProperty(TargetPropertyType.ApplyTo),
			New FilterTargetProperty(TargetPropertyType.AccountDisabled),
			New FilterTargetProperty(TargetPropertyType.AllowOrDeny),
			New FilterTargetProperty(TargetPropertyType.DirectoryInherits),
			New FilterTargetProperty(TargetPropertyType.DirectoryFullPermissionsList),
			New FilterTargetProperty(TargetPropertyType.DomainDnsName),
			New FilterTargetProperty(TargetPropertyType.DomainNetbiosName),
			New FilterTargetProperty(TargetPropertyType.DomainSid),
			New FilterTargetProperty(TargetPropertyType.GroupEmpty),
			New FilterTargetProperty(TargetPropertyType.GroupScope),
			New FilterTargetProperty(TargetPropertyType.Inherited),
			New FilterTargetProperty(TargetPropertyType.PermissionAdvanced),
			New FilterTargetProperty(TargetPropertyType.PermissionSimple),
			New FilterTargetProperty(TargetPropertyType.PermissionsMatchParent),
			New FilterTargetProperty(TargetPropertyType.PrincipalName),
			New FilterTargetProperty(TargetPropertyType.PrincipalSid),
			New FilterTargetProperty(TargetPropertyType.PrincipalType),
			New FilterTargetProperty(TargetPropertyType.NameCannotBeResolved)
		}

		' Order comes from CompareTo, which compares DisplayText alphabetically, not from the
		' order of the initializer above.
		oResult.Sort()
		Return oResult
	End Function
#End Region

#Region " Public Methods "
	''' <summary>
	''' The parameterless constructor lets XmlSerializer create the object before it sets Type;
	''' until then Type is 0.
	''' </summary>
	Public Sub New()

	End Sub

	Public Sub New(PropertyType As TargetPropertyType)
		Type = PropertyType
	End Sub

	''' <summary>
	''' Supports sorting by DisplayText property
	'''	</summary>
	Public Function CompareTo(other As FilterTargetProperty) As Integer Implements IComparable(Of FilterTargetProperty).CompareTo
		' Two empty texts count as equal; otherwise String.Compare is used, which is
		' culture-sensitive and case-sensitive.
		If String.IsNullOrEmpty(Me.DisplayText) AndAlso String.IsNullOrEmpty(other.DisplayText) Then
			Return 0
		Else
			Return String.Compare(Me.DisplayText, other.DisplayText)
		End If
	End Function

	''' <summary>
	''' Two targets match when they share the same Type, and two Nothing values also match; the
	''' instance the method is called on plays no part.
	''' </summary>
	Public Overloads Function Equals(x As FilterTargetProperty, y As FilterTargetProperty) As Boolean Implements IEqualityComparer(Of FilterTargetProperty).Equals
		If x Is Nothing AndAlso y Is Nothing Then
			Return True
		Else
			Return (x.Type = y.Type)
		End If
	End Function

	Public Overloads Function GetHashCode(obj As FilterTargetProperty) As Integer Implements IEqualityComparer(Of FilterTargetProperty).GetHashCode
		Return MyBase.GetHashCode()
	End Function

	''' <summary>
	''' Lets list controls and string conversions show the user-facing DisplayText.
	''' </summary>
	Public Overrides Function ToString() As String
		Return Me.DisplayText
	End Function
#End Region

End Class
