' Holds one exported permissions report as a serializable object: the export date, the
' ReportSettings that produced it, a compatibility version number and the root nodes of the result
' tree. The properties are plain fields with no checks, so Results stays Nothing until it is
' assigned.
Imports System.Xml.Serialization
Imports System.Collections.ObjectModel

''' <summary>
''' Contains the results from a PermissionsReport export.
''' Represents the format of an .ntpr file
'''	</summary>
<Serializable()> Public Class NtprFile

#Region " Private Members "
	Private _DateExported As Date
	Private _Settings As ReportSettings
	''' <summary>
	''' Stored as given; no comparison with any version is made here.
	''' </summary>
	Private _CompatVersion As Integer
	Private _Results As ObservableCollection(Of PermissionsTreeNode)
#End Region

#Region " Public Properties "
	Public Property DateExported As Date
		Get
			Return _DateExported
		End Get
		Set(value As Date)
			_DateExported = value
		End Set
	End Property

	Public Property Settings As ReportSettings
		Get
			Return _Settings
		End Get
		Set(value As ReportSettings)
			_Settings = value
		End Set
	End Property

	Public Property CompatVersion As Integer
		Get
			Return _CompatVersion
		End Get
		Set(value As Integer)
			_CompatVersion = value
		End Set
	End Property

	Public Property Results As ObservableCollection(Of PermissionsTreeNode)
		Get
			Return _Results
		End Get
		Set(value As ObservableCollection(Of PermissionsTreeNode))
			_Results = value
		End Set
	End Property
#End Region
End Class
