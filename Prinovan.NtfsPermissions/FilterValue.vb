Imports System.Xml.Serialization

''' <summary>
''' Represents a value entered by the user to which a Filter Property is tested against.
''' </summary>
<Serializable()>
Public Class FilterValue

#Region " Constructors "
	Public Sub New()
	End Sub
#End Region

#Region " Public Enums "
	''' <summary>
	''' Each option is a single bit, so options combine. For example, ExpandGroupMembership Or
	''' ExpandNestedGroupMembership = 2 + 16 = 18.
	''' </summary>
	<Flags()>
	Public Enum ValueOption
		None = 0
		ExpandGroupMembership = 2
		IsAllowOrDeny = 4
		IsApplyTo = 8
		ExpandNestedGroupMembership = 16
	End Enum
#End Region

#Region " Private Members "
	''' <summary>
	''' RawValue is untyped. How it is read depends on Options: Boolean for IsAllowOrDeny,
	''' ApplyToOption for IsApplyTo, otherwise its ToString text.
	''' </summary>
	Private _RawValue As Object
	Private _Options As ValueOption
#End Region

#Region " Public Properties "
	<XmlIgnore()>
	Public ReadOnly Property DisplayText As String
		Get
			If Me.RawValue Is Nothing Then
				Return String.Empty
			Else
				' IsAllowOrDeny is checked first, so when both flags are set the Boolean
				' reading wins.
				If (Me.Options And ValueOption.IsAllowOrDeny) = ValueOption.IsAllowOrDeny Then
					If CType(Me.RawValue, Boolean) Then
						Return "Allow"
					Else
						Return "Deny"
					End If
				ElseIf (Me.Options And ValueOption.IsApplyTo) = ValueOption.IsApplyTo Then
					' With IsApplyTo set, RawValue must hold an ApplyToOption; DirectCast does
					' not convert other types.
					Return PermissionsReporter.GetApplyToDescription(DirectCast(Me.RawValue, PermissionsReporter.ApplyToOption))
				Else
					Return Me.RawValue.ToString
				End If
			End If
		End Get
	End Property

	''' <summary>
	''' Contains the unprocessed (raw) value that will be used as a filter test value
	''' </summary>
	Public Property RawValue As Object
		Get
			Return _RawValue
		End Get
		Set(value As Object)
			_RawValue = value
		End Set
	End Property

	Public Property Options As ValueOption
		Get
			Return _Options
		End Get
		Set(value As ValueOption)
			_Options = value
		End Set
	End Property
#End Region

#Region " Public Methods "
	Public Overrides Function ToString() As String
		Return Me.DisplayText
	End Function
#End Region

End Class
