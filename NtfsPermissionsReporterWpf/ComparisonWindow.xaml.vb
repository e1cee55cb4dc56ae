Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports Microsoft.Win32
Imports Prinovan.NtfsPermissions

''' <summary>
''' Shows the changes between two reports. ReportComparer runs on a worker thread as soon as the
''' window opens, each change it finds joins the list, and the list can be saved once it ends.
''' </summary>
Public Class ComparisonWindow

    Public Property InitialReportRootNodes As ObservableCollection(Of PermissionsTreeNode)
    Public Property LaterReportRootNodes As ObservableCollection(Of PermissionsTreeNode)
    Public Property ChangesOnly As Boolean
    Public Property CompareByAccountName As Boolean
    Public Property IgnoreServerNamesInUncPaths As Boolean
    Public Property InitialReportSettings As ReportSettings
    Public Property LaterReportSettings As ReportSettings

    Private ReadOnly _Changes As New ObservableCollection(Of ComparisonResultItem)
    Private _Comparer As ReportComparer
    Private _Running As Boolean

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ChangesListView.ItemsSource = _Changes
        ' ChangeFound comes from the worker thread and ProgressChanged from the comparer's timer,
        ' so both re-enter on the UI thread.
        _Comparer = New ReportComparer
        AddHandler _Comparer.ChangeFound, Sub(Change) Dispatcher.Invoke(Sub() _Changes.Add(Change))
        AddHandler _Comparer.ProgressChanged, Sub(Details) Dispatcher.Invoke(Sub() If _Running Then StatusLbl.Text = Details)
        _Running = True

        Dim worker As New Thread(AddressOf Compare)
        ' A background thread does not keep the process alive at exit.
        worker.IsBackground = True
        worker.Name = "COMPARE_REPORTS_THREAD"
        worker.Start()
    End Sub

    Private Sub Compare()
        Dim ErrorMessage As String = String.Empty
        Try
            ' Group members are compared only when both reports hold them.
            Core.CompareReports(InitialReportRootNodes, LaterReportRootNodes, ChangesOnly, CompareByAccountName,
                                InitialReportSettings.ExpandGroups AndAlso LaterReportSettings.ExpandGroups, IgnoreServerNamesInUncPaths, _Comparer)
        Catch ex As Exception
            ErrorMessage = ex.Message
        Finally
            Dispatcher.Invoke(Sub() ComparisonFinished(ErrorMessage))
        End Try
    End Sub

    Private Sub ComparisonFinished(ErrorMessage As String)
        _Running = False
        ' A window closed during the comparison only had it cancelled.
        If Not IsLoaded Then Exit Sub
        ProgBar.IsIndeterminate = False
        ProgBar.Value = 100
        CancelBtn.Content = "Close"
        SaveBtn.IsEnabled = _Changes.Count > 0
        If Not String.IsNullOrEmpty(ErrorMessage) Then
            StatusLbl.Text = "Error encountered"
            MessageBox.Show("Error comparing reports: " & ErrorMessage, "Error Comparing Reports", MessageBoxButton.OK, MessageBoxImage.Error)
        ElseIf _Comparer.Cancelled Then
            StatusLbl.Text = "Comparison cancelled (" & _Changes.Count & " results)"
        Else
            StatusLbl.Text = "Comparison complete (" & _Changes.Count & " results)"
        End If
    End Sub

    ''' <summary>
    ''' Cancels a running comparison, whose results so far stay listed; once it has ended, closes
    ''' the window.
    ''' </summary>
    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        If _Running Then
            _Comparer.Cancel()
        Else
            Close()
        End If
    End Sub

    Private Sub ComparisonWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If _Running Then _Comparer.Cancel()
    End Sub

    ''' <summary>
    ''' Saves the list to an Excel file, the format in which a command-line comparison saves it too.
    ''' </summary>
    Private Sub SaveBtn_Click(sender As Object, e As RoutedEventArgs) Handles SaveBtn.Click
        Dim saveDialog As New SaveFileDialog With
            {
                .FileName = "NTFS Permissions Report Comparison",
                .Filter = "Excel Files (*.xlsx)|*.xlsx"
            }
        If saveDialog.ShowDialog = True Then
            Try
                Core.ExportComparisonToExcel(saveDialog.FileName, _Changes)
                MessageBox.Show("Comparison saved to file successfully", "Export Complete", MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                MessageBox.Show("Error saving comparison to file: " & ex.Message, "Error Saving Comparison", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

End Class
