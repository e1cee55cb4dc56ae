Imports System.Collections.ObjectModel
Imports System.IO
Imports Prinovan.NtfsPermissions

''' <summary>
''' Compares two reports and saves the changes found. ComparisonWindow calls these, and so can a
''' run with no window; nothing here touches a window.
''' </summary>
Partial Public Module Core

    ''' <summary>
    ''' Compares two reports with the engine's ReportComparer on the calling thread (ComparisonWindow
    ''' calls it from a worker thread) and returns every change found, in the order found.
    ''' </summary>
    ''' <param name="InitialRoots">The root folders of the earlier report, or the one folder chosen in it</param>
    ''' <param name="LaterRoots">The root folders of the more recent report, or the one folder chosen in it</param>
    ''' <param name="ChangesOnly">Leaves out the folders and permissions that did not change</param>
    ''' <param name="CompareByAccountName">Matches permissions by account name rather than by SID</param>
    ''' <param name="CompareGroupMembers">Both reports hold group members</param>
    ''' <param name="IgnoreServerNamesInUncPaths">Root folders \\a\share and \\b\share match</param>
    ''' <param name="Comparer">The comparer to run, when the caller handles its ChangeFound and
    ''' ProgressChanged events or may cancel it; Nothing runs a new one</param>
    Public Function CompareReports(InitialRoots As ObservableCollection(Of PermissionsTreeNode), LaterRoots As ObservableCollection(Of PermissionsTreeNode), ChangesOnly As Boolean, CompareByAccountName As Boolean, CompareGroupMembers As Boolean, IgnoreServerNamesInUncPaths As Boolean, Optional Comparer As ReportComparer = Nothing) As List(Of ComparisonResultItem)
        Dim Changes As New List(Of ComparisonResultItem)
        If Comparer Is Nothing Then Comparer = New ReportComparer
        AddHandler Comparer.ChangeFound, AddressOf Changes.Add
        Comparer.Start(InitialRoots, LaterRoots, ChangesOnly, CompareByAccountName, CompareGroupMembers, IgnoreServerNamesInUncPaths)
        Return Changes
    End Function

    ''' <summary>
    ''' Writes the changes found by a comparison to an Excel 2007 (.xlsx) workbook, one row each.
    ''' </summary>
    ''' <param name="FilePath">The file to write; an existing file is replaced</param>
    Public Sub ExportComparisonToExcel(FilePath As String, Changes As IEnumerable(Of ComparisonResultItem))
        Dim Book As New NPOI.XSSF.UserModel.XSSFWorkbook()
        Dim BoldStyle = Book.CreateCellStyle()
        Dim BoldFont = Book.CreateFont()
        BoldFont.IsBold = True
        BoldStyle.SetFont(BoldFont)
        Dim Sheet = Book.CreateSheet("Comparison")
        Dim RowIndex As Integer = 0
        WriteExcelRow(Sheet, RowIndex, {"Change", "Path", "Details"}, BoldStyle)
        For Each Change In Changes
            WriteExcelRow(Sheet, RowIndex, {ComparisonResultItem.GetTypeDisplayText(Change.Type), Change.Path, Change.Details}, Nothing)
        Next
        Sheet.SetColumnWidth(0, 25 * 256)
        Sheet.SetColumnWidth(1, 50 * 256)
        Sheet.SetColumnWidth(2, 100 * 256)

        Using Stream As New FileStream(FilePath, FileMode.Create)
            Book.Write(Stream)
        End Using
    End Sub

End Module
