Imports NPOI.SS.UserModel
Imports NtfsPermissionsReporterWpf
Imports Prinovan.NtfsPermissions
Imports Prinovan.NtfsPermissions.PermissionsTreeNode
Imports Xunit

''' <summary>
''' Two reports saved as .ntpr files, loaded back and compared through Core as ComparisonWindow
''' compares them; the changes saved as the window saves them.
''' </summary>
<Collection("Core")>
Public Class CompareTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own temp folder, named with a GUID so runs cannot collide.
    ''' </summary>
    Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), "CompareTests-" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_Folder)
        ' ExportToNtpr takes no settings argument; it stores Core.SettingsForOpenReport in the
        ' file. A fresh ReportSettings is therefore placed there before each test.
        Core.SettingsForOpenReport = New ReportSettings
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_Folder, True)
    End Sub

    ''' <summary>
    ''' The report makes a round trip through disk, so the comparison works on nodes as
    ''' LoadReportFromFile rebuilds them rather than on the objects built in memory.
    ''' </summary>
    Private Function SaveAndLoad(Name As String, Root As PermissionsTreeNode) As NtprFile
        Dim FilePath = Path.Combine(_Folder, Name & ".ntpr")
        Core.ExportToNtpr(FilePath, {Root})
        Return Core.LoadReportFromFile(FilePath)
    End Function

    ''' <summary>
    ''' Each change is reduced to "Type Path", so a whole result can be compared with a plain string
    ''' array, order included.
    ''' </summary>
    Private Shared Function Describe(Changes As IEnumerable(Of ComparisonResultItem)) As String()
        Return Changes.Select(Function(c) c.Type.ToString & " " & c.Path).ToArray
    End Function

    <Fact>
    Public Sub SavedReportsCompareAndTheChangesSaveToExcel()
        ' This is read-and-execute plus Synchronize. The same entry appears in both reports, so it
        ' should produce no change.
        Const Read = FileSystemRights.ReadAndExecute Or FileSystemRights.Synchronize
        ' The earlier report is a root on the first server with one entry and a subfolder "old".
        Dim Initial = SaveAndLoad("initial", ReportComparerTests.Folder("\\srv1\data", PermissionsTreeNodeType.DirectoryComplete, "CORP\ann",
                                                                         ReportComparerTests.Ace("\\srv1\data", "CORP\a", "S-1-5-21-1-1-1-1", Read),
                                                                         ReportComparerTests.Folder("\\srv1\data\old", PermissionsTreeNodeType.DirectoryComplete, "CORP\ann")))
        ' The later report is the same share on a second server. It has the shared entry plus one
        ' for a second account, and no "old" subfolder.
        Dim Later = SaveAndLoad("later", ReportComparerTests.Folder("\\srv2\data", PermissionsTreeNodeType.DirectoryComplete, "CORP\ann",
                                                                     ReportComparerTests.Ace("\\srv2\data", "CORP\a", "S-1-5-21-1-1-1-1", Read),
                                                                     ReportComparerTests.Ace("\\srv2\data", "CORP\b", "S-1-5-21-1-1-1-2", Read)))

        ' With server names ignored the two roots are one folder.
        Dim Changes = Core.CompareReports(Initial.Results, Later.Results, True, False, False, True)
        ' The unchanged entry yields nothing. The missing subfolder is reported under the earlier
        ' report's path and the extra entry under the later report's path.
        Assert.Equal({"DeletedDirectory \\srv1\data\old", "NewPermission \\srv2\data"}, Describe(Changes))
        ' When server names are compared, the roots differ, so a single RootDirectoryMissing is
        ' returned and nothing beneath the roots is compared.
        Assert.Equal({"RootDirectoryMissing \\srv1\data"}, Describe(Core.CompareReports(Initial.Results, Later.Results, True, False, False, False)))

        Dim FilePath = Path.Combine(_Folder, "comparison.xlsx")
        ' This exports the two changes from the comparison that ignored server names.
        Core.ExportComparisonToExcel(FilePath, Changes)
        Using Stream As New FileStream(FilePath, FileMode.Open, FileAccess.Read)
            Dim Sheet = WorkbookFactory.Create(Stream).GetSheetAt(0)
            ' The first row holds the three column headers.
            Assert.Equal({"Change", "Path", "Details"}, Sheet.GetRow(0).Cells.Select(Function(c) c.StringCellValue))
            ' The sheet shows a readable label and a details text rather than the enum name.
            Assert.Equal({"Directory removed", "\\srv1\data\old", "Directory does not exist in more recent report"}, Sheet.GetRow(1).Cells.Select(Function(c) c.StringCellValue))
            ' LastRowNum is zero-based, so 2 means the header plus exactly two change rows.
            Assert.Equal(2, Sheet.LastRowNum)
        End Using
    End Sub

End Class
