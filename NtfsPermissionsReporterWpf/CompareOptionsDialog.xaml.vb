' A WPF dialog that sets up a comparison between two permissions reports, which the caller must
' assign to InitialReport and LaterReport before the window loads. On load it shows each report's
' export date and its results tree, and preselects and expands the first top-level node in each
' tree. The settings links open a modal summary of either report's settings. Next copies the
' checkbox choices into the public properties and fills InitialRoot and LaterRoot before closing
' with a True result, so the caller reads them after ShowDialog returns.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports Prinovan.NtfsPermissions

''' <summary>
''' Interaction logic for CompareOptionsDialog.xaml
''' </summary>
Partial Public Class CompareOptionsDialog

    Inherits Window

    Public Sub New()
        InitializeComponent()
    End Sub


    ''' <summary>
    ''' Must be set before the window loads, because Window_Loaded reads its DateExported and
    ''' Results without a null check.
    ''' </summary>
    Public Property InitialReport As NtprFile
    
    Public Property LaterReport As NtprFile

    Public Property OnlyShowDifferences As Boolean

    Public Property CompareByAccountName As Boolean

    Public Property IgnoreServerNames As Boolean

    ''' <summary>
    ''' Set only by NextBtn_Click: either the report's whole Results collection, or a new one-item
    ''' collection holding the node selected in the tree.
    ''' </summary>
    Public Property InitialRoot As ObservableCollection(Of PermissionsTreeNode)

    Public Property LaterRoot As ObservableCollection(Of PermissionsTreeNode)

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) _
            Handles Me.Loaded

        InitialExportedAtLbl.Text = InitialReport.DateExported.ToString
        LaterExportedAtLbl.Text = LaterReport.DateExported.ToString

        InitialTree.ItemsSource = InitialReport.Results
        LaterTree.ItemsSource = LaterReport.Results

        ' Results may be Nothing or empty, and in either case no node is preselected.
        If LaterReport.Results IsNot Nothing Then

            If LaterReport.Results.Count > 0 Then

                'Just make it easier for the user. If the top level is selected
                'just assume they want that one

                DeselectAll(LaterReport.Results(0))
                LaterReport.Results(0).IsSelected = True
                LaterReport.Results(0).IsExpanded = True

            End If
            
        End If

        If InitialReport.Results IsNot Nothing Then

            If InitialReport.Results.Count > 0 Then

                'Just make it easier for the user. If the top level is selected
                'just assume they want that one

                DeselectAll(InitialReport.Results(0))
                InitialReport.Results(0).IsSelected = True
                InitialReport.Results(0).IsExpanded = True

            End If

        End If

    End Sub

    ''' <summary>
    ''' Clears selection and expansion on this node and, recursively, on every descendant reached
    ''' through Children. Sibling top-level nodes are not visited.
    ''' </summary>
    Private Sub DeselectAll(Root As PermissionsTreeNode)

        Root.IsSelected = False
        Root.IsExpanded = False

        If Root.Children IsNot Nothing Then

            For Each node In Root.Children

                DeselectAll(node)

            Next

        End If

    End Sub

    Private Sub InitialSettingsLnk_Click(sender As Object, _
                                  e As RoutedEventArgs)

        ' ShowDialog is modal, so this dialog waits until the summary window is closed.
        Dim win = New ReportSettingsSummaryWindow With {
            .Settings = InitialReport.Settings
        }
        win.ShowDialog()

    End Sub

    Private Sub LaterSettingsLnk_Click(sender As Object, _
                                  e As RoutedEventArgs)

        Dim win = New ReportSettingsSummaryWindow With {
            .Settings = LaterReport.Settings
        }
        win.ShowDialog()

    End Sub

    Private Sub CancelBtn_Click(sender As Object, _
                    e As RoutedEventArgs) _
                    Handles CancelBtn.Click

        ' Setting DialogResult closes the window, and ShowDialog returns False.
        Me.DialogResult = False

    End Sub

    Private Sub NextBtn_Click(sender As Object, e As RoutedEventArgs) _
                    Handles NextBtn.Click

        ' IsChecked is a nullable Boolean, so the selection check runs only when the box is
        ' explicitly unchecked.
        If CompareAllChk.IsChecked = False Then

            'Make sure a root item is selected in each tree

            If InitialTree.SelectedItem Is Nothing OrElse
                    LaterTree.SelectedItem Is Nothing Then

                MessageBox.Show("Please select a root folder in each report " &
                                "for the comparison to begin from", "No Root " &
                                "Folder Selected", MessageBoxButton.OK,
                                MessageBoxImage.Exclamation)
                Exit Sub

            End If
            
        End If

        ' A Nothing IsChecked converts to False when it is assigned to these Boolean properties.
        Me.IgnoreServerNames = IgnoreServerNamesUncChk.IsChecked
        Me.CompareByAccountName = CompareByAccountNameChk.IsChecked
        
        Me.OnlyShowDifferences = DifferencesChk.IsChecked

        If CompareAllChk.IsChecked

            ' These are the reports' own collections, shared by reference rather than copied.
            Me.InitialRoot = Me.InitialReport.Results
            Me.LaterRoot = Me.LaterReport.Results

        Else

            ' Wrapping the single selected node in a collection gives both branches the same
            ' result type for the caller.
            Me.InitialRoot = New ObservableCollection(Of PermissionsTreeNode)

            Me.InitialRoot _
                .Add(CType(InitialTree.SelectedItem, PermissionsTreeNode))

            Me.LaterRoot = New ObservableCollection(Of PermissionsTreeNode)

            Me.LaterRoot _
                .Add(CType(LaterTree.SelectedItem, PermissionsTreeNode))

        End If

        ' Closes the dialog, and ShowDialog returns True to signal that the properties above are
        ' filled in.
        Me.DialogResult = True

    End Sub

    Private Sub CompareAllChk_Checked(sender As Object, e As RoutedEventArgs) _
                    Handles CompareAllChk.Checked

        ' The warning only shows once the window has loaded. A report with no Results counts as
        ' having no root directories.
        If IsLoaded Then

            ' For example, 2 root directories in the initial report and 3 in the later one trigger
            ' the warning. Equal counts show nothing, even when the roots differ.
            If If(InitialReport.Results?.Count, 0) <> If(LaterReport.Results?.Count, 0) Then

                MessageBox.Show("There are a different number of root " &
                                            "directories included in the two " &
                                            "reports. You will only see " &
                                            "comparison results for root " &
                                            "directories that were included " &
                                            "in the initial report",
                          "Reports Run On Different Root Folders",
                          MessageBoxButton.OK,
                          MessageBoxImage.Exclamation)
            End If

        End If

    End Sub
End Class
