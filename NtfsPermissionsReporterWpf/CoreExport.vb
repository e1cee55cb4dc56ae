Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Net
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports NPOI.SS.UserModel
Imports Prinovan.NtfsPermissions

''' <summary>
''' Loads reports from .ntpr files and exports them to .ntpr, CSV, HTML, the HTML tree and Excel.
''' LoadSaveProgressDialog and ComparisonSelectionDialog call these on worker threads, so nothing
''' here touches a window.
''' </summary>
Partial Public Module Core

    ''' <summary>
    ''' Exports a report in the format and with the options that ExportOptions holds: the flat
    ''' formats write the table's rows, the tree formats the roots. The window's export (through
    ''' LoadSaveProgressDialog) and the command line run both export through here.
    ''' </summary>
    Public Sub ExportReport(FilePath As String, ExportOptions As ExportSettings, Table As IEnumerable(Of PermissionsTreeNode),
                            Roots As IEnumerable(Of PermissionsTreeNode), Errors As IEnumerable(Of ErrorDetails),
                            ExcludeDisabledAccounts As Boolean, ExcludeUnresolvable As Boolean)
        Select Case ExportOptions.SelectedFormat
            Case ExportSettings.ExportFormat.Csv
                Core.ExportToCsv(FilePath, Table, ExportOptions.SelectedColumnTypes, ExportOptions.ResultsOnly)

            Case ExportSettings.ExportFormat.Excel2007, ExportSettings.ExportFormat.Excel2003
                Core.ExportToExcel(FilePath, Table,
                                    ExportOptions.SelectedColumnTypes,
                                    ExportOptions.ShowPathsOnce, ExportOptions.SeparateMembers,
                                    ExportOptions.SelectedFormat = ExportSettings.ExportFormat.Excel2007,
                                    ExportOptions.ExcelWrap, ExportOptions.ResultsOnly, Errors,
                                    ExcludeDisabledAccounts, ExcludeUnresolvable)

            Case ExportSettings.ExportFormat.Html
                Core.ExportToHtml(FilePath, Table, ExportOptions.SelectedColumnTypes, ExportOptions.ResultsOnly)

            Case ExportSettings.ExportFormat.Ntpr
                Core.ExportToNtpr(FilePath, Roots)

            Case ExportSettings.ExportFormat.HtmlTree
                Core.ExportToHtmlTree(FilePath, Roots, Core.SettingsForOpenReport.ExpandGroups AndAlso ExportOptions.SeparateMembers,
                                      ExportOptions.HtmlTreeSimpleOnly, ExportOptions.HtmlTreeExpandable, ExportOptions.ResultsOnly)

        End Select
    End Sub

    ''' <summary>
    ''' Written into every .ntpr file as NtprFile.CompatVersion.
    ''' </summary>
    Private Const NtprCompatVersion As Integer = 1
    Private Const ReportTitle As String = "NTFS Permissions Report"
    Private Const MembersSheetName As String = "Group Members"

#Region " .ntpr "
    ''' <summary>
    ''' Saves the report's tree roots with the settings of the open report as an .ntpr file.
    ''' </summary>
    ''' <param name="FilePath">The file to write; an existing file is replaced</param>
    ''' <param name="Roots">The root folder nodes, or one node when a branch is exported</param>
    Public Sub ExportToNtpr(FilePath As String, Roots As IEnumerable(Of PermissionsTreeNode))
        Dim Report As New NtprFile With {
            .DateExported = Now,
            .Settings = SettingsForOpenReport,
            .CompatVersion = NtprCompatVersion,
            .Results = New ObservableCollection(Of PermissionsTreeNode)(Roots)
        }
        Using Stream As New FileStream(FilePath, FileMode.Create)
            GetNtprFormatter().Serialize(Stream, Report)
        End Using
    End Sub

    ''' <summary>
    ''' Reads an .ntpr file. Parent links are not saved, so each tree node gets its Parent back here.
    ''' </summary>
    ''' <param name="FilePath">The .ntpr file to read</param>
    Public Function LoadReportFromFile(FilePath As String) As NtprFile
        Dim Report As NtprFile
        Using Stream As New FileStream(FilePath, FileMode.Open, FileAccess.Read)
            Report = DirectCast(GetNtprFormatter().Deserialize(Stream), NtprFile)
        End Using
        If Report.Results IsNot Nothing Then
            For Each Root In Report.Results
                FixNodeParents(Root)
            Next
        End If
        Return Report
    End Function

    ''' <summary>
    ''' Makes a loaded report the open one: its root folders, the table's rows rebuilt from its
    ''' tree, and its settings; the error list of the last run is cleared. Runs where the
    ''' collections live (the window's thread).
    ''' </summary>
    Public Sub OpenReport(Report As NtprFile)
        ReportResults.Clear()
        ReportResultsTable.Clear()
        ErrorList.Clear()
        For Each Root In Report.Results
            Root.IsExpanded = AutoExpandRootFolders
            ReportResults.Add(Root)
            AddTableRows(Root)
        Next
        SettingsForOpenReport = Report.Settings
    End Sub

    ''' <summary>
    ''' Adds the rows that the walk gave the table for Folder and the folders below it, in the same
    ''' order: each permission that matched the filter, with its group members, and the error of a
    ''' folder whose permissions could not be read, before the rows of its subfolders. Excluded
    ''' accounts and folders that did not match are not in a saved tree.
    ''' </summary>
    Private Sub AddTableRows(Folder As PermissionsTreeNode)
        For Each Child In Folder.Children
            If Child.IsPermissionsNode OrElse Child.Type = PermissionsTreeNode.PermissionsTreeNodeType.ErrorInformation Then
                ' The error of a folder whose subfolders could not be listed, its last node, is
                ' only shown in the tree.
                If Child.FilterStatus = FilterItem.FilterMatchStatus.MatchesFilter AndAlso
                   Not (Folder.Type = PermissionsTreeNode.PermissionsTreeNodeType.DirectoryError AndAlso Not Child.IsPermissionsNode AndAlso Child Is Folder.Children.Last) Then
                    ReportResultsTable.Add(Child)
                    For Each Member In Child.Children
                        ReportResultsTable.Add(Member)
                    Next
                End If
            Else
                AddTableRows(Child)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A BinaryFormatter that writes the ObservableCollections of a report (tree nodes and filter
    ''' items) through ObservableCollectionSerializationSurrogate.
    ''' </summary>
    Private Function GetNtprFormatter() As BinaryFormatter
        Dim Context As New StreamingContext(StreamingContextStates.All)
        Dim Selector As New SurrogateSelector
        Selector.AddSurrogate(GetType(ObservableCollection(Of PermissionsTreeNode)), Context, New ObservableCollectionSerializationSurrogate(Of PermissionsTreeNode))
        Selector.AddSurrogate(GetType(ObservableCollection(Of FilterItem)), Context, New ObservableCollectionSerializationSurrogate(Of FilterItem))
        Return New BinaryFormatter(Selector, Context)
    End Function

    ''' <summary>
    ''' Points each child below Node back at its parent.
    ''' </summary>
    Private Sub FixNodeParents(Node As PermissionsTreeNode)
        If Node.Children Is Nothing Then Return
        For Each Child In Node.Children
            Child.Parent = Node
            FixNodeParents(Child)
        Next
    End Sub
#End Region

#Region " CSV and HTML table "
    ''' <summary>
    ''' Writes the table as comma separated values, one row per entry and one field per column.
    ''' </summary>
    ''' <param name="ResultsOnly">Leaves out the row of column headers</param>
    Public Sub ExportToCsv(FilePath As String, Table As IEnumerable(Of PermissionsTreeNode), Columns As List(Of PermissionsColumnType), ResultsOnly As Boolean)
        Using Writer As New StreamWriter(FilePath, False, Encoding.UTF8)
            If Not ResultsOnly Then
                Writer.WriteLine(String.Join(",", Columns.Select(Function(c) CsvField(New PermissionsColumn(c).DisplayText))))
            End If
            For Each Node In Table
                Writer.WriteLine(String.Join(",", Columns.Select(Function(c) CsvField(GetColumnText(Node, c)))))
            Next
        End Using
    End Sub

    Private Function CsvField(Text As String) As String
        Return """" & Text.Replace("""", """""") & """"
    End Function

    ''' <summary>
    ''' Writes the table as a web page.
    ''' </summary>
    ''' <param name="ResultsOnly">Leaves out the title and the report settings above the table</param>
    Public Sub ExportToHtml(FilePath As String, Table As IEnumerable(Of PermissionsTreeNode), Columns As List(Of PermissionsColumnType), ResultsOnly As Boolean)
        Using Writer As New StreamWriter(FilePath, False, Encoding.UTF8)
            WriteHtmlStart(Writer, ResultsOnly)
            Writer.WriteLine("<table>")
            Writer.WriteLine("<tr>" & String.Concat(Columns.Select(Function(c) "<th>" & WebUtility.HtmlEncode(New PermissionsColumn(c).DisplayText) & "</th>")) & "</tr>")
            For Each Node In Table
                Writer.WriteLine("<tr>" & String.Concat(Columns.Select(Function(c) "<td>" & WebUtility.HtmlEncode(GetColumnText(Node, c)) & "</td>")) & "</tr>")
            Next
            Writer.WriteLine("</table>")
            Writer.WriteLine("</body></html>")
        End Using
    End Sub

    ''' <summary>
    ''' Writes the page head and, unless ResultsOnly, the title and the report settings.
    ''' </summary>
    Private Sub WriteHtmlStart(Writer As TextWriter, ResultsOnly As Boolean)
        Writer.WriteLine("<!DOCTYPE html>")
        Writer.WriteLine("<html><head><meta charset=""utf-8""><title>" & ReportTitle & "</title>")
        Writer.WriteLine("<style>body{font-family:Segoe UI,Arial,sans-serif;font-size:10pt}table{border-collapse:collapse}" &
                         "th,td{border:1px solid #aaa;padding:2px 6px;text-align:left}th{background:#dde}" &
                         "ul{list-style:none;padding-left:18px}.allow{color:green}.deny{color:red}.error{color:#a00}.member{color:#555}</style>")
        Writer.WriteLine("</head><body>")
        If Not ResultsOnly Then
            Writer.WriteLine("<h1>" & ReportTitle & "</h1>")
            Writer.WriteLine("<p>" & String.Join("<br>", GetReportSummaryLines().Select(Function(l) WebUtility.HtmlEncode(l))) & "</p>")
        End If
    End Sub
#End Region

#Region " HTML tree "
    ''' <summary>
    ''' Writes the folder tree as a web page: folders, their permissions and, if the report has
    ''' them, the group members below each group's permission.
    ''' </summary>
    ''' <param name="IncludesMembers">The report holds group members, and they are shown</param>
    ''' <param name="SimpleOnly">Shows only the simple permissions, not the advanced ones</param>
    ''' <param name="Expandable">Each folder can be expanded and collapsed; only the roots start open</param>
    ''' <param name="ResultsOnly">Leaves out the title and the report settings above the tree</param>
    Public Sub ExportToHtmlTree(FilePath As String, Roots As IEnumerable(Of PermissionsTreeNode), IncludesMembers As Boolean, SimpleOnly As Boolean, Expandable As Boolean, ResultsOnly As Boolean)
        Using Writer As New StreamWriter(FilePath, False, Encoding.UTF8)
            WriteHtmlStart(Writer, ResultsOnly)
            Writer.WriteLine("<ul>")
            For Each Root In Roots
                WriteHtmlTreeNode(Writer, Root, IncludesMembers, SimpleOnly, Expandable, True)
            Next
            Writer.WriteLine("</ul>")
            Writer.WriteLine("</body></html>")
        End Using
    End Sub

    Private Sub WriteHtmlTreeNode(Writer As TextWriter, Node As PermissionsTreeNode, IncludesMembers As Boolean, SimpleOnly As Boolean, Expandable As Boolean, IsRoot As Boolean)
        Dim Text As String
        Dim Children As IEnumerable(Of PermissionsTreeNode) = If(Node.Children, New ObservableCollection(Of PermissionsTreeNode))
        If IsGroupMember(Node) Then
            Text = "<span class=""member"">" & WebUtility.HtmlEncode(Node.DisplayText) & "</span>"
        ElseIf Node.IsPermissionsNode Then
            Text = "<span class=""" & GetColumnText(Node, PermissionsColumnType.AllowOrDeny).ToLower & """>" & GetColumnText(Node, PermissionsColumnType.AllowOrDeny) & "</span> " &
                WebUtility.HtmlEncode(Node.DisplayText & ": " & Node.SimplePermissionsDescription & " (" & Node.ApplyToDisplayText & ")")
            If Not SimpleOnly Then Text &= " <small>" & WebUtility.HtmlEncode(GetColumnText(Node, PermissionsColumnType.AdvancedPermissions)) & "</small>"
            If Not IncludesMembers Then Children = Enumerable.Empty(Of PermissionsTreeNode)()
        ElseIf Node.Type = PermissionsTreeNode.PermissionsTreeNodeType.ErrorInformation Then
            Text = "<span class=""error"">" & WebUtility.HtmlEncode(Node.DisplayText) & "</span>"
        Else
            Text = "<b>" & WebUtility.HtmlEncode(If(IsRoot OrElse String.IsNullOrEmpty(Node.DisplayText), Node.FullPath, Node.DisplayText)) & "</b> <small>" &
                WebUtility.HtmlEncode(Node.TypeDisplayName & If(String.IsNullOrEmpty(Node.Owner), String.Empty, ", owner: " & Node.Owner)) & "</small>"
        End If

        If Not Children.Any Then
            Writer.WriteLine("<li>" & Text & "</li>")
            Return
        End If
        If Expandable Then
            Writer.WriteLine("<li><details" & If(IsRoot, " open", String.Empty) & "><summary>" & Text & "</summary><ul>")
        Else
            Writer.WriteLine("<li>" & Text & "<ul>")
        End If
        For Each Child In Children
            WriteHtmlTreeNode(Writer, Child, IncludesMembers, SimpleOnly, Expandable, False)
        Next
        Writer.WriteLine(If(Expandable, "</ul></details></li>", "</ul></li>"))
    End Sub
#End Region

#Region " Excel "
    ''' <summary>
    ''' Writes the table to an Excel workbook (.xlsx or .xls).
    ''' </summary>
    ''' <param name="ShowPathsOnce">A path is written only on the first of the rows that share it</param>
    ''' <param name="SeparateMembers">Group members go on their own sheet, once per group, and the
    ''' group's Account cell links to them</param>
    ''' <param name="IsXlsx">Excel 2007 or later; otherwise Excel 97-2003</param>
    ''' <param name="Wrap">Long cell text wraps</param>
    ''' <param name="ResultsOnly">Leaves out the title and the report settings above the table</param>
    ''' <param name="Errors">Written on a sheet of their own; Nothing leaves the sheet out</param>
    ''' <param name="ExcludeDisabled">Leaves out disabled user and computer accounts</param>
    ''' <param name="ExcludeUnresolvable">Leaves out accounts whose SID could not be resolved</param>
    Public Sub ExportToExcel(FilePath As String, Table As IEnumerable(Of PermissionsTreeNode), Columns As List(Of PermissionsColumnType), ShowPathsOnce As Boolean, SeparateMembers As Boolean, IsXlsx As Boolean, Wrap As Boolean, ResultsOnly As Boolean, Errors As IEnumerable(Of ErrorDetails), ExcludeDisabled As Boolean, ExcludeUnresolvable As Boolean)
        Dim Book As IWorkbook
        If IsXlsx Then
            Book = New NPOI.XSSF.UserModel.XSSFWorkbook()
        Else
            Book = New NPOI.HSSF.UserModel.HSSFWorkbook()
        End If
        Dim BoldStyle = Book.CreateCellStyle()
        Dim BoldFont = Book.CreateFont()
        BoldFont.IsBold = True
        BoldStyle.SetFont(BoldFont)
        Dim CellStyle = Book.CreateCellStyle()
        CellStyle.WrapText = Wrap

        Dim Rows = Table.Where(Function(n) Not (ExcludeDisabled AndAlso (n.Principal.Type = SecurityPrincipalDetails.PrincipalType.DisabledUser OrElse
                                                                          n.Principal.Type = SecurityPrincipalDetails.PrincipalType.DisabledComputer)) AndAlso
                                                Not (ExcludeUnresolvable AndAlso n.IsPermissionsNode AndAlso n.Principal.NameCannotBeResolved)).ToList
        Dim Sheet = Book.CreateSheet("Permissions")
        Dim MembersSheet = If(SeparateMembers, Book.CreateSheet(MembersSheetName), Nothing)
        Dim RowIndex As Integer = 0

        If Not ResultsOnly Then
            WriteExcelRow(Sheet, RowIndex, {ReportTitle}, BoldStyle)
            For Each Line In GetReportSummaryLines()
                WriteExcelRow(Sheet, RowIndex, {Line}, Nothing)
            Next
            RowIndex += 1
        End If
        WriteExcelRow(Sheet, RowIndex, Columns.Select(Function(c) New PermissionsColumn(c).DisplayText), BoldStyle)
        For i = 0 To Columns.Count - 1
            Sheet.SetColumnWidth(i, If(Columns(i) = PermissionsColumnType.FullPath OrElse Columns(i) = PermissionsColumnType.AdvancedPermissions, 50, 25) * 256)
        Next

        ' Each group's members are listed once, from the first permission of that group, and every
        ' permission of the group links to that list.
        Dim MemberListRows As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        If SeparateMembers Then
            Dim MemberColumns = Columns.Where(Function(c) c = PermissionsColumnType.PrincipalName OrElse c = PermissionsColumnType.PrincipalDisplayName OrElse
                                                          c = PermissionsColumnType.PrincipalDescription OrElse c = PermissionsColumnType.PrincipalType OrElse
                                                          c = PermissionsColumnType.PrincipalSid OrElse c = PermissionsColumnType.PrincipalGroupScope OrElse
                                                          c = PermissionsColumnType.FromGroup).ToList
            Dim MemberRowIndex As Integer = 0
            For i = 0 To MemberColumns.Count - 1
                MembersSheet.SetColumnWidth(i, 30 * 256)
            Next
            For Each Group In Rows.Where(Function(n) IsGroupMember(n)).GroupBy(Function(n) n.Parent.Principal.Sid, StringComparer.OrdinalIgnoreCase)
                Dim FirstGroupNode = Group.First.Parent
                MemberListRows.Add(Group.Key, MemberRowIndex)
                WriteExcelRow(MembersSheet, MemberRowIndex, {"Members of " & FirstGroupNode.Principal.PrincipalName}, BoldStyle)
                WriteExcelRow(MembersSheet, MemberRowIndex, MemberColumns.Select(Function(c) New PermissionsColumn(c).DisplayText), BoldStyle)
                For Each Member In Group.Where(Function(n) n.Parent Is FirstGroupNode)
                    WriteExcelRow(MembersSheet, MemberRowIndex, MemberColumns.Select(Function(c) GetColumnText(Member, c)), CellStyle)
                Next
                MemberRowIndex += 1
            Next
        End If

        Dim LastPath As String = Nothing
        For Each Node In Rows
            If SeparateMembers AndAlso IsGroupMember(Node) Then Continue For
            Dim SamePath = ShowPathsOnce AndAlso Node.FullPath = LastPath
            LastPath = Node.FullPath
            Dim Row = WriteExcelRow(Sheet, RowIndex, Columns.Select(Function(c) If(SamePath AndAlso (c = PermissionsColumnType.FullPath OrElse c = PermissionsColumnType.RelativePath),
                                                                                    String.Empty, GetColumnText(Node, c))), CellStyle)
            Dim AccountColumn = Columns.IndexOf(PermissionsColumnType.PrincipalName)
            If AccountColumn >= 0 AndAlso MemberListRows.ContainsKey(Node.Principal.Sid) Then
                Dim Link = Book.GetCreationHelper().CreateHyperlink(HyperlinkType.Document)
                Link.Address = "'" & MembersSheetName & "'!A" & (MemberListRows(Node.Principal.Sid) + 1)
                Row.GetCell(AccountColumn).Hyperlink = Link
            End If
        Next

        If Errors IsNot Nothing Then
            Dim ErrorSheet = Book.CreateSheet("Errors")
            Dim ErrorRowIndex As Integer = 0
            WriteExcelRow(ErrorSheet, ErrorRowIndex, {"Time", "Type", "Path", "Error"}, BoldStyle)
            For Each Item In Errors
                WriteExcelRow(ErrorSheet, ErrorRowIndex, {Item.Time, If(Item.Severity = ErrorDetails.ErrorSeverity.Warning, "Warning", "Error"), Item.Path, Item.Message}, CellStyle)
            Next
            ErrorSheet.SetColumnWidth(2, 50 * 256)
            ErrorSheet.SetColumnWidth(3, 80 * 256)
        End If

        Using Stream As New FileStream(FilePath, FileMode.Create)
            Book.Write(Stream)
        End Using
    End Sub

    ''' <summary>
    ''' Writes one row of text cells at RowIndex and moves RowIndex on to the next row.
    ''' </summary>
    Private Function WriteExcelRow(Sheet As ISheet, ByRef RowIndex As Integer, Values As IEnumerable(Of String), Style As ICellStyle) As IRow
        Dim Row = Sheet.CreateRow(RowIndex)
        RowIndex += 1
        Dim i As Integer = 0
        For Each Value In Values
            Dim Cell = Row.CreateCell(i)
            Cell.SetCellValue(Value)
            If Style IsNot Nothing Then Cell.CellStyle = Style
            i += 1
        Next
        Return Row
    End Function
#End Region

#Region " Shared by the exports "
    ''' <summary>
    ''' The text of one column for one table row. Folder and error rows only have their path and
    ''' owner.
    ''' </summary>
    Private Function GetColumnText(Node As PermissionsTreeNode, Column As PermissionsColumnType) As String
        Select Case Column
            Case PermissionsColumnType.FullPath
                Return Node.FullPath
            Case PermissionsColumnType.RelativePath
                Return Node.RelativePath
            Case PermissionsColumnType.Owner
                Return Node.Owner
        End Select
        If Not Node.IsPermissionsNode Then Return String.Empty

        Select Case Column
            Case PermissionsColumnType.PrincipalType
                Return Node.Principal.TypeDisplayText
            Case PermissionsColumnType.PrincipalName
                Return Node.Principal.PrincipalName
            Case PermissionsColumnType.PrincipalDisplayName
                Return Node.Principal.DisplayName
            Case PermissionsColumnType.PrincipalDescription
                Return Node.Principal.Description
            Case PermissionsColumnType.PrincipalSid
                Return Node.Principal.Sid
            Case PermissionsColumnType.PrincipalGroupScope
                Return If(Node.Principal.GroupScopeDisplayText, String.Empty)
            Case PermissionsColumnType.FromGroup
                Return Node.FromGroup
            Case PermissionsColumnType.AllowOrDeny
                Return If(Node.AllowOrDeny.HasValue, Node.AllowOrDenyDescription, String.Empty)
            Case PermissionsColumnType.SimplePermissions
                Return Node.SimplePermissionsDescription
            Case PermissionsColumnType.ApplyTo
                Return Node.ApplyToDisplayText
            Case PermissionsColumnType.IsInherited
                Return If(Node.IsInherited, "Yes", "No")
            Case PermissionsColumnType.AdvancedPermissions
                Return If(Node.AllowOrDeny.HasValue, Node.AdvancedPermissionsDescription, String.Empty)
        End Select
        Return String.Empty
    End Function

    ''' <summary>
    ''' True for a group member's row, whose parent is the group's permission.
    ''' </summary>
    Private Function IsGroupMember(Node As PermissionsTreeNode) As Boolean
        Return Node.Parent IsNot Nothing AndAlso Node.Parent.IsPermissionsNode
    End Function

    ''' <summary>
    ''' Lines that say when the report was exported and with which settings it was run.
    ''' </summary>
    Private Function GetReportSummaryLines() As List(Of String)
        Dim Lines As New List(Of String) From {"Exported: " & Now.ToString}
        Dim Settings = SettingsForOpenReport
        If Settings Is Nothing Then Return Lines
        If Not String.IsNullOrEmpty(Settings.TargetDirectoriesSummary) Then Lines.Add("Directories: " & Settings.TargetDirectoriesSummary)
        If Settings.Filter IsNot Nothing AndAlso Settings.Filter.Children.Count > 0 Then
            Lines.Add("Filter: " & FilterItem.GetFullFilterDescription(Settings.Filter.Children(0), True).Trim)
        End If
        Lines.Add("Group members: " & If(Settings.ExpandGroups, "Yes", "No") & ", directory owners: " & If(Settings.GetOwner, "Yes", "No") &
                  ", levels: " & If(Settings.LimitLevels.HasValue, Settings.LimitLevels.Value.ToString, "All"))
        If Settings.ExcludedDirectories.Count > 0 Then Lines.Add("Excluded directories: " & String.Join("; ", Settings.ExcludedDirectories))
        If Settings.ExcludedAccounts.Count > 0 Then Lines.Add("Excluded accounts: " & String.Join("; ", Settings.ExcludedAccounts))
        Return Lines
    End Function
#End Region

End Module
