' Holds the options for a permissions report and saves and loads them as XML through
' XmlSerializer. The plain password and the parsed version are XmlIgnore views over
' AltCredentialsEncryptedPassword and RequiredVersionString, so only those stored forms reach the
' file. GetDeepCopy builds an independent instance, including fresh exclusion lists.
Imports System.IO
Imports System.Xml.Serialization

<Serializable()> Public Class ReportSettings
	Property ExpandGroups As Boolean
	Property GetOwner As Boolean
	Property GetNestedGroupMembers As Boolean
	Property GetPrimaryGroupMembers As Boolean
	Property GetAccountDetails As Boolean
	Property Filter As FilterItem
	''' <summary>
	''' Created with each instance, so deserialisation and GetDeepCopy add items to an existing
	''' empty list.
	''' </summary>
	Property ExcludedDirectories As New System.Collections.Generic.List(Of ExcludedDirectory)
	Property ExcludedAccounts As New System.Collections.Generic.List(Of String)
	Property ExcludeDisabled As Boolean
	Property ExcludeUnresolvable As Boolean
	Property SavedDate As Date
	Property Author As String
	Property LimitLevels As Integer?
	Property ExcludeSystemDirectories As Boolean
	Property ExcludeReparsePoints As Boolean
	Property TargetDirectoriesSummary As String
	Property AltCredentialsUsername As String
	Property AltCredentialsEncryptedPassword As String
	''' <summary>
	''' Reads always go through Crypto.DecryptString; setting a blank value or Nothing clears the
	''' stored text instead of encrypting it.
	''' </summary>
	<XmlIgnore()> Property AltCredentialsPassword As String
		Get
			Return Crypto.DecryptString(Me.AltCredentialsEncryptedPassword)
		End Get
		Set(ByVal value As String)
			If String.IsNullOrEmpty(value) Then
				Me.AltCredentialsEncryptedPassword = Nothing
			Else
				Me.AltCredentialsEncryptedPassword = Crypto.EncryptString(value)
			End If
		End Set
	End Property
	''' <summary>
	''' Parsed on every read; a malformed string makes the Version constructor throw.
	''' </summary>
	<XmlIgnore()> Public ReadOnly Property RequiredVersion As Version
		Get
			If String.IsNullOrWhiteSpace(Me.RequiredVersionString) Then
				Return Nothing
			Else
				Return New Version(Me.RequiredVersionString)
			End If
		End Get
	End Property
	Property RequiredVersionString As String

	Public Sub SaveToFile(ByVal FilePath As String)
		' FileMode.Create overwrites any existing file at the path.
		Using Stream As New FileStream(FilePath, FileMode.Create)
			Dim Serializer As New XmlSerializer(GetType(ReportSettings))
			Serializer.Serialize(Stream, Me)
		End Using
	End Sub

	Public Shared Function LoadFromFile(ByVal FilePath As String) As ReportSettings
		Dim Result As ReportSettings
		Using Stream As New FileStream(FilePath, FileMode.Open, FileAccess.Read)
			Dim Serializer As New XmlSerializer(GetType(ReportSettings))
			Result = DirectCast(Serializer.Deserialize(Stream), ReportSettings)
		End Using
		Return Result
	End Function

	''' <summary>
	''' Deep copy this instance to a new, independent instance
	''' </summary>
	Public Function GetDeepCopy() As ReportSettings
		Dim Result As New ReportSettings
		Result.ExpandGroups = Me.ExpandGroups
		Result.ExcludeReparsePoints = Me.ExcludeReparsePoints
		Result.ExcludeDisabled = Me.ExcludeDisabled
		Result.ExcludeUnresolvable = Me.ExcludeUnresolvable
		Result.Filter = Me.Filter.GetDeepCopy
		Result.AltCredentialsUsername = Me.AltCredentialsUsername
		' Copying through the plain-text property decrypts and re-encrypts the password, rather
		' than copying the stored encrypted text directly.
		Result.AltCredentialsPassword = Me.AltCredentialsPassword
		Result.TargetDirectoriesSummary = Me.TargetDirectoriesSummary
		Result.SavedDate = Me.SavedDate
		Result.GetPrimaryGroupMembers = Me.GetPrimaryGroupMembers
		Result.GetAccountDetails = Me.GetAccountDetails
		Result.Author = Me.Author
		Result.GetNestedGroupMembers = Me.GetNestedGroupMembers
		Result.LimitLevels = Me.LimitLevels
		Result.GetOwner = Me.GetOwner
		Result.ExcludeSystemDirectories = Me.ExcludeSystemDirectories
		Result.RequiredVersionString = Me.RequiredVersionString
		For Each ExcludedDirectory In Me.ExcludedDirectories
			' Building new ExcludedDirectory objects from Path and Type keeps the copy's entries
			' independent of the source list.
			Result.ExcludedDirectories.Add(New ExcludedDirectory() With {.Path = ExcludedDirectory.Path, .Type = ExcludedDirectory.Type})
		Next
		For Each ExcludedAccount In Me.ExcludedAccounts
			Result.ExcludedAccounts.Add(ExcludedAccount)
		Next
		Return Result
	End Function
End Class
