Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Input

''' <summary>
''' Shows the accounts from Results and returns the one the user picks in SelectedResult;
''' DialogResult is True only when an account was chosen.
''' </summary>
Friend Class SelectFromMultipleObjectsDialog
    ''' <summary>
    ''' Gets or sets the items to display
    ''' </summary>
    Public Property Results() As List(Of PrincipalInfo)
    ''' <summary>
    ''' Gets or sets the item selected by the user
    ''' </summary>
    Public Property SelectedResult() As PrincipalInfo

    ''' <summary>
    ''' When the window loads, bind the result data to the items list box
    ''' </summary>
    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ' Bound once on load, so Results must be set before the window is shown; later changes
        ' to the list are not picked up.
        ResultsBox.ItemsSource = Results
    End Sub

    ''' <summary>
    ''' OK keeps the dialog open until an item is selected.
    ''' </summary>
    Private Sub OKBtn_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles OKBtn.Click
        If ResultsBox.SelectedItem IsNot Nothing Then
            Me.SelectedResult = DirectCast(ResultsBox.SelectedItem, PrincipalInfo)
            Me.DialogResult = True
        Else
            MessageBox.Show("Please select an account from the list above", "No Account Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End If
    End Sub

    Private Sub CancelBtn_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles CancelBtn.Click
        Me.DialogResult = False
    End Sub

    ''' <summary>
    ''' Double-clicking empty list space selects nothing, so the dialog stays open.
    ''' </summary>
    Private Sub ResultsBox_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If ResultsBox.SelectedItem IsNot Nothing Then
            Me.SelectedResult = DirectCast(ResultsBox.SelectedItem, PrincipalInfo)
            Me.DialogResult = True
        End If
    End Sub
End Class
