Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Security.AccessControl
Imports NPOI.SS.UserModel
Imports NtfsPermissionsReporterWpf
Imports Prinovan.NtfsPermissions
Imports Xunit

''' <summary>
''' Exports a small report, built from the engine's node types as the walk builds them, to each
''' format through Core, and reads each file back. Core's state is shared, hence the collection.
''' </summary>
<Collection("Core")>
Public Class ExportTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own temp folder, named with a GUID.
    ''' </summary>
    Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), "ExportTests-" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' The tree built in the constructor and used by the NTPR and HTML tree exports.
    ''' </summary>
    Private ReadOnly _Root As PermissionsTreeNode
    ''' <summary>
    ''' A flat list of every permission and member node in insertion order. It is the input for the
    ''' CSV, HTML table and Excel exports.
    ''' </summary>
    Private ReadOnly _Table As New List(Of PermissionsTreeNode)
    ''' <summary>
    ''' These columns produce the headers "Path", "Account", "Type" and "Permission (Simple)", in
    ''' that order.
    ''' </summary>
    Private ReadOnly _Columns As New List(Of PermissionsColumnType) From {PermissionsColumnType.FullPath, PermissionsColumnType.PrincipalName, PermissionsColumnType.AllowOrDeny, PermissionsColumnType.SimplePermissions}

    Public Sub New()
        Directory.CreateDirectory(_Folder)
        ' AddPermission copies the folder's Owner, so the root's entries carry this owner while
        ' Sub's entries get none.
        _Root = New PermissionsTreeNode("C:\Data", "C:\Data", PermissionsTreeNode.PermissionsTreeNodeType.DirectoryComplete, False) With {.Owner = "CORP\admin"}
        Dim Sub1 = New PermissionsTreeNode("Sub", "C:\Data\Sub", PermissionsTreeNode.PermissionsTreeNodeType.DirectoryComplete, False)
        ' The table order ends up as: allowed Modify user, group, its enabled member, its disabled
        ' member, then in Sub the denied Write entry, the unresolvable SID, the group again, and
        ' its member. That is eight rows.
        Dim Alice = AddPermission(_Root, "CORP\alice", "S-1-5-21-1-1-1-1001", FileSystemRights.Modify, True)
        Dim Sales = AddPermission(_Root, "CORP\Sales", "S-1-5-21-1-1-1-2001", FileSystemRights.ReadAndExecute, True)
        ' AddPermission always makes a User principal, so the group type is set afterwards.
        Sales.Principal.Type = SecurityPrincipalDetails.PrincipalType.Group
        AddMember(Sales, "CORP\bob", SecurityPrincipalDetails.PrincipalType.User)
        AddMember(Sales, "CORP\carol", SecurityPrincipalDetails.PrincipalType.DisabledUser)
        ' Sub is added after the root's two entries, so it is the root's third child. Its Parent
        ' is set by hand, as the walk's callback does.
        _Root.Children.Add(Sub1)
        Sub1.Parent = _Root
        AddPermission(Sub1, "CORP\mallory", "S-1-5-21-1-1-1-1003", FileSystemRights.Write, False)
        ' The account name is the SID itself and NameCannotBeResolved is set, so exports that
        ' exclude unresolvable accounts drop this entry.
        Dim Unresolved = AddPermission(Sub1, "S-1-5-21-1-1-1-9999", "S-1-5-21-1-1-1-9999", FileSystemRights.Read, True)
        Unresolved.Principal.NameCannotBeResolved = True
        ' The same group appears again under Sub, with only the enabled member. The Excel test
        ' relies on this to check the group is listed once.
        Dim SecondSales = AddPermission(Sub1, "CORP\Sales", "S-1-5-21-1-1-1-2001", FileSystemRights.ReadAndExecute, True)
        AddMember(SecondSales, "CORP\bob", SecurityPrincipalDetails.PrincipalType.User)

        ' These are the settings written into the NTPR file and shown in the HTML settings
        ' summaries.
        Core.SettingsForOpenReport = New ReportSettings With {.ExpandGroups = True, .GetOwner = True, .TargetDirectoriesSummary = "C:\Data", .Filter = New FilterItem}
        ' The filter's root holds one empty group, so the saved filter has a child whose IsRoot
        ' can be checked after loading.
        Core.SettingsForOpenReport.Filter.Children.Add(New FilterItem With {.IsRoot = True, .IsGroup = True})
        ' A name-type exclusion, which the HTML summary renders as "Any directory named Temp".
        Core.SettingsForOpenReport.ExcludedDirectories.Add(New ExcludedDirectory With {.Path = "Temp", .Type = ExcludedDirectory.ExcludedDirectoryType.DirectoryName})
    End Sub

    ''' <summary>
    ''' A permission node as GetPermissionsNodes makes it, added to the folder and to the table.
    ''' </summary>
    Private Function AddPermission(Folder As PermissionsTreeNode, Account As String, Sid As String, Rights As FileSystemRights, Allow As Boolean) As PermissionsTreeNode
        ' RelativePath drops the first 7 characters of the folder path. "C:\Data" is 7 characters
        ' and gives "", while "C:\Data\Sub" gives "\Sub".
        Dim Node As New PermissionsTreeNode With {.FullPath = Folder.FullPath, .IsPermissionsNode = True, .Type = PermissionsTreeNode.PermissionsTreeNodeType.User,
                                                  .RelativePath = Folder.FullPath.Remove(0, 7), .Owner = Folder.Owner, .Permissions = Rights, .AllowOrDeny = Allow,
                                                  .ApplyTo = PermissionsReporter.ApplyToOption.ThisFolderSubFoldersAndFiles, .DisplayText = Account, .Parent = Folder}
        ' The principal is always a resolvable User; callers change the type or the flag
        ' afterwards.
        Node.Principal = New SecurityPrincipalDetails With {.PrincipalName = Account, .DisplayName = Account, .Sid = Sid, .Type = SecurityPrincipalDetails.PrincipalType.User, .NameCannotBeResolved = False}
        Folder.Children.Add(Node)
        _Table.Add(Node)
        Return Node
    End Function

    ''' <summary>
    ''' A group member node as AddGroupMemberNodes makes it.
    ''' </summary>
    Private Sub AddMember(Group As PermissionsTreeNode, Account As String, Type As SecurityPrincipalDetails.PrincipalType)
        ' The member copies the group's path, rights, allow/deny and ApplyTo, so a member row in
        ' the table shows the access it gets through the group.
        Dim Member As New PermissionsTreeNode("[Direct Member] " & Account, Group.FullPath, PermissionsTreeNode.PermissionsTreeNodeType.Unknown, True) With {
            .FromGroup = Group.Principal.PrincipalName, .Type = Type, .Parent = Group, .RelativePath = Group.RelativePath, .Permissions = Group.Permissions,
            .AllowOrDeny = Group.AllowOrDeny, .ApplyTo = Group.ApplyTo}
        ' The SID suffix is 3000 plus the current table size. The first member is added at size 2
        ' and gets 3002, the second 3003, and the member under Sub 3007.
        Member.Principal = New SecurityPrincipalDetails With {.PrincipalName = Account, .DisplayName = Account, .Sid = "S-1-5-21-1-1-1-" & (3000 + _Table.Count), .Type = Type, .NameCannotBeResolved = False}
        Group.Children.Add(Member)
        _Table.Add(Member)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Core is shared by the collection, so the open-report settings are cleared for the next
        ' test.
        Core.SettingsForOpenReport = Nothing
        Directory.Delete(_Folder, True)
    End Sub

    <Fact>
    Public Sub NtprSavedAndLoadedKeepsTreeSettingsAndParentLinks()
        Dim FilePath = Path.Combine(_Folder, "report.ntpr")
        ' As a window bound to the filter does: its handler is not serializable.
        AddHandler Core.SettingsForOpenReport.Filter.Children(0).PropertyChanged, Sub(s, e) _Table.Clear()
        ' The export has to succeed even with that handler attached to a filter item.
        Core.ExportToNtpr(FilePath, New ObservableCollection(Of PermissionsTreeNode) From {_Root})

        Dim Report = Core.LoadReportFromFile(FilePath)

        ' CompatVersion 1 and a DateExported within five minutes of now show the header is written
        ' at export time.
        Assert.Equal(1, Report.CompatVersion)
        Assert.True((Now - Report.DateExported).TotalMinutes < 5)
        ' The settings come back as they were held in Core.SettingsForOpenReport at export.
        Assert.True(Report.Settings.ExpandGroups)
        Assert.Equal("Temp", Report.Settings.ExcludedDirectories.Single.Path)
        Assert.True(Report.Settings.Filter.Children(0).IsRoot)
        Dim Root = Report.Results.Single
        ' A loaded root has no parent, while the assertions below show every loaded child points
        ' at its loaded parent object.
        Assert.Null(Root.Parent)
        Assert.Equal("CORP\admin", Root.Owner)
        ' Child order is kept: the two entries, then the subfolder.
        Assert.Equal({"CORP\alice", "CORP\Sales", "Sub"}, Root.Children.Select(Function(n) If(n.IsPermissionsNode, n.Principal.PrincipalName, n.DisplayText)))
        Dim Sales = Root.Children(1)
        ' The simple description is derived from the ReadAndExecute rights.
        Assert.Equal("Read and Execute", Sales.SimplePermissionsDescription)
        Assert.Equal({"CORP\bob", "CORP\carol"}, Sales.Children.Select(Function(n) n.Principal.PrincipalName))
        Assert.Same(Sales, Sales.Children(0).Parent)
        Assert.Same(Root, Sales.Parent)
        Dim Sub1 = Root.Children(2)
        Assert.Same(Root, Sub1.Parent)
        Assert.Equal(3, Sub1.Children.Count)
        Assert.All(Sub1.Children, Sub(n) Assert.Same(Sub1, n.Parent))
        ' Sub's first entry is the denied one. AllowOrDeny is nullable, hence .Value.
        Assert.False(Sub1.Children(0).AllowOrDeny.Value)
    End Sub

    <Fact>
    Public Sub LoadedReportOpensWithTheTableItsWalkGave()
        ' The walk's entries stand in for the ACLs: the filter takes the allowed ones. "a" keeps its
        ' error node, nothing in "b" matches, and "gone" vanishes before its subfolders are listed.
        Dim WalkRoot = Path.Combine(_Folder, "walk")
        ' "gone" is created so the walk lists it; the callback below then deletes it.
        For Each Name In {"a", "b", "gone"}
            Directory.CreateDirectory(Path.Combine(WalkRoot, Name))
        Next
        ' Builds an unattached allowed or denied Modify entry. Its SID ends in the length of the
        ' account name, for example 10 for a ten-character name.
        Dim Entry = Function(Account As String, Allow As Boolean) New PermissionsTreeNode(Account, String.Empty, PermissionsTreeNode.PermissionsTreeNodeType.User, True) With {
            .AllowOrDeny = Allow, .Permissions = FileSystemRights.Modify, .Principal = New SecurityPrincipalDetails With {.PrincipalName = Account, .Sid = "S-1-5-21-1-1-1-" & Account.Length}}
        ' A single filter item with AllowOrDeny set to True, so only allowed entries match.
        Dim Run As New WalkRun(WalkRoot, WalkRun.NewSettings(New FilterItem With {
                                   .TargetProperty = New FilterTargetProperty(FilterTargetProperty.TargetPropertyType.AllowOrDeny),
                                   .PropertyOperator = New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.IsOperator),
                                   .Value = New FilterValue With {.RawValue = True, .Options = FilterValue.ValueOption.IsAllowOrDeny}}),
                               Function(Folder, Nodes)
                                   ' After "gone" is deleted, execution falls through to the
                                   ' default entries, so the root and "gone" both get the same
                                   ' three.
                                   Select Case Folder.DisplayText
                                       Case "a" : Return Nodes
                                       Case "b" : Return {Entry("CORP\mallory", False)}
                                       Case "gone" : Directory.Delete(Folder.FullPath)
                                   End Select
                                   Dim Sales = Entry("CORP\Sales", True)
                                   ' The group's member node is attached in advance, so the group
                                   ' reaches the walk already holding a child.
                                   Sales.Children.Add(New PermissionsTreeNode("[Direct Member] CORP\bob", String.Empty, PermissionsTreeNode.PermissionsTreeNodeType.User, True) With {.Parent = Sales})
                                   Return {Entry("CORP\alice", True), Entry("CORP\mallory", False), Sales}
                               End Function)
        Dim FilePath = Path.Combine(_Folder, "walk.ntpr")
        ' This exports the walk's Roots as they stand after filtering.
        Core.ExportToNtpr(FilePath, Run.Roots)
        ' A stale error is added so the test can see OpenReport clear the list.
        Core.ErrorList.Add(New ErrorDetails("12:00", "From the last run", ErrorDetails.ErrorSeverity.Warning, WalkRoot))

        Dim Report = Core.LoadReportFromFile(FilePath)
        Core.OpenReport(Report)

        ' Same instance: OpenReport uses the loaded nodes and settings directly rather than
        ' copies.
        Assert.Same(Report.Results.Single, Core.ReportResults.Single)
        Assert.Same(Report.Settings, Core.SettingsForOpenReport)
        Assert.Empty(Core.ErrorList)
        Assert.Equal(7, Run.Table.Count)
        ' Assert.Equal on sequences checks count and order, so the table OpenReport builds from
        ' the loaded tree lines up row for row with the walk's table.
        Assert.Equal(Run.Table.Select(Function(n) n.DisplayText), Core.ReportResultsTable.Select(Function(n) n.DisplayText))
    End Sub

    <Fact>
    Public Sub CsvHasChosenColumnsAndHeadersUnlessResultsOnly()
        Dim FilePath = Path.Combine(_Folder, "report.csv")
        ' The final False means the header line is written.
        Core.ExportToCsv(FilePath, _Table, _Columns, False)
        Dim Lines = File.ReadAllLines(FilePath)
        ' Every field is quoted. The headers come from the chosen column types.
        Assert.Equal("""Path"",""Account"",""Type"",""Permission (Simple)""", Lines(0))
        Assert.Equal("""C:\Data"",""CORP\alice"",""Allow"",""Modify""", Lines(1))
        Assert.Equal("""C:\Data\Sub"",""CORP\mallory"",""Deny"",""Write""", Lines(5))
        ' Every table entry gets a line, including members and the unresolvable SID.
        Assert.Equal(_Table.Count + 1, Lines.Length)

        ' With results only, the first line is already data.
        Core.ExportToCsv(FilePath, _Table, _Columns, True)
        Assert.Equal("""C:\Data"",""CORP\alice"",""Allow"",""Modify""", File.ReadAllLines(FilePath)(0))
    End Sub

    <Fact>
    Public Sub HtmlHasTableAndSettingsUnlessResultsOnly()
        Dim FilePath = Path.Combine(_Folder, "report.html")
        ' False keeps the settings summary in the page.
        Core.ExportToHtml(FilePath, _Table, _Columns, False)
        Dim Html = File.ReadAllText(FilePath)
        Assert.Contains("<tr><th>Path</th><th>Account</th><th>Type</th><th>Permission (Simple)</th></tr>", Html)
        Assert.Contains("<tr><td>C:\Data\Sub</td><td>CORP\mallory</td><td>Deny</td><td>Write</td></tr>", Html)
        ' The summary is rendered from Core.SettingsForOpenReport, not from the table.
        Assert.Contains("Excluded directories: Any directory named Temp", Html)

        Core.ExportToHtml(FilePath, _Table, _Columns, True)
        Html = File.ReadAllText(FilePath)
        ' Results only drops the settings summary but keeps the table header.
        Assert.DoesNotContain("Excluded directories", Html)
        Assert.Contains("<th>Path</th>", Html)
    End Sub

    <Fact>
    Public Sub HtmlTreeHonoursMembersSimpleOnlyAndExpandable()
        Dim FilePath = Path.Combine(_Folder, "tree.html")
        Dim Roots = {_Root}
        ' From the assertions: the first flag includes member nodes, the second limits output to
        ' simple permissions, the third makes folders collapsible, and the fourth leaves out the
        ' settings summary.
        Core.ExportToHtmlTree(FilePath, Roots, True, False, True, False)
        Dim Html = File.ReadAllText(FilePath)
        ' Only the top folder's details element opens; nested folders start collapsed.
        Assert.Contains("<details open><summary><b>C:\Data</b>", Html)
        Assert.Contains("<details><summary><b>Sub</b>", Html)
        Assert.Contains("[Direct Member] CORP\bob", Html)
        ' A denied entry shows a deny span, the account, the simple permission and the apply-to
        ' text.
        Assert.Contains("<span class=""deny"">Deny</span> CORP\mallory: Write (This folder, subfolders and files)", Html)
        ' The advanced rights list, which includes "Write Data", appears only when simple-only is
        ' off.
        Assert.Contains("Write Data", Html)
        Assert.Contains("Directories: C:\Data", Html)

        ' Every flag is flipped relative to the first call.
        Core.ExportToHtmlTree(FilePath, Roots, False, True, False, True)
        Html = File.ReadAllText(FilePath)
        Assert.DoesNotContain("[Direct Member]", Html)
        Assert.DoesNotContain("Write Data", Html)
        Assert.DoesNotContain("<details", Html)
        Assert.DoesNotContain("Directories: C:\Data", Html)
        ' Without collapsible folders, each folder is a plain list item.
        Assert.Contains("<li><b>C:\Data</b>", Html)
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub ExcelHonoursPathsOnceMembersErrorsAndExclusions(IsXlsx As Boolean)
        ' The same checks run for both workbook formats, chosen by IsXlsx.
        Dim FilePath = Path.Combine(_Folder, If(IsXlsx, "report.xlsx", "report.xls"))
        ' One MinorError row for the Errors sheet. It is rendered as "Error".
        Dim Errors = {New ErrorDetails("12:00", "Access denied", ErrorDetails.ErrorSeverity.MinorError, "C:\Data\Locked")}
        ' From the assertions, these flags print each path once, put members on their own sheet,
        ' add the Errors sheet and exclude disabled and unresolvable accounts.
        Core.ExportToExcel(FilePath, _Table, _Columns, True, True, IsXlsx, True, True, Errors, True, True)

        Using Stream As New FileStream(FilePath, FileMode.Open, FileAccess.Read)
            Dim Book = WorkbookFactory.Create(Stream)
            ' The sheet order is fixed: permissions, then members, then errors.
            Assert.Equal({"Permissions", "Group Members", "Errors"}, Enumerable.Range(0, Book.NumberOfSheets).Select(Function(i) Book.GetSheetName(i)))
            Dim Rows = ReadSheet(Book.GetSheet("Permissions"))
            ' Members are on their own sheet; the unresolvable SID is left out.
            Assert.Equal({"Path", "Account", "Type", "Permission (Simple)"}, Rows(0))
            Assert.Equal({"C:\Data", "CORP\alice", "Allow", "Modify"}, Rows(1))
            ' The path cell is empty when the row's folder matches the row above.
            Assert.Equal({"", "CORP\Sales", "Allow", "Read and Execute"}, Rows(2))
            Assert.Equal({"C:\Data\Sub", "CORP\mallory", "Deny", "Write"}, Rows(3))
            ' This row also has an empty path: its folder matches the row above, and the
            ' unresolvable entry between them was excluded.
            Assert.Equal({"", "CORP\Sales", "Allow", "Read and Execute"}, Rows(4))
            ' Header plus four entries: members and the unresolvable SID are not on this sheet.
            Assert.Equal(5, Rows.Count)
            ' With this option, path cells wrap.
            Assert.True(Book.GetSheet("Permissions").GetRow(1).GetCell(0).CellStyle.WrapText)

            ' The group is listed once, without the disabled member, and both of its rows link there.
            Dim Members = ReadSheet(Book.GetSheet("Group Members"))
            ' The sheet holds a title row, an account header and the enabled member only. The
            ' group is listed once although it has two permission rows.
            Assert.Equal({"Members of CORP\Sales"}, Members(0))
            Assert.Equal({"Account"}, Members(1))
            Assert.Equal({"CORP\bob"}, Members(2))
            Assert.Equal(3, Members.Count)
            ' Both group rows link to the top of the members sheet; the plain user row in the
            ' assertion below has no link.
            Assert.Equal("'Group Members'!A1", Book.GetSheet("Permissions").GetRow(2).GetCell(1).Hyperlink.Address)
            Assert.Equal("'Group Members'!A1", Book.GetSheet("Permissions").GetRow(4).GetCell(1).Hyperlink.Address)
            Assert.Null(Book.GetSheet("Permissions").GetRow(1).GetCell(1).Hyperlink)

            ' Row 1 sits below the sheet's header. MinorError severity is written as "Error".
            Assert.Equal({"12:00", "Error", "C:\Data\Locked", "Access denied"}, ReadSheet(Book.GetSheet("Errors"))(1))
        End Using
    End Sub

    <Fact>
    Public Sub ExcelWithoutOptionsHasTitleMembersInlineAndNoErrorSheet()
        Dim FilePath = Path.Combine(_Folder, "report.xlsx")
        ' Every option is off and no error list is given.
        Core.ExportToExcel(FilePath, _Table, _Columns, False, False, True, False, False, Nothing, False, False)

        Using Stream As New FileStream(FilePath, FileMode.Open, FileAccess.Read)
            Dim Book = WorkbookFactory.Create(Stream)
            Assert.Equal(1, Book.NumberOfSheets)
            Dim Rows = ReadSheet(Book.GetSheetAt(0))
            ' A single sheet, starting with a one-cell title row.
            Assert.Equal("NTFS Permissions Report", Rows(0).Single)
            ' The header is found by search because rows sit between the title and the header; the
            ' assertion below only requires at least one.
            Dim HeaderIndex = Rows.FindIndex(Function(r) r.FirstOrDefault = "Path")
            Assert.True(HeaderIndex > 1)
            ' Members follow their group inline: the group is at header+2 and its disabled member
            ' at header+4, kept because exclusions are off. The member shows the group's rights.
            Assert.Equal({"C:\Data", "CORP\Sales", "Allow", "Read and Execute"}, Rows(HeaderIndex + 2))
            Assert.Equal({"C:\Data", "CORP\carol", "Allow", "Read and Execute"}, Rows(HeaderIndex + 4))
            ' Every one of the eight table entries gets a row after the header.
            Assert.Equal(_Table.Count, Rows.Count - HeaderIndex - 1)
            ' Without the option, path cells do not wrap.
            Assert.False(Book.GetSheetAt(0).GetRow(HeaderIndex + 1).GetCell(0).CellStyle.WrapText)
        End Using
    End Sub

    Private Shared Function ReadSheet(Sheet As ISheet) As List(Of String())
        Dim Rows As New List(Of String())
        ' LastRowNum is the zero-based index of the last row, so the loop is inclusive.
        For i = 0 To Sheet.LastRowNum
            Dim Row = Sheet.GetRow(i)
            ' A missing row becomes an empty array, so list indexes match sheet row numbers. Cells
            ' lists only defined cells, and StringCellValue expects text cells.
            Rows.Add(If(Row Is Nothing, New String() {}, Row.Cells.Select(Function(c) c.StringCellValue).ToArray))
        Next
        Return Rows
    End Function

End Class
