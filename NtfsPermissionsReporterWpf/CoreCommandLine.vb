Imports System.Collections.ObjectModel
Imports NtfsStandardLibrary
Imports Prinovan.NtfsPermissions

''' <summary>
''' The command line run. Started with the path of a config file that EditCmdConfigWindow saved,
''' the program runs its job with no window and ends with an exit code:
''' NtfsPermissionsReporterWpf.exe "config file" ["export file"] [/paths "directory" ...]
''' The export file and the directories after /paths are read only where the config file leaves
''' them to the command line.
''' </summary>
Partial Public Module Core

    ''' <summary>
    ''' The exit codes of a command line run. An unexpected error ends it with 999 (see
    ''' Application.Application_DispatcherUnhandledException).
    ''' </summary>
    Public Enum CommandLineExitCode
        ''' <summary>The job ran, its results were exported and, where asked, e-mailed.</summary>
        Success = 0
        ''' <summary>
        ''' An argument too many, or the directories or the export file that the config file leaves
        ''' to the command line are missing.
        ''' </summary>
        InvalidArguments = 1
        ''' <summary>The free edition refuses command line runs.</summary>
        FreeEdition = 2
        ''' <summary>The config file could not be read, needs a later version, or holds no job.</summary>
        ConfigFileError = 3
        ''' <summary>The report, the comparison or the export failed.</summary>
        JobFailed = 4
        ''' <summary>The results were exported, but the e-mail could not be sent.</summary>
        EmailFailed = 5
    End Enum

    ''' <summary>
    ''' Runs the job of the config file named by the first argument, with no window, and returns
    ''' the exit code. The licence check comes first: the free edition refuses command line runs, as
    ''' EditCmdConfigWindow refuses to save their config files.
    ''' </summary>
    ''' <param name="Arguments">The program's arguments; the first is the config file's path.</param>
    Public Function RunCommandLine(Arguments As IList(Of String)) As CommandLineExitCode
        Silent = True
        If Activation.IsFreeEdition Then Return CommandLineExitCode.FreeEdition

        Dim ExportFileArgument As String = Nothing
        Dim PathArguments As New List(Of String)
        Dim AfterPaths As Boolean = False
        For Each Argument In Arguments.Skip(1)
            If String.Equals(Argument, "/paths", StringComparison.OrdinalIgnoreCase) Then
                AfterPaths = True
            ElseIf AfterPaths Then
                PathArguments.Add(Argument)
            ElseIf ExportFileArgument Is Nothing Then
                ExportFileArgument = Argument
            Else
                Return CommandLineExitCode.InvalidArguments
            End If
        Next

        Dim Config As CommandLineConfigFile
        Try
            Config = CommandLineConfigFile.LoadFromFile(Arguments(0))
        Catch ex As Exception
            Return CommandLineExitCode.ConfigFileError
        End Try
        If Not Config.RunReport AndAlso Not Config.CompareReports Then Return CommandLineExitCode.ConfigFileError

        ' The options (CPU throttling, caches, SID lookups) apply as they do in the window.
        LoadSettings()
        Dim ExportFilePath As String = Config.ComparisonExportFilePath
        Try
            If Config.RunReport Then
                Dim TargetPaths As List(Of String) = Config.TargetPaths
                If TargetPaths Is Nothing OrElse TargetPaths.Count = 0 Then TargetPaths = PathArguments
                ExportFilePath = If(String.IsNullOrEmpty(Config.ExportFilePath), ExportFileArgument, Config.ExportFilePath)
                If TargetPaths.Count = 0 OrElse String.IsNullOrEmpty(ExportFilePath) Then Return CommandLineExitCode.InvalidArguments
                RunReport(TargetPaths, Config.RunReportSettings, Sub(Work) Work())
                ExportReport(ExportFilePath, Config.ExportOptions, ReportResultsTable, ReportResults, If(Config.ExportOptions.SeparateErrors, ErrorList, Nothing),
                             SettingsForOpenReport.ExcludeDisabled, SettingsForOpenReport.ExcludeUnresolvable)
            Else
                ' Both reports are compared whole, by SID and with server names kept (the config
                ' file holds no other choice); group members only when both reports hold them.
                Dim InitialReport = LoadReportFromFile(Config.ComparisonInitialFile)
                Dim LaterReport = LoadReportFromFile(Config.ComparisonLaterFile)
                ExportComparisonToExcel(ExportFilePath, CompareReports(InitialReport.Results, LaterReport.Results, Config.ComparisonOnlyShowDifferences, False,
                                                                       InitialReport.Settings.ExpandGroups AndAlso LaterReport.Settings.ExpandGroups, False))
            End If
        Catch ex As Exception
            Return CommandLineExitCode.JobFailed
        End Try

        If Config.SendEmail Then
            Try
                EmailToSend = Config.EmailSettings
                EmailToSend.Recipient = Config.EmailRecipient
                EmailToSend.Subject = Config.EmailSubject
                EmailBody = "The attached file holds the results of the NTFS Permissions Reporter command line job " & Config.FilePath
                EmailAttachmentPath = ExportFilePath
                SendEmail()
            Catch ex As Exception
                Return CommandLineExitCode.EmailFailed
            End Try
        End If
        Return CommandLineExitCode.Success
    End Function

End Module
