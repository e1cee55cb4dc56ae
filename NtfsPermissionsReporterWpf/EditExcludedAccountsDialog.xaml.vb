Imports System.Windows
Imports Prinovan.NtfsPermissions

Public Class EditExcludedAccountsDialog

#Region "Ctor"
  Public Sub New()

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.

  End Sub
#End Region

  ''' <summary>
  ''' This working copy is bound to the list box. ExcludedAccounts and the checkbox properties
  ''' change only when OK is clicked.
  ''' </summary>
  Private _TempExcludedAccounts As New SortableObservableCollection(Of String)

  Public Property ExcludedAccounts As List(Of String)
  Public Property ExcludeDisabled As Boolean
  Public Property ExcludeUnresolvableSids As Boolean
  Public Property Username As String
  Public Property Password As String

  Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
    Me.DialogResult = False
  End Sub

  Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
    ' Publish results to return by reading the TempExcludedAccounts
    Me.ExcludedAccounts = _TempExcludedAccounts.ToList
    Me.ExcludeUnresolvableSids = Me.ExcludeUnresolvableChk.IsChecked.Value
    Me.ExcludeDisabled = Me.ExcludeDisabledChk.IsChecked.Value
    Me.DialogResult = True
  End Sub

  Private Sub RemoveBtn_Click(sender As Object, e As RoutedEventArgs) Handles RemoveBtn.Click
    If AccountsListBox.SelectedItem IsNot Nothing Then
      _TempExcludedAccounts.Remove(AccountsListBox.SelectedItem)
    End If

  End Sub

  Private Sub AddBtn_Click(sender As Object, e As RoutedEventArgs) Handles AddBtn.Click
    Dim Dialog As New AddExcludedAccountDialog
    Dialog.Username = Me.Username
    Dialog.Password = Me.Password
    If Dialog.ShowDialog.GetValueOrDefault Then
      ' Case is ignored, so "Domain Users" counts as a duplicate of "domain users".
      If _TempExcludedAccounts.Contains(Dialog.AccountName, StringComparer.OrdinalIgnoreCase) Then
        MessageBox.Show("This account/group is already excluded", "Account Already Excluded", MessageBoxButton.OK, MessageBoxImage.Exclamation)
      Else
        _TempExcludedAccounts.Add(Dialog.AccountName)
      End If

    End If

  End Sub

  Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    ' Seed the local wrapper of the excluded accounts. We can't use the ref since the OK button is used to copy
    ' this list back to ExcludedAccounts if they want to commit the changes
    If ExcludedAccounts IsNot Nothing Then
      ' Existing entries are copied as given. Only entries added through the Add button are
      ' checked for duplicates.
      For Each Account In ExcludedAccounts
        _TempExcludedAccounts.Add(Account)
      Next
    End If

    ' Set the checkbox statuses
    Me.ExcludeUnresolvableChk.IsChecked = Me.ExcludeUnresolvableSids
    Me.ExcludeDisabledChk.IsChecked = Me.ExcludeDisabled

    ' Set the datasource and sort the list
    Me.AccountsListBox.ItemsSource = _TempExcludedAccounts
    ' An empty property name sorts by the strings themselves. The sort applies only to the view;
    ' _TempExcludedAccounts keeps insertion order.
    Me.AccountsListBox.Items.SortDescriptions.Add(New System.ComponentModel.SortDescription(String.Empty, System.ComponentModel.ListSortDirection.Ascending))
  End Sub

End Class
