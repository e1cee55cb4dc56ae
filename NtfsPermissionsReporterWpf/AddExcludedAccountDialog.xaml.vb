' Collects one account name to exclude, either typed or picked from an Active Directory selection
' dialog. The name is handed back through AccountName when the window closes with DialogResult
' True. Browse passes any stored credentials to the picker and writes the chosen account into the
' text box. OK accepts only a non-blank box, so callers should set Username and Password before
' Browse is used.
Imports System.Windows
Imports Prinovan.ActiveDirectory.DomainInfo
Imports Prinovan.ActiveDirectory.Dialogs


Public Class AddExcludedAccountDialog

  ''' <summary>
  ''' This stays empty unless OK accepts an entry, so callers should check DialogResult before
  ''' reading it.
  ''' </summary>
  Public Property AccountName As String = String.Empty

  Public Property Username As String
  Public Property Password As String


  Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
    Me.DialogResult = False
  End Sub

  Private Sub BrowseBtn_Click(sender As Object, e As RoutedEventArgs) Handles BrowseBtn.Click

    Dim dialog As New SelectAdObjectDialog()
    dialog.AllowedTypes = New List(Of AdObjectType)({AdObjectType.User, AdObjectType.Group, AdObjectType.WellKnown})
    dialog.Title = "Select Account"

    ' Credentials are passed only when a username is set; otherwise the picker keeps its own
    ' settings.
    If Not String.IsNullOrWhiteSpace(Me.Username) Then
      dialog.Username = Me.Username
      dialog.Password = Me.Password
    End If

    dialog.SelectSingleAccount = True

    dialog.DefaultObjectTypeSelection = AdObjectType.User

    If dialog.ShowDialog = True Then
      ' SelectSingleAccount makes Item(0) the only selection; the result is built in the
      ' DOMAIN\Name form the OK prompt asks for, or the bare name of a well-known account.
      With dialog.SelectedAccounts.Item(0)
        ' For example, domain "CORP" and name "jdoe" give "CORP\jdoe".
        Me.ValueBox.Text = If(String.IsNullOrEmpty(.NetbiosDomainName), "", .NetbiosDomainName & "\") & .PrincipalName
      End With
    End If

  End Sub

  Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    ValueBox.Focus()
  End Sub

  Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click

    ' A whitespace-only entry counts as empty and keeps the dialog open. Other text is stored as
    ' typed, with no trimming or format check.
    If String.IsNullOrWhiteSpace(ValueBox.Text) Then
      MessageBox.Show("Please enter the name of the user or group that you would like to exclude, in the format of DOMAIN\Username or DOMAIN\GroupName (must be ""pre-2000"" group name)", "No Name Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
    Else
      Me.AccountName = ValueBox.Text
      Me.DialogResult = True
    End If

  End Sub

End Class
