' Implements a dialog for picking Active Directory objects by domain, object type and name. Check
' Name runs a search on a background thread through DomainSearcher.FindObjects, and SearchFinished
' moves the outcome back to the UI thread. There it resolves an ambiguous match with
' SelectFromMultipleObjectsDialog and then either replaces the single selection or adds to the
' multi-account list. OK copies the internal list into SelectedAccounts and closes the dialog with
' DialogResult True. The public properties are read in Window_Loaded, so callers must set them
' before showing the window.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' Interaction logic for SelectObjectWindow.xaml
''' </summary>
Friend Class SelectObjectWindow

    Public Sub New()
        InitializeComponent()
    End Sub


    ''' <summary>
    ''' If this is Nothing or empty when the window loads, it is replaced with a new list of User,
    ''' Computer and Group.
    ''' </summary>
    Public Property AllowedTypes As List(Of DomainInfo.AdObjectType)
    ''' <summary>
    ''' Selected at load if it appears in AllowedTypes; otherwise the first allowed type stays
    ''' selected.
    ''' </summary>
    Public Property DefaultType As DomainInfo.AdObjectType

    ''' <summary>
    ''' Assigned only when OK is accepted, and it is the same list instance the dialog built up
    ''' internally.
    ''' </summary>
    Public Property SelectedAccounts As List(Of PrincipalInfo)
    ''' <summary>
    ''' When True, the multi-account list is hidden, each successful check replaces the selection,
    ''' and OK requires a checked name.
    ''' </summary>
    Public Property SelectSingleAccount As Boolean


    ''' <summary>
    ''' A blank or whitespace value makes Window_Loaded fall back to the user's DNS domain, or to
    ''' the computer name.
    ''' </summary>
    Public Property DefaultDomain As String = String.Empty
    Public Property AllowDomainChange As Boolean = True
    ''' <summary>
    ''' Username and Password are passed unchanged to every FindObjects call made by this window.
    ''' </summary>
    Public Property Username As String = String.Empty
    Public Property Password As String = String.Empty


    ''' <summary>
    ''' Runs on the worker thread. The argument is a boxed Tuple of (domain, LDAP filter), because a
    ''' parameterized thread start passes Object. The Finally block makes SearchFinished run whether
    ''' the search succeeds or throws. On a throw, Results stays Nothing and ErrorMessage holds the
    ''' exception text.
    ''' </summary>
    Private Sub DoSearch(DomainAndFilter As Object)

        Dim Domain As String = DirectCast(DomainAndFilter, Tuple(Of String, String)).Item1
        Dim Filter As String = DirectCast(DomainAndFilter, Tuple(Of String, String)).Item2
        Dim Results As List(Of PrincipalInfo) = Nothing
        Dim ErrorMessage As String = String.Empty

        Try

            Results = DomainSearcher.FindObjects(Domain, Filter, Me.Username, Me.Password)

        Catch ex As Exception
            ErrorMessage = ex.Message

        Finally
            Me.SearchFinished(ErrorMessage, Results)

        End Try

    End Sub

    ''' <summary>
    ''' When called from the worker thread, it re-invokes itself synchronously through the
    ''' Dispatcher and returns. If the window has already closed (IsLoaded is False), the outcome is
    ''' dropped.
    ''' </summary>
    Private Sub SearchFinished(ErrorMessage As String, Results As List(Of PrincipalInfo))

        If Not Me.CheckAccess Then
            Me.Dispatcher.Invoke(New Action(Of String, List(Of PrincipalInfo))(AddressOf Me.SearchFinished), ErrorMessage, Results)
            Exit Sub
        End If

        If Me.IsLoaded Then

            ' The grid is re-enabled before any message box or sub-dialog, so every early exit
            ' below leaves the window usable.
            Me.MainGrid.IsEnabled = True
            Me.ProgBar.Visibility = Windows.Visibility.Hidden
            Me.StatusLbl.Visibility = Windows.Visibility.Hidden


            If String.IsNullOrEmpty(ErrorMessage) Then

                ' With no error and Nothing as the result, nothing further happens.
                If Results IsNot Nothing Then

                    Dim Principal As PrincipalInfo = Nothing

                    ' Zero matches only shows a warning. Several matches let the user choose one,
                    ' and cancelling that choice leaves the current selection untouched.
                    If Results.Count = 0 Then
                        MessageBox.Show("No object with the specified name was found in the domain", "No Results Found", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        Exit Sub
                    ElseIf Results.Count > 1 Then
                        'Create a SelectFromMultipleObjectsDialog
                        Dim Dialog As New SelectFromMultipleObjectsDialog
                        Dialog.Results = Results
                        If Dialog.ShowDialog = True Then
                            Principal = Dialog.SelectedResult
                        Else
                            Exit Sub
                        End If
                    ElseIf Results.Count = 1 Then
                        Principal = Results.Item(0)
                    End If

                    ' For example, NetBIOS domain "CORP" with display name "Sales Team" yields
                    ' "CORP\Sales Team". Without a display name, PrincipalName follows the prefix.
                    Dim DisplayName As String = String.Empty

                    If Not String.IsNullOrEmpty(Principal.NetbiosDomainName) Then
                        DisplayName = Principal.NetbiosDomainName & "\"
                    End If

                    If Not String.IsNullOrEmpty(Principal.DisplayName) Then
                        DisplayName &= Principal.DisplayName
                    Else
                        DisplayName &= Principal.PrincipalName
                    End If

                    If Me.SelectSingleAccount Then

                        ' Setting Text raises NameBox_TextChanged, which clears _NameChecked and
                        ' the underline. The flag and the decoration must therefore be set after
                        ' this assignment, or they would be wiped at once.
                        Me.NameBox.Text = DisplayName
                        Me._NameChecked = True
                        Me.OKBtn.IsEnabled = True
                        Me._CurrentlySelectedAccounts.Clear()
                        Me._CurrentlySelectedAccounts.Add(Principal)
                        ' The underline shows that the name in the box has been resolved.
                        Me.NameBox.TextDecorations.Add(New TextDecoration(TextDecorationLocation.Underline,
                                                                          New Pen(Brushes.Black, 1.5),
                                                                          0,
                                                                          TextDecorationUnit.FontRecommended,
                                                                          TextDecorationUnit.FontRecommended))

                    Else
                        ' In multi-account mode each checked principal joins the list once.
                        If Not Me._CurrentlySelectedAccounts.Any(Function(Account) String.Equals(Account.DistinguishedName, Principal.DistinguishedName, StringComparison.OrdinalIgnoreCase)) Then
                            ' Duplicates are detected by case-insensitive DistinguishedName
                            ' comparison. OK is enabled even when a duplicate is skipped, because
                            ' the list is then already non-empty.
                            Me._CurrentlySelectedAccounts.Add(Principal)
                            Me.SelectedAccountsBox.Items.Add(DisplayName)
                        End If
                        Me.OKBtn.IsEnabled = True

                    End If


                End If

            Else
                ' The exception message from the worker thread is shown here, and the selection is
                ' left unchanged.
                MessageBox.Show("Error encountered during domain search: " & ErrorMessage, "Fatal Error Encountered", MessageBoxButton.OK, MessageBoxImage.Error)

            End If

        End If

    End Sub

    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        Me.DialogResult = False
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Try
            ' A failure to load the icon is ignored, so the dialog still opens.
            Me.DomainImg.Source = Icons.DomainImage
        Catch ex As Exception

        End Try


        Try

            If String.IsNullOrWhiteSpace(Me.DefaultDomain) Then
                ' ExpandEnvironmentVariables leaves an undefined variable's token unexpanded,
                ' which is why the result is compared with the literal "%USERDNSDOMAIN%".
                Dim CurrentDomain As String = Environment.ExpandEnvironmentVariables("%USERDNSDOMAIN%")

                If String.IsNullOrEmpty(CurrentDomain) OrElse CurrentDomain = "%USERDNSDOMAIN%" Then
                    Me.DomainBox.Text = My.Computer.Name
                Else
                    Me.DomainBox.Text = CurrentDomain
                End If
            Else
                Me.DomainBox.Text = Me.DefaultDomain
            End If
        Catch ex As Exception
            MessageBox.Show("Error getting user DNS domain name from %USERDNSDOMAIN% environmental variable: " & ex.Message, "Error Getting Domain Name", MessageBoxButton.OK, MessageBoxImage.Exclamation)

        End Try

        ' With domain change disallowed, the box is disabled and the browse button is collapsed so
        ' that it takes up no space.
        If Me.AllowDomainChange = False Then
            Me.DomainBox.IsEnabled = False
            Me.DomainBrowseBtn.Visibility = Windows.Visibility.Collapsed
        End If

        If Me.SelectSingleAccount Then
            Me.SelectedAccountsLbl.Visibility = Windows.Visibility.Collapsed
            Me.SelectedAccountsBox.Visibility = Windows.Visibility.Collapsed
        End If

        If Me.AllowedTypes Is Nothing OrElse Me.AllowedTypes.Count = 0 Then
            Me.AllowedTypes = New List(Of DomainInfo.AdObjectType)
            Me.AllowedTypes.Add(DomainInfo.AdObjectType.User)
            Me.AllowedTypes.Add(DomainInfo.AdObjectType.Computer)
            Me.AllowedTypes.Add(DomainInfo.AdObjectType.Group)
        End If

        Me.ObjectTypeBox.ItemsSource = Me.AllowedTypes
        Me.ObjectTypeBox.SelectedIndex = 0
        ' For example, with the default list and DefaultType Group, the loop stops at index 2.
        For i = 0 To Me.ObjectTypeBox.Items.Count - 1
            If DirectCast(Me.ObjectTypeBox.Items.Item(i), DomainInfo.AdObjectType) = Me.DefaultType Then
                Me.ObjectTypeBox.SelectedIndex = i
                Exit For
            End If
        Next

        Me.NameBox.Focus()

    End Sub

    Private Sub DomainBrowseBtn_Click(sender As Object, e As RoutedEventArgs) Handles DomainBrowseBtn.Click

        Dim Dialog As New SelectDomainWindow

        ' The domain box changes only when the user confirms the domain dialog.
        If Dialog.ShowDialog = True Then
            Me.DomainBox.Text = Dialog.SelectedDomainName
        End If


    End Sub

    Private Sub CheckNameBtn_Click(sender As Object, e As RoutedEventArgs) Handles CheckNameBtn.Click

        ' Both checks run before any UI state is changed, so a rejected click leaves the window
        ' fully enabled.
        If String.IsNullOrEmpty(Me.DomainBox.Text) Then
            MessageBox.Show("Please enter a domain name", "No Domain Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        If Me.ObjectTypeBox.SelectedItem Is Nothing Then
            MessageBox.Show("Please select an object type", "No Type Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        ' The grid and OK stay disabled until SearchFinished re-enables them on the UI thread.
        Me.ProgBar.Visibility = Windows.Visibility.Visible
        Me.StatusLbl.Visibility = Windows.Visibility.Visible
        Me.StatusLbl.Text = "Searching domain..."
        Me.MainGrid.IsEnabled = False
        Me.OKBtn.IsEnabled = False

        Dim t As New Thread(AddressOf Me.DoSearch)
        ' As a background thread, an unfinished search does not keep the process alive after the
        ' windows close.
        t.IsBackground = True

        ' The domain text and the filter are read here on the UI thread, because the worker must
        ' not touch controls.
        t.Start(New Tuple(Of String, String)(Me.DomainBox.Text, Paths.GetLdapFilterFromObjectType(Me.NameBox.Text, DirectCast(Me.ObjectTypeBox.SelectedItem, DomainInfo.AdObjectType))))

    End Sub

    ''' <summary>
    ''' True only while NameBox still holds the exact text produced by the last successful
    ''' single-account check.
    ''' </summary>
    Dim _NameChecked As Boolean = False

    Private Sub NameBox_TextChanged(sender As Object, e As TextChangedEventArgs) Handles NameBox.TextChanged

        ' Any edit invalidates an earlier check, and Check Name is available only for non-blank
        ' text.
        Me.CheckNameBtn.IsEnabled = Not String.IsNullOrWhiteSpace(Me.NameBox.Text)
        Me.NameBox.TextDecorations.Clear()
        Me._NameChecked = False

    End Sub

    ''' <summary>
    ''' Built up by SearchFinished and handed out as SelectedAccounts when OK succeeds.
    ''' </summary>
    Dim _CurrentlySelectedAccounts As New List(Of PrincipalInfo)

    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click

        If Me.SelectSingleAccount Then
            'Verify that the name has been verified
            If Not Me._NameChecked Then
                MessageBox.Show("Please enter an account name and click Check Name to verify it before proceeding", "Name Not Verified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If

        Else
            ' In multi-account mode the text box is not checked; only the accumulated list must be
            ' non-empty.
            If Me._CurrentlySelectedAccounts.Count <= 0 Then
                MessageBox.Show("Please select at least one account before proceeding", "No Account Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If

        End If

        'Finalize selection
        Me.SelectedAccounts = Me._CurrentlySelectedAccounts


        ' Setting DialogResult closes the modal window and makes ShowDialog return True to the
        ' caller.
        Me.DialogResult = True

    End Sub


End Class
