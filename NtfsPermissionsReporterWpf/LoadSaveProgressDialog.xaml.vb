' Runs a report load or export on a background thread while the dialog stays responsive, then
' reports the outcome back on the UI thread. The caller sets IsLoad and FilePath before showing
' the dialog, and for exports also ExportOptions, the optional manual root and the two exclusion
' flags; a load fills Report. Both worker methods collect error text instead of throwing, then end
' in ActionFinished. ActionFinished moves itself onto the dispatcher, shows the result and sets
' DialogResult to true on success or false on failure.
Imports System.Windows
Imports System.Windows.Controls
Imports Prinovan.NtfsPermissions

Public Class LoadSaveProgressDialog

    Public Property FilePath As String
    Public Property Report As NtprFile
    Public Property IsLoad As Boolean
    Public Property ExportOptions As ExportSettings
    Public Property ExportManualRoot As PermissionsTreeNode
    Public Property ExcludeDisabledAccounts As Boolean
    Public Property ExcludeUnresolvable As Boolean

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not IsLoad Then
            Me.Title = "Exporting Report"
            TitleLbl.Text = "Exporting report to file..."
        End If

        Dim worker As System.Threading.Thread = Nothing

        If IsLoad Then
            worker = New System.Threading.Thread(AddressOf LoadReport)
            worker.Name = "LOAD_NTPR_THREAD"
        Else
            worker = New System.Threading.Thread(AddressOf ExportReport)
            worker.Name = "EXPORT_REPORT_THREAD"
        End If
        ' As a background thread, it will not keep the process running if the application exits
        ' mid-operation.
        worker.IsBackground = True
        worker.Start()
    End Sub

    Private Sub ExportReport()
        Dim ErrorMessage As String = String.Empty
        Try
            Dim Table = Core.ReportResultsTable
            Dim Roots = Core.ReportResults
            ' Errors stays Nothing unless errors are exported separately, and it is passed to
            ' Core.ExportReport that way.
            Dim Errors As Collections.ObjectModel.ObservableCollection(Of ErrorDetails) = Nothing
            If ExportOptions.SeparateErrors Then
                Errors = Core.ErrorList
            End If

            Select Case ExportOptions.SelectedFormat
                ' Tree-shaped formats export from the root collection, so a manual root replaces
                ' all report roots with a one-item collection.
                Case ExportSettings.ExportFormat.Ntpr, ExportSettings.ExportFormat.HtmlTree
                    If ExportManualRoot IsNot Nothing Then
                        Roots = New Collections.ObjectModel.ObservableCollection(Of PermissionsTreeNode) From {ExportManualRoot}
                    End If

                ' All other formats export from the flat table, so a manual root replaces it with
                ' a table holding only that node.
                Case Else
                    If ExportManualRoot IsNot Nothing Then
                        Dim ManualTable As New SortableObservableCollection(Of PermissionsTreeNode)
                        ManualTable.Add(ExportManualRoot)
                        Table = ManualTable
                    End If

            End Select

            Core.ExportReport(FilePath, ExportOptions, Table, Roots, Errors, ExcludeDisabledAccounts, ExcludeUnresolvable)
        Catch ex As OutOfMemoryException
            ' Out-of-memory gets its own guidance text instead of the exception message, because
            ' large exports are the usual cause.
            ErrorMessage = "The results cannot be exported as there is no more memory available for the program to use. This high memory usage condition is usually caused by an attempt to export an extremely large report." & vbCrLf & vbCrLf & "Please consider using a filter to exclude results that are not required (the ""Exclude directories with permissions identical to parent directory"" filter is commonly used for this purpose) or alternatively use the Excluded Directories window to achieve a similar result by excluding sub directories more than a specified number of levels deep"

        Catch ex As Exception
            ErrorMessage = ex.Message
            ' The inner exception's message is appended on a new line, giving for example "Outer
            ' text" CRLF "Inner text".
            If ex.InnerException IsNot Nothing Then
                ErrorMessage &= vbCrLf & ex.InnerException.Message
            End If
        Finally
            ' Running this in Finally means the UI is notified on success and after any caught
            ' error alike.
            ActionFinished(ErrorMessage)
        End Try
    End Sub

    Private Sub LoadReport()
        Dim ErrorMessage As String = String.Empty
        Try
            Report = Core.LoadReportFromFile(FilePath)
        Catch ex As Exception
            ErrorMessage = ex.Message
            If ex.InnerException IsNot Nothing Then
                ErrorMessage &= vbCrLf & ex.InnerException.Message
            End If
        Finally
            ActionFinished(ErrorMessage)
        End Try
    End Sub

    Private Sub ActionFinished(ErrorMessage As String)
        ' The first call comes from the worker thread and fails this check. It then re-enters
        ' through Dispatcher.Invoke with the same message, so all UI work below runs on the
        ' window's thread.
        If Me.Dispatcher.CheckAccess Then
            ' If the window is no longer loaded, the outcome is silently dropped and no result is
            ' set.
            If Me.IsLoaded Then
                ProgressBar.IsIndeterminate = False
                ' An empty message is the only success signal, so the workers must leave
                ' ErrorMessage empty unless something failed.
                If String.IsNullOrEmpty(ErrorMessage) Then
                    If Not IsLoad Then
                        Me.TaskbarItemInfo.ProgressState = Shell.TaskbarItemProgressState.None
                        ' A native report file just gets a confirmation, while other formats offer
                        ' to open the file in its associated program.
                        If ExportOptions.SelectedFormat = ExportSettings.ExportFormat.Ntpr Then
                            MessageBox.Show("Report saved to file successfully", "Export Complete", MessageBoxButton.OK, MessageBoxImage.Information)

                        Else
                            If MessageBox.Show("Report saved to file successfully. Would you like to open the file now?", "Export Complete", MessageBoxButton.YesNo, MessageBoxImage.Information) = Windows.MessageBoxResult.Yes Then
                                Try
                                    System.Diagnostics.Process.Start(FilePath)
                                Catch ex As Exception
                                    MessageBox.Show("Error opening file: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                End Try
                            End If

                        End If

                    End If

                    ' Setting DialogResult closes the dialog and hands control back to the caller,
                    ' who can then read Report after a load.
                    Me.DialogResult = True
                    Exit Sub
                Else
                    Me.TaskbarItemInfo.ProgressState = Shell.TaskbarItemProgressState.Error
                    If Not IsLoad Then
                        MessageBox.Show("Error saving report to file: " & ErrorMessage, "Error Saving Report", MessageBoxButton.OK, MessageBoxImage.Error)
                    Else
                        MessageBox.Show("Error loading report from file: " & ErrorMessage, "Error Loading Report", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                    Me.DialogResult = False

                End If

            End If
        Else
            ' Invoke blocks the worker until the UI handling above has finished, including any
            ' message boxes.
            Me.Dispatcher.Invoke(New Action(Of String)(AddressOf ActionFinished), New Object() {ErrorMessage})
        End If
    End Sub
End Class
