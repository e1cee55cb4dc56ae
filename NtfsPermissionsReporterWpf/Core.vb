Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports NtfsStandardLibrary
Imports Prinovan.ActiveDirectory
Imports Prinovan.NtfsPermissions

''' <summary>
''' The program's state and options, shared by its windows. The options are kept in the registry
''' by SettingsEditor: LoadSettings reads them at start and SaveSettings writes them back. Core
''' holds nothing of a WPF type, so that it also runs where WPF does not.
''' </summary>
Partial Public Module Core

#Region " State "
    ''' <summary>
    ''' True while the program runs from the command line with no window.
    ''' </summary>
    Public Silent As Boolean
    ''' <summary>
    ''' The root folders of the open report, as the tree shows them.
    ''' </summary>
    Public ReportResults As New ObservableCollection(Of PermissionsTreeNode)
    ''' <summary>
    ''' The rows of the open report, as the table shows them.
    ''' </summary>
    Public ReportResultsTable As New SortableObservableCollection(Of PermissionsTreeNode)
    Public ErrorList As New ObservableCollection(Of ErrorDetails)
    Public SettingsForOpenReport As New ReportSettings
    ''' <summary>
    ''' The folders offered for a report; the checked ones are reported on.
    ''' </summary>
    Public TargetDirectoryList As New SortableObservableCollection(Of CheckableItem)
    Public RememberedUsernames As New List(Of String)
    Public VisibleColumns As New List(Of PermissionsColumnType)
#End Region

#Region " E-mail "
    ''' <summary>
    ''' The e-mail that SendEmail sends: the SMTP server, port, encryption, log-on and sender, the
    ''' recipients (separated by ";") in Recipient and the subject in Subject.
    ''' </summary>
    Public EmailToSend As SmtpSettings
    Public EmailBody As String
    ''' <summary>
    ''' The file sent with the e-mail; with none, the e-mail goes without an attachment.
    ''' </summary>
    Public EmailAttachmentPath As String
#End Region

#Region " Options "
    Public ThrottleCpuUsage As Boolean
    Public AddDriveLettersOnLaunch As Boolean
    Public ExpandGroupMembersByDefault As Boolean
    Public CheckForUpdatesOnLaunch As Boolean
    Public ShowErrorLogOnError As Boolean
    Public CachePrincipalDetails As Boolean
    Public NoPermissionColours As Boolean
    Public DoNotCheckOpenWindowsOnClose As Boolean
    Public LocalMachineSidLookups As Boolean
    Public HideExcludedPermissionsFromTree As Boolean
    Public CacheGroupMembership As Boolean
    Public AutoExpandRootFolders As Boolean
    Public EveryoneSidMatchesPrincipalFilter As Boolean
#End Region

    ''' <summary>
    ''' Runs once, before Core is first used: the debug log gets its file, and the debug events of
    ''' the Active Directory library are written to it.
    ''' </summary>
    Sub New()
        Log.LogPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                   "Prinovan", "NtfsReporter", "Logs", "Debug.log")
        AddHandler LogWriter.DebugEventLogged, AddressOf Log.WriteDebugEntry
    End Sub

    ''' <summary>
    ''' Reads the options, the visible columns, the target folders and the remembered user names
    ''' from the registry. With AddDriveLettersOnLaunch, the local drives join the target folders.
    ''' </summary>
    Public Sub LoadSettings()
        ThrottleCpuUsage = SettingsEditor.ThrottleCpu
        AddDriveLettersOnLaunch = SettingsEditor.AddDriveLettersOnLaunch
        ExpandGroupMembersByDefault = SettingsEditor.ExpandGroupMembersByDefault
        CheckForUpdatesOnLaunch = SettingsEditor.CheckForUpdates
        ShowErrorLogOnError = SettingsEditor.ShowErrorLogOnError
        CachePrincipalDetails = SettingsEditor.CachePrincipalDetails
        NoPermissionColours = SettingsEditor.NoPermissionColours
        DoNotCheckOpenWindowsOnClose = SettingsEditor.DoNotCheckOpenWindowsOnClose
        LocalMachineSidLookups = SettingsEditor.LocalMachineSidLookup
        HideExcludedPermissionsFromTree = SettingsEditor.HideExcludedPermissionsFromTree
        CacheGroupMembership = SettingsEditor.CacheGroupMembership
        AutoExpandRootFolders = SettingsEditor.AutoExpandRootFolders
        EveryoneSidMatchesPrincipalFilter = SettingsEditor.EveryoneSidMatchesPrincipalFilter

        ' Earlier versions kept the columns by their header texts. With neither list, every column
        ' is shown.
        VisibleColumns = SettingsEditor.VisibleColumns
        If VisibleColumns.Count = 0 Then
            VisibleColumns = SettingsEditor.LegacyVisibleColumns.Where(Function(name) PermissionsColumn.LegacyColumnNameMap.ContainsKey(name)).
                Select(Function(name) PermissionsColumn.LegacyColumnNameMap(name)).ToList
        End If
        If VisibleColumns.Count = 0 Then VisibleColumns = PermissionsColumn.AllColumns.Keys.ToList

        RememberedUsernames = SettingsEditor.RememberedUsernames

        TargetDirectoryList.Clear()
        For Each dirPath In SettingsEditor.TargetDirectories
            TargetDirectoryList.Add(New CheckableItem With {.DisplayText = dirPath})
        Next
        If AddDriveLettersOnLaunch Then
            For Each drive In DriveInfo.GetDrives.Where(Function(d) d.DriveType = DriveType.Fixed)
                Dim driveItem As New CheckableItem With {.DisplayText = drive.Name}
                If Not TargetDirectoryList.Contains(driveItem) Then TargetDirectoryList.Add(driveItem)
            Next
        End If
        TargetDirectoryList.Sort()
    End Sub

    ''' <summary>
    ''' Writes the options, the visible columns, the target folders and the remembered user names
    ''' to the registry.
    ''' </summary>
    Public Sub SaveSettings()
        SettingsEditor.ThrottleCpu = ThrottleCpuUsage
        SettingsEditor.AddDriveLettersOnLaunch = AddDriveLettersOnLaunch
        SettingsEditor.ExpandGroupMembersByDefault = ExpandGroupMembersByDefault
        SettingsEditor.CheckForUpdates = CheckForUpdatesOnLaunch
        SettingsEditor.ShowErrorLogOnError = ShowErrorLogOnError
        SettingsEditor.CachePrincipalDetails = CachePrincipalDetails
        SettingsEditor.NoPermissionColours = NoPermissionColours
        SettingsEditor.DoNotCheckOpenWindowsOnClose = DoNotCheckOpenWindowsOnClose
        SettingsEditor.LocalMachineSidLookup = LocalMachineSidLookups
        SettingsEditor.HideExcludedPermissionsFromTree = HideExcludedPermissionsFromTree
        SettingsEditor.CacheGroupMembership = CacheGroupMembership
        SettingsEditor.AutoExpandRootFolders = AutoExpandRootFolders
        SettingsEditor.EveryoneSidMatchesPrincipalFilter = EveryoneSidMatchesPrincipalFilter
        SettingsEditor.VisibleColumns = VisibleColumns
        SettingsEditor.RememberedUsernames = RememberedUsernames
        SettingsEditor.TargetDirectories = TargetDirectoryList.Select(Function(item) item.DisplayText).ToList
    End Sub

    ''' <summary>
    ''' Opens the folder of the debug log in the file browser.
    ''' </summary>
    Public Sub OpenLogFileLocation()
        Dim logFolder As String = Path.GetDirectoryName(Log.LogPath)
        Directory.CreateDirectory(logFolder)
        Process.Start(logFolder)
    End Sub

    ''' <summary>
    ''' Runs a report on the calling thread (the window calls it from a worker thread): clears
    ''' ReportResults, ReportResultsTable and ErrorList, resets the engine, hands it the settings,
    ''' the options and the five callbacks, walks each path, and sets SettingsForOpenReport. Invoke
    ''' runs each callback's work where the collections live (the window passes
    ''' Sub(a) Dispatcher.Invoke(a); a silent run or a test passes Sub(a) a()).
    ''' </summary>
    ''' <param name="TargetPaths">The folders to report on; each becomes a root of the tree</param>
    ''' <param name="Settings">The report's settings; its Filter holds the root group at Children(0)</param>
    Public Sub RunReport(TargetPaths As IEnumerable(Of String), Settings As ReportSettings, Invoke As Action(Of Action))
        Invoke(Sub()
                   ReportResults.Clear()
                   ReportResultsTable.Clear()
                   ErrorList.Clear()
               End Sub)

        ' Reset empties the engine's settings and clears Cancelled, so both are set after it.
        PermissionsReporter.Reset()
        Settings.TargetDirectoriesSummary = String.Join(", ", TargetPaths)
        PermissionsReporter.Settings = Settings
        PermissionsReporter.AutoExpandGroups = ExpandGroupMembersByDefault
        PermissionsReporter.UseLocalMachineForSidLookups = LocalMachineSidLookups
        PermissionsReporter.ThrottleCpuUsage = ThrottleCpuUsage
        PermissionsReporter.CachePrincipalDetails = CachePrincipalDetails
        PermissionsReporter.CacheGroupMembership = CacheGroupMembership
        PermissionsReporter.EveryoneSidMatchesPrincipalFilter = EveryoneSidMatchesPrincipalFilter
        PermissionsReporter.HideSiblingMatches = HideExcludedPermissionsFromTree

        ' The engine reads a folder's Children and each node's Parent as soon as a callback
        ' returns, so each one does its work before it returns.
        PermissionsReporter.AddNodeCallback = Sub(Parent, Node) Invoke(Sub()
                                                                           Node.Parent = Parent
                                                                           Parent.Children.Add(Node)
                                                                       End Sub)
        PermissionsReporter.AddNodesCallback = Sub(Parent, Nodes) Invoke(Sub()
                                                                             For Each Node In Nodes
                                                                                 Node.Parent = Parent
                                                                                 Parent.Children.Add(Node)
                                                                             Next
                                                                         End Sub)
        PermissionsReporter.AddNodeToTableCallback = Sub(Node) Invoke(Sub() ReportResultsTable.Add(Node))
        ' Nodes compare equal by value, so the exact instance is looked for. A folder with no
        ' parent is a root of the tree.
        PermissionsReporter.RemoveNodeCallback = Sub(Parent, Node) Invoke(Sub()
                                                                              Dim Siblings = If(Parent Is Nothing, ReportResults, Parent.Children)
                                                                              For Index = 0 To Siblings.Count - 1
                                                                                  If Siblings(Index) Is Node Then
                                                                                      Siblings.RemoveAt(Index)
                                                                                      Exit For
                                                                                  End If
                                                                              Next
                                                                          End Sub)
        PermissionsReporter.ErrorCallback = Sub(Details) Invoke(Sub() ErrorList.Add(Details))

        For Each TargetPath In TargetPaths
            Dim Root As New PermissionsTreeNode(TargetPath, TargetPath, PermissionsTreeNode.PermissionsTreeNodeType.DirectoryLoading, False) With {
                .IsLoading = True, .IsExpanded = AutoExpandRootFolders, .FilterStatus = FilterItem.FilterMatchStatus.CheckingFilter}
            Invoke(Sub() ReportResults.Add(Root))
            Call New PermissionsReporter().RecursiveGetPermissions(Root, 1, TargetPath, True)
        Next

        SettingsForOpenReport = Settings
    End Sub

    ''' <summary>
    ''' Asks where to save the report settings, then saves them there.
    ''' </summary>
    Public Sub SaveReportSettings(Settings As ReportSettings)
        Using Dialog As New System.Windows.Forms.SaveFileDialog With {.Filter = "XML Files (*.xml)|*.xml", .FileName = "NTFS Permissions Reporter Settings"}
            If Dialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                Settings.SavedDate = Now
                Settings.Author = Environment.UserName
                Settings.SaveToFile(Dialog.FileName)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Sends EmailToSend through its SMTP server, with EmailBody as its text and the file at
    ''' EmailAttachmentPath attached. It logs on to the server only when a user name is given.
    ''' Throws when the server cannot be reached or refuses the e-mail.
    ''' </summary>
    Public Sub SendEmail()
        Using Client As New SmtpClient(EmailToSend.Server, EmailToSend.Port),
              Message As New MailMessage With {.From = New MailAddress(EmailToSend.Sender), .Subject = EmailToSend.Subject, .Body = EmailBody}
            Client.EnableSsl = EmailToSend.UseSsl
            If Not String.IsNullOrEmpty(EmailToSend.Username) Then
                Client.UseDefaultCredentials = False
                Client.Credentials = New NetworkCredential(EmailToSend.Username, EmailToSend.Password)
            End If
            For Each Recipient In EmailToSend.Recipient.Split(";"c).Where(Function(address) Not String.IsNullOrWhiteSpace(address))
                Message.To.Add(Recipient.Trim)
            Next
            If Not String.IsNullOrEmpty(EmailAttachmentPath) Then Message.Attachments.Add(New Attachment(EmailAttachmentPath))
            Client.Send(Message)
        End Using
    End Sub

End Module
