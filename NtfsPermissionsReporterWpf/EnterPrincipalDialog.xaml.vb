' Collects an account, as a name or a SID, for a permissions filter. OK rejects blank text, then
' asks for confirmation unless IsSid is set or the text has a backslash. On acceptance it builds a
' FilterValue from the text and the chosen group-expansion option, puts it in Tag and sets
' DialogResult to True. Browse fills the box from an Active Directory picker, so picked accounts
' pass through the same OK checks.
Imports System.Windows
Imports Prinovan.NtfsPermissions
Imports System.Security.Principal
Imports Prinovan.ActiveDirectory
Imports Prinovan.ActiveDirectory.Dialogs
Imports System.Windows.Controls

Public Class EnterPrincipalDialog

  ''' <summary>
  ''' The caller sets this before showing the dialog. When True, the text is treated as a SID, the
  ''' domain prompt is skipped and Browse writes the SID value.
  ''' </summary>
  Public Property IsSid As Boolean

  Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
    DialogResult = False
  End Sub

  Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    ValueBox.Focus()
  End Sub

  Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
    If String.IsNullOrWhiteSpace(ValueBox.Text) Then
      MessageBox.Show("Please enter a value before proceeding", "No Value Entered", MessageBoxButton.OK, MessageBoxImage.Exclamation)
    Else
      ' OrElse short-circuits, so the Yes/No prompt appears only for a non-SID entry without a
      ' backslash. Answering No leaves the dialog open with the text unchanged.
      If IsSid OrElse ValueBox.Text.Contains("\") OrElse
                 (MessageBox.Show("As you have not included a domain name, your results could potentially include accounts from other domains that have the same account name. Are you sure you want to continue?", "Continue Without Domain?", MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.Yes) Then

        Dim value As New FilterValue With {.RawValue = ValueBox.Text}
        ' GetValueOrDefault treats a null IsChecked as unchecked. With neither expansion radio
        ' checked, Options keeps its default.
        If ExpandGroupsRadio.IsChecked.GetValueOrDefault Then
          value.Options = FilterValue.ValueOption.ExpandGroupMembership
        ElseIf ExpandNestedGroupsRadio.IsChecked.GetValueOrDefault Then
          value.Options = FilterValue.ValueOption.ExpandNestedGroupMembership
        End If
        Tag = value
        DialogResult = True
      End If
    End If
  End Sub

  Private Sub BrowseBtn_Click(sender As Object, e As RoutedEventArgs) Handles BrowseBtn.Click
    Dim dlg As New SelectAdObjectDialog With {.AllowedTypes = New List(Of DomainInfo.AdObjectType) From {DomainInfo.AdObjectType.User, DomainInfo.AdObjectType.Group, DomainInfo.AdObjectType.WellKnown}}
    dlg.Title = "Select Account"
    dlg.DefaultObjectTypeSelection = DomainInfo.AdObjectType.User
    dlg.SelectSingleAccount = True
    If dlg.ShowDialog() Then
      If IsSid Then
        ValueBox.Text = dlg.SelectedAccounts.Item(0).Sid.Value
      Else
        ' The DOMAIN\name form passes the backslash check on OK, so picking an account skips the
        ' domain warning. A well-known account (Everyone) has no domain: its bare name gets the warning.
        With dlg.SelectedAccounts.Item(0)
          ValueBox.Text = If(String.IsNullOrEmpty(.NetbiosDomainName), "", .NetbiosDomainName & "\") & .PrincipalName
        End With
      End If
    End If
  End Sub
End Class
