Imports Prinovan.NtfsPermissions

''' <summary>
''' One export format as the format pickers list it (ExportOptionsDialog, EditCmdConfigWindow).
''' </summary>
Public Class ExportFormatVM

    Public Sub New(Format As ExportSettings.ExportFormat)
        Me.Format = Format
    End Sub

    ''' <summary>
    ''' Only the constructor sets Format, so an instance's DisplayText never changes.
    ''' </summary>
    Public ReadOnly Property Format As ExportSettings.ExportFormat

    Public ReadOnly Property DisplayText As String
        Get
            Select Case Format
                Case ExportSettings.ExportFormat.Csv
                    Return "CSV File (*.csv)"
                Case ExportSettings.ExportFormat.Html
                    Return "HTML Table (*.html)"
                Case ExportSettings.ExportFormat.HtmlTree
                    Return "HTML Tree (*.html)"
                Case ExportSettings.ExportFormat.Excel2007
                    Return "Excel File (*.xlsx)"
                Case ExportSettings.ExportFormat.Excel2003
                    Return "Excel 97-2003 File (*.xls)"
                ' Ntpr has no Case of its own and ends up here, as does any other format not
                ' listed above.
                Case Else
                    Return "NTFS Permissions Report (*.ntpr)"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' A list that shows items through ToString, with no template, displays DisplayText, so the
    ''' pickers need no binding to show it.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return DisplayText
    End Function

End Class
