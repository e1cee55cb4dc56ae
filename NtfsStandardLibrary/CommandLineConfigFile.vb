' Holds the settings for an unattended run and persists them as XML through XmlSerializer. These
' settings cover the target paths, report and export options, email, and the comparison of two
' report files. SaveToFile writes the whole object. LoadFromFile reads it back, records the path
' it came from, and rejects files whose required version is newer than the running application. It
' then converts legacy column names into column types, or falls back to every column when none are
' selected. FilePath and RequiredCmdVersion are XmlIgnore, so only the version's string form is
' stored.
Imports System.IO
Imports System.Xml.Serialization
Imports Prinovan.NtfsPermissions

Public Class CommandLineConfigFile

    <XmlIgnore()>
    Public Property FilePath As String

    <XmlIgnore()>
    Public ReadOnly Property RequiredCmdVersion As Version
        Get

            If String.IsNullOrEmpty(RequiredCmdVersionString) Then
                Return New Version("1.0.0.0")
            End If

            ' A malformed version string makes the Version constructor throw, and that exception
            ' surfaces from LoadFromFile.
            Return New Version(RequiredCmdVersionString)

        End Get
    End Property

    Public Property RequiredCmdVersionString As String

    Public Property ExportFilePath As String

    Public Property RunReportSettings As ReportSettings

    ''' <summary>
    ''' Initialised so a new config starts with an empty list rather than Nothing.
    ''' </summary>
    Public Property TargetPaths As New List(Of String)

    Public Property EmailSettings As SmtpSettings

    Public Property SendEmail As Boolean

    Public Property EmailSubject As String

    Public Property EmailRecipient As String

    Public Property RunReport As Boolean

    Public Property ExportOptions As ExportSettings

    Public Property CompareReports As Boolean

    Public Property ComparisonInitialFile As String

    Public Property ComparisonLaterFile As String

    Public Property ComparisonOnlyShowDifferences As Boolean

    Public Property ComparisonExportFilePath As String

    Public Sub SaveToFile(FilePath As String)

        ' FileMode.Create overwrites any existing file at the path.
        Using ConfigFileStream As New FileStream(FilePath, FileMode.Create)
            Dim Serialiser As New XmlSerializer(GetType(CommandLineConfigFile))
            Serialiser.Serialize(ConfigFileStream, Me)
        End Using

    End Sub

    Public Shared Function LoadFromFile(FilePath As String) As CommandLineConfigFile

        Using ConfigFileStream As New FileStream(FilePath, FileMode.Open, FileAccess.Read)
            Dim Serialiser As New XmlSerializer(GetType(CommandLineConfigFile))
            Dim LoadedConfig As CommandLineConfigFile = CType(Serialiser.Deserialize(ConfigFileStream), CommandLineConfigFile)

            If LoadedConfig IsNot Nothing Then
                LoadedConfig.FilePath = FilePath
            End If

            If LoadedConfig.RequiredCmdVersion > My.Application.Info.Version Then
                Throw New ApplicationException("This config file requires a later version of the application (required version: " & LoadedConfig.RequiredCmdVersion.ToString & ")")
            End If

            ' Without export options there are no columns to migrate or default, so the remaining
            ' steps are skipped.
            If LoadedConfig.ExportOptions Is Nothing Then Return LoadedConfig ' a compare-only config
            ' Migrate legacy column names to PermissionsColumnType values
            If LoadedConfig.ExportOptions.SelectedColumnTypes.Count = 0 AndAlso
               LoadedConfig.ExportOptions.LegacySelectedColumns IsNot Nothing AndAlso
               LoadedConfig.ExportOptions.LegacySelectedColumns.Count > 0 Then
                ' Migration runs only when no typed columns were loaded, so a file that already
                ' has them ignores its legacy list.
                For Each LegacyName As String In LoadedConfig.ExportOptions.LegacySelectedColumns
                    LoadedConfig.ExportOptions.SelectedColumnTypes.Add(PermissionsColumn.LegacyColumnNameMap(LegacyName))
                Next
                ' Clearing the legacy list means a later SaveToFile writes only the typed columns.
                LoadedConfig.ExportOptions.LegacySelectedColumns.Clear()
            End If

            ' Fall back to all columns if nothing is specified
            If LoadedConfig.ExportOptions.SelectedColumnTypes.Count = 0 Then
                ' Every key of AllColumns is added, so an empty selection means a report with all
                ' columns.
                LoadedConfig.ExportOptions.SelectedColumnTypes.AddRange(PermissionsColumn.AllColumns.Keys)
            End If

            Return LoadedConfig
        End Using

    End Function

End Class
