Imports Prinovan.NtfsPermissions

' Placeholder: issue 9 (Load and export reports) replaces this file with the real loading and exports.
Partial Module Core

    Public Function LoadReportFromFile(FilePath As String) As NtprFile
        Throw New NotImplementedException()
    End Function

    Public Sub ExportToCsv(FilePath As String, Table As IEnumerable(Of PermissionsTreeNode), Columns As List(Of PermissionsColumnType), ResultsOnly As Boolean)
        Throw New NotImplementedException()
    End Sub

    Public Sub ExportToHtml(FilePath As String, Table As IEnumerable(Of PermissionsTreeNode), Columns As List(Of PermissionsColumnType), ResultsOnly As Boolean)
        Throw New NotImplementedException()
    End Sub

    Public Sub ExportToExcel(FilePath As String, Table As IEnumerable(Of PermissionsTreeNode), Columns As List(Of PermissionsColumnType), ShowPathsOnce As Boolean, SeparateMembers As Boolean, IsXlsx As Boolean, Wrap As Boolean, ResultsOnly As Boolean, Errors As IEnumerable(Of ErrorDetails), ExcludeDisabled As Boolean, ExcludeUnresolvable As Boolean)
        Throw New NotImplementedException()
    End Sub

    Public Sub ExportToNtpr(FilePath As String, Roots As IEnumerable(Of PermissionsTreeNode))
        Throw New NotImplementedException()
    End Sub

    Public Sub ExportToHtmlTree(FilePath As String, Roots As IEnumerable(Of PermissionsTreeNode), IncludesMembers As Boolean, SimpleOnly As Boolean, Expandable As Boolean, ResultsOnly As Boolean)
        Throw New NotImplementedException()
    End Sub

End Module
