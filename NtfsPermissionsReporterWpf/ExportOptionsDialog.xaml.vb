' Lets the user choose an export format, pick columns and set format options, then validates these
' and returns them as an ExportSettings object. Callers set SelectedSettings,
' ReportIncludesMembers and CmdMode before the window loads, because Window_Loaded reads them.
' Window_Loaded builds the format and column lists and restores any saved settings.
' FormatBox_SelectionChanged shows only the current format's options. OKBtn_Click checks the
' choices and replaces SelectedSettings with a new object before closing with DialogResult True,
' while Cancel closes with False and leaves SelectedSettings as it was.
Imports System.Windows
Imports Prinovan.NtfsPermissions

Public Class ExportOptionsDialog

    ''' <summary>
    ''' The order sets the default (index 0, Excel2007) and the index used to restore a saved format.
    ''' </summary>
    Private _FormatList As New List(Of ExportFormatVM) From {
        New ExportFormatVM(ExportSettings.ExportFormat.Excel2007),
        New ExportFormatVM(ExportSettings.ExportFormat.Excel2003),
        New ExportFormatVM(ExportSettings.ExportFormat.Csv),
        New ExportFormatVM(ExportSettings.ExportFormat.Html),
        New ExportFormatVM(ExportSettings.ExportFormat.HtmlTree),
        New ExportFormatVM(ExportSettings.ExportFormat.Ntpr)}

    Public Property SelectedSettings As ExportSettings
    Public Property ReportIncludesMembers As Boolean
    Public Property CmdMode As Boolean
    ''' <summary>
    ''' Built once in Window_Loaded in the key order of PermissionsColumn.AllColumns. OKBtn_Click
    ''' reads each entry's Checked flag, so the exported column order follows that key order, not
    ''' the order in which boxes were ticked.
    ''' </summary>
    Private _Columns As New List(Of CheckableColumn)

    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        DialogResult = False
    End Sub

    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
        ' Window_Loaded always sets SelectedIndex, so an item is selected when this cast runs.
        Dim f As ExportSettings.ExportFormat = CType(FormatBox.SelectedItem, ExportFormatVM).Format
        ' When Activation.IsFreeEdition is true, only Html and HtmlTree get past this point, and
        ' the dialog stays open for another choice.
        If Activation.IsFreeEdition Then
            If f <> ExportSettings.ExportFormat.Html AndAlso f <> ExportSettings.ExportFormat.HtmlTree Then
                MessageBox.Show("The free edition of NTFS Permissions Reporter only allows exporting reports in HTML format", "Standard Edition Feature", MessageBoxButton.OK, MessageBoxImage.Information)
                Return
            End If
        End If

        Dim selectedColumns As New List(Of PermissionsColumnType)
        For Each col In _Columns
            If col.Checked Then
                selectedColumns.Add(col.ColumnType)
            End If
        Next

        ' Ntpr may be exported with no columns because its column list is disabled. Every
        ' other format needs at least one ticked column.
        If f <> ExportSettings.ExportFormat.Ntpr AndAlso selectedColumns.Count = 0 Then
            MessageBox.Show("Please select at least one column to be included in the export", "No Columns Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If

        ' A definite tick is rejected when the report has no group members. A null (indeterminate)
        ' state passes this check.
        If SeparateMembersChk.IsChecked = True OrElse SeparateMembersChk.IsChecked Is Nothing Then
            If Not ReportIncludesMembers AndAlso SeparateMembersChk.IsChecked IsNot Nothing Then
                MessageBox.Show("The report you are trying to export does not have group members included in it, so the option to include group members on a separate sheet cannot be used. Please run a report with the option to get group members enabled first", "Invalid Options", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return
            End If
        End If

        ' Options not set in the branches below keep the defaults of a new ExportSettings. For
        ' example, Csv, Html and Ntpr never set SeparateMembers or ExcelWrap.
        Dim settings As New ExportSettings

        If f = ExportSettings.ExportFormat.Excel2007 OrElse f = ExportSettings.ExportFormat.Excel2003 Then
            'Check for other errors, particularly if show group members on separate sheet was checked
            If SeparateMembersChk.IsChecked.Value Then
                If Not selectedColumns.Contains(PermissionsColumnType.PrincipalName) Then
                    MessageBox.Show("When using the option to show members on a separate sheet you must select to include the Account column as this will be used as a hyperlink to view the group members", "Invalid Selection", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Return
                End If
            End If
            settings.ShowPathsOnce = ShowPathsOnceChk.IsChecked.Value
            settings.SeparateMembers = SeparateMembersChk.IsChecked.Value
            settings.ExcelWrap = ExcelWrapChk.IsChecked.Value
            settings.SeparateErrors = ExportErrorsChk.IsChecked.Value
        ElseIf f = ExportSettings.ExportFormat.HtmlTree Then
            ' HtmlTree stores SeparateMembers but not ShowPathsOnce, ExcelWrap or SeparateErrors.
            ' Those checkboxes are hidden for this format.
            settings.SeparateMembers = SeparateMembersChk.IsChecked.Value
            settings.HtmlTreeSimpleOnly = HtmlTreeSimpleChk.IsChecked.Value
            settings.HtmlTreeExpandable = HtmlTreeExpandableChk.IsChecked.Value
        End If

        ' These three are stored for every format. The column list may be empty only for
        ' Ntpr.
        settings.ResultsOnly = ResultsOnlyChk.IsChecked.Value
        settings.SelectedColumnTypes = selectedColumns
        settings.SelectedFormat = f

        ' SelectedSettings is replaced only after every check has passed. Any early Return leaves
        ' the caller's object untouched.
        SelectedSettings = settings
        DialogResult = True
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' In CmdMode the format cannot be changed, so the export uses either the first entry or
        ' the saved format restored below.
        If CmdMode Then
            OKBtn.Content = "OK"
            FormatPanel.Visibility = Visibility.Collapsed
        End If
        FormatBox.ItemsSource = _FormatList
        ' Selecting the first entry here makes the default format Excel2007. The format restored
        ' later overrides it.
        FormatBox.SelectedIndex = 0

        For i = 0 To PermissionsColumn.AllColumns.Keys.Count - 1
            Dim ct = PermissionsColumn.AllColumns.Keys(i)
            Dim isSelected As Boolean
            ' A saved column list is used only if it is non-empty. An empty list, as an Ntpr
            ' export can save, falls back to Core.VisibleColumns.
            If SelectedSettings IsNot Nothing AndAlso SelectedSettings.SelectedColumnTypes.Count <> 0 Then
                ' For example, if the saved list holds only PrincipalName, every other column
                ' starts unticked, even one in Core.VisibleColumns.
                isSelected = SelectedSettings.SelectedColumnTypes.Contains(ct)

            Else
                isSelected = Core.VisibleColumns.Contains(ct)
            End If

            _Columns.Add(New CheckableColumn(ct, isSelected))
        Next

        ColumnsListbox.ItemsSource = _Columns

        ' The saved format is picked after the columns are built. Setting SelectedIndex raises
        ' SelectionChanged, which shows that format's options. If the saved format is not in
        ' _FormatList, the first entry (Excel2007) stays selected.
        If SelectedSettings IsNot Nothing Then
            'Set the previously saved settings
            For i = 0 To _FormatList.Count - 1
                If _FormatList(i).Format = SelectedSettings.SelectedFormat Then
                    FormatBox.SelectedIndex = i
                    Exit For
                End If
            Next
            ' Every saved checkbox state is restored whatever the format, including options that
            ' stay hidden for it. These states are then read again on OK if the format uses them.
            ExcelWrapChk.IsChecked = SelectedSettings.ExcelWrap
            HtmlTreeExpandableChk.IsChecked = SelectedSettings.HtmlTreeExpandable
            HtmlTreeSimpleChk.IsChecked = SelectedSettings.HtmlTreeSimpleOnly
            ResultsOnlyChk.IsChecked = SelectedSettings.ResultsOnly
            SeparateMembersChk.IsChecked = SelectedSettings.SeparateMembers
            ShowPathsOnceChk.IsChecked = SelectedSettings.ShowPathsOnce
            ExportErrorsChk.IsChecked = SelectedSettings.SeparateErrors
        End If
    End Sub

    Private Sub FormatBox_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles FormatBox.SelectionChanged
        ' Selection changes raised before the window reports IsLoaded are ignored, so all the
        ' option layout happens from Window_Loaded onward.
        If Not IsLoaded Then Return
        ' Every option is first collapsed and the ResultsOnly label is reset, then the Select Case
        ' shows only the current format's controls. Switching formats therefore never leaves a
        ' previous format's options or Csv's label in place.
        ResultsOnlyLbl.Text = "Export results only (no logo or text showing report settings used)"
        SeparateMembersChk.Visibility = Visibility.Collapsed
        ShowPathsOnceChk.Visibility = Visibility.Collapsed
        HtmlTreeSimpleChk.Visibility = Visibility.Collapsed
        HtmlTreeExpandableChk.Visibility = Visibility.Collapsed
        ExcelWrapChk.Visibility = Visibility.Collapsed
        ResultsOnlyChk.Visibility = Visibility.Collapsed
        ExportErrorsChk.Visibility = Visibility.Collapsed

        Select Case CType(FormatBox.SelectedItem, ExportFormatVM).Format
            Case ExportSettings.ExportFormat.Csv
                ResultsOnlyChk.Visibility = Visibility.Visible
                ' The list is enabled again explicitly because Ntpr and HtmlTree disable it, and
                ' the list keeps that state across switches.
                ColumnsListbox.IsEnabled = True
                ColumnsLbl.Foreground = Media.Brushes.Black
                DescriptionLbl.Text = "A comma separated list that can easily be viewed and modified in Microsoft Excel and other applications"
                ' Csv has no logo or settings text, so here ResultsOnly only removes the header
                ' row. The default text set above is replaced.
                ResultsOnlyLbl.Text = "Export results only (no column headers)"
            Case ExportSettings.ExportFormat.Html
                ColumnsListbox.IsEnabled = True
                ColumnsLbl.Foreground = Media.Brushes.Black
                DescriptionLbl.Text = "Results are shown in table format in a web page that can be viewed in any web browser"
                ResultsOnlyChk.Visibility = Visibility.Visible
            ' Ntpr shows no option checkboxes, and its column list is disabled, so OKBtn_Click
            ' accepts it with no columns ticked.
            Case ExportSettings.ExportFormat.Ntpr
                DescriptionLbl.Text = "A file format that can be loaded back into NTFS Permissions Reporter for viewing at a later date or for using with the Compare Reports feature"
                ColumnsListbox.IsEnabled = False
                ColumnsLbl.Foreground = Media.Brushes.Gray
            Case ExportSettings.ExportFormat.Excel2007
                ResultsOnlyChk.Visibility = Visibility.Visible
                ExcelWrapChk.Visibility = Visibility.Visible
                ' SeparateMembersLbl is not reset above. Each format that shows the checkbox sets
                ' its own wording, and the label is hidden with it for the rest.
                SeparateMembersLbl.Text = "Show group members on a separate sheet"
                SeparateMembersChk.Visibility = Visibility.Visible
                ShowPathsOnceChk.Visibility = Visibility.Visible
                ExportErrorsChk.Visibility = Visibility.Visible
                ColumnsListbox.IsEnabled = True
                ColumnsLbl.Foreground = Media.Brushes.Black
                DescriptionLbl.Text = "A native Excel XLSX file with results shown in table format"
            Case ExportSettings.ExportFormat.Excel2003
                ResultsOnlyChk.Visibility = Visibility.Visible
                ExcelWrapChk.Visibility = Visibility.Visible
                SeparateMembersLbl.Text = "Show group members on a separate sheet"
                SeparateMembersChk.Visibility = Visibility.Visible
                ShowPathsOnceChk.Visibility = Visibility.Visible
                ExportErrorsChk.Visibility = Visibility.Visible
                ColumnsListbox.IsEnabled = True
                ColumnsLbl.Foreground = Media.Brushes.Black
                DescriptionLbl.Text = "A native Excel XLS (97-2003) file with results shown in table format"
            Case ExportSettings.ExportFormat.HtmlTree
                ResultsOnlyChk.Visibility = Visibility.Visible
                ' The same SeparateMembers setting means something different here: members go
                ' below each group's entry instead of onto a separate sheet.
                SeparateMembersLbl.Text = "Show group members below each group's permission"
                SeparateMembersChk.Visibility = Visibility.Visible
                HtmlTreeSimpleChk.Visibility = Visibility.Visible
                HtmlTreeExpandableChk.Visibility = Visibility.Visible
                ' The columns are greyed out for HtmlTree, but the ticked ones are still stored.
                ' OKBtn_Click also still requires at least one to be ticked.
                ColumnsListbox.IsEnabled = False
                ColumnsLbl.Foreground = Media.Brushes.Gray
                DescriptionLbl.Text = "Results are shown in tree format in a web page that can be viewed in any web browser"
        End Select
    End Sub
End Class
