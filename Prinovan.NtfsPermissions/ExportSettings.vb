''' <summary>
''' The format and options of a report export, saved as XML inside command-line config files.
''' </summary>
<Serializable()>
Public Class ExportSettings

    Public Enum ExportFormat
        Csv
        Html
        HtmlTree
        Excel2007
        Excel2003
        Ntpr
    End Enum

    Public Property SelectedFormat As ExportFormat
    Public Property SelectedColumnTypes As New List(Of PermissionsColumnType)
    ''' <summary>
    ''' Column names written by earlier versions; CommandLineConfigFile turns them into
    ''' SelectedColumnTypes when it loads a file.
    ''' </summary>
    Public Property LegacySelectedColumns As List(Of String)
    Public Property ShowPathsOnce As Boolean
    Public Property SeparateMembers As Boolean
    Public Property ExcelWrap As Boolean
    Public Property SeparateErrors As Boolean
    Public Property HtmlTreeSimpleOnly As Boolean
    Public Property HtmlTreeExpandable As Boolean
    Public Property ResultsOnly As Boolean

End Class
