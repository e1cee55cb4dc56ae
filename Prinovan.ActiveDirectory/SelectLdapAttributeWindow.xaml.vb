' A WPF dialog that lets the user pick an LDAP attribute from a domain's schema, confirm its
' details and give it a display name, or change the display name of an existing attribute. Outside
' edit mode, loading starts a background thread that fetches attribute names and hands them back
' to the UI thread to fill the combo. Pressing Confirm runs a second worker thread that stores the
' looked-up attribute in _LdapAttribute. A fade-out storyboard then refreshes the detail labels
' when it completes and fades them back in. Callers set Domain, the credentials and, for edit
' mode, SelectedLdapAttribute before showing the window, then read SelectedLdapAttribute when it
' returns True.
Imports System.Windows.Controls
Imports System.Windows
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows.Media.Animation

Friend Class SelectLdapAttributeWindow
    ''' <summary>
    ''' Holds the attribute from the last lookup, or the one being edited. Outside edit mode, any
    ''' change to the combo text clears it, so OK accepts only a name confirmed after its last edit.
    ''' </summary>
    Private _LdapAttribute As AdAttribute
    Private _FadeOutSB As Storyboard
    Private _FadeInSB As Storyboard


    ''' <summary>
    ''' Gets or sets the user-selected LDAP attribute name
    ''' </summary>
    Public Property SelectedLdapAttribute() As AdAttribute

    ''' <summary>
    ''' Gets or sets a value that indicates the window uses existing values to provide an edit context
    ''' </summary>
    Public Property IsInEditMode() As Boolean

    ''' <summary>
    ''' Gets or sets the domain to retrieve the LDAP attributes from
    ''' </summary>
    Public Property Domain() As String

    ''' <summary>
    ''' Gets or sets the username used for authentication
    ''' </summary>
    Public Property Username() As String

    ''' <summary>
    ''' Gets or sets the password used for authentication
    ''' </summary>
    Public Property Password() As String

    ''' <summary>
    ''' Gets or sets a value that indicates that this dialog box should only use the display name and LDAP name
    ''' fields as a stripped down selector (used with AdAttribute.LookupAttributeMode) 
    ''' </summary>
    Public Property AttributeNameOnlyMode() As Boolean

    ''' <summary>
    ''' Removes the Completed handler that Window_Loaded adds. _FadeOutSB is still Nothing if
    ''' loading exited early, so the check skips the removal in that case.
    ''' </summary>
    Private Sub SelectLdapAttributeWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            If _FadeOutSB IsNot Nothing Then
                RemoveHandler _FadeOutSB.Completed, AddressOf FadeOutCompleted
            End If
        Catch ex As Exception
            'do nothing
        End Try
    End Sub

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ' The second grid row is always collapsed to zero height. The first row is collapsed only
        ' in name-only mode.
        SecondRow.Height = New Windows.GridLength(0)
        If AttributeNameOnlyMode Then
            FirstRow.Height = New Windows.GridLength(0)
        End If
        If IsInEditMode Then
            Me.Title = "Edit LDAP Attribute"
            Me.TitleLbl.Text = "Edit LDAP Attribute"
            ' Edit mode needs an attribute from the caller. Without one, the dialog closes with
            ' False before the storyboards are looked up.
            If SelectedLdapAttribute Is Nothing Then
                MessageBox.Show("Internal error: No attribute specified for editing", "Internal Error", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Me.DialogResult = False
                Exit Sub
            Else
                ' In edit mode the LDAP name is fixed, so the combo and Confirm are disabled.
                ' _LdapAttribute is the caller's own object, so OK changes its DisplayName in
                ' place.
                CheckNameBtn.IsEnabled = False
                LdapNameCombo.IsEnabled = False
                _LdapAttribute = SelectedLdapAttribute
                NameBox.Text = _LdapAttribute.DisplayName
                LdapNameCombo.Text = _LdapAttribute.LdapName
                LdapMultiLbl.Text = _LdapAttribute.IsMultiValued.ToString
                LdapNameLbl.Text = _LdapAttribute.LdapName
                LdapTypeLbl.Text = _LdapAttribute.ValueTypeDisplayText
            End If
        Else
            ' An empty Domain falls back to the local domain. If binding to it fails, the dialog
            ' closes with False.
            If String.IsNullOrEmpty(Domain) Then
                Try
                    Domain = DomainInfo.GetLocalDomainName
                Catch ex As Exception
                    MessageBox.Show("Error binding to current user's domain: " & ex.Message, "Error Binding To Domain", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Me.DialogResult = False
                    Exit Sub
                End Try
            End If
            ' The schema query runs off the UI thread so the window stays responsive. IsBackground
            ' keeps the thread from holding the process open after the window closes.
            Dim GetNameThread As New Thread(AddressOf LoadAttributeNames)
            GetNameThread.IsBackground = True
            GetNameThread.Name = "LOAD_LDAP_ATTRIBUTES_THREAD"
            GetNameThread.Start()
        End If
        _FadeInSB = DirectCast(FindResource("FadeInSB"), Storyboard)
        _FadeOutSB = DirectCast(FindResource("FadeOutSB"), Storyboard)
        AddHandler _FadeOutSB.Completed, AddressOf FadeOutCompleted
    End Sub

    Private Sub LoadAttributeNames()
        Try
            ' Failures are only logged. The combo then has no list, but the user can still type a
            ' name and confirm it.
            LoadAttributesFinished(AdAttribute.GetAllAttributeNamesFromSchema(Domain, Username, Password))
        Catch ex As Exception
            LogWriter.LogEvent("Error getting LDAP attribute names from schema: " & ex.Message)
        End Try
    End Sub

    Private Sub LoadAttributesFinished(ByVal AttributeNames As List(Of String))
        ' This is called from the worker thread, so it re-invokes itself on the UI thread through
        ' the Dispatcher. The IsLoaded check then drops a result that arrives after the window has
        ' closed.
        If Me.Dispatcher.CheckAccess Then
            Try
                If Me.IsLoaded AndAlso AttributeNames IsNot Nothing Then
                    AttributeNames.Sort()
                    LdapNameCombo.ItemsSource = AttributeNames
                End If
            Catch ex As Exception
                'Can't do anything about this, but won't crash the app
            End Try
        Else
            Me.Dispatcher.Invoke(New Action(Of List(Of String))(AddressOf LoadAttributesFinished), AttributeNames)
        End If
    End Sub

    Private Sub ConfirmAttribute(ByVal AttributeName As Object)
        Dim errMsg As String = String.Empty
        Try
            ' Runs on the thread started by CheckNameBtn_Click, which passes the combo text as an
            ' Object. Finally makes sure ConfirmFinished always runs, so the controls are
            ' re-enabled whether the lookup succeeds or throws.
            _LdapAttribute = AdAttribute.LookupAttributeDetails(CStr(AttributeName), Domain, Username, Password)
        Catch ex As Exception
            errMsg = ex.Message
        Finally
            ConfirmFinished(errMsg)
        End Try
    End Sub

    Private Sub ConfirmFinished(ByVal ErrorMessage As String)
        If Me.Dispatcher.CheckAccess Then
            Try
                If Me.IsLoaded Then
                    LdapNameCombo.IsEnabled = True
                    ' Confirm stays disabled after a lookup until the combo text changes again,
                    ' because LdapNameCombo_TextChanged re-enables it.
                    CheckNameBtn.IsEnabled = False
                    OKBtn.IsEnabled = True
                    NameBox.IsEnabled = True
                    StatusPanel.Visibility = Visibility.Hidden
                    If String.IsNullOrEmpty(ErrorMessage) Then
                        ' On success the labels are not set here: FadeOutCompleted fills them once
                        ' the fade-out ends. On error the labels are left unchanged.
                        _FadeOutSB.Begin()
                    Else
                        MessageBox.Show("Error encountered during LDAP attribute lookup: " & ErrorMessage, "Error Confirming LDAP Attribute", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    End If
                End If
            Catch ex As Exception
                MessageBox.Show("Error encountered after LDAP attribute lookup: " & ex.Message, "Error Confirming LDAP Attribute", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End Try
        Else
            Me.Dispatcher.Invoke(New Action(Of String)(AddressOf ConfirmFinished), ErrorMessage)
        End If
    End Sub

    Private Sub CheckNameBtn_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles CheckNameBtn.Click
        LdapNameCombo.IsEnabled = False
        CheckNameBtn.IsEnabled = False
        OKBtn.IsEnabled = False
        NameBox.IsEnabled = False
        StatusPanel.Visibility = Visibility.Visible
        Dim GetAttributeThread As New Thread(AddressOf ConfirmAttribute)
        GetAttributeThread.IsBackground = True
        GetAttributeThread.Name = "GET_LDAP_ATTRIBUTE_THREAD"
        GetAttributeThread.Start(LdapNameCombo.Text)
    End Sub

    ''' <summary>
    ''' Fills the labels from _LdapAttribute, or blanks them when it is Nothing, while they are
    ''' faded out, then starts the fade-in.
    ''' </summary>
    Private Sub FadeOutCompleted(ByVal sender As Object, ByVal e As EventArgs)
        If _LdapAttribute Is Nothing Then
            LdapMultiLbl.Text = String.Empty
            LdapNameLbl.Text = String.Empty
            LdapTypeLbl.Text = String.Empty
        Else
            LdapMultiLbl.Text = _LdapAttribute.IsMultiValued.ToString
            LdapNameLbl.Text = _LdapAttribute.LdapName
            LdapTypeLbl.Text = _LdapAttribute.ValueTypeDisplayText
        End If
        _FadeInSB.Begin()
    End Sub

    Private Sub LdapNameCombo_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' Any edit to the name discards the previous confirmation. Confirm is enabled only when
        ' the text is not empty or whitespace, so "  " cannot be looked up.
        If Not Me.IsInEditMode Then
            _LdapAttribute = Nothing
            CheckNameBtn.IsEnabled = Not String.IsNullOrWhiteSpace(LdapNameCombo.Text)
            LdapMultiLbl.Text = String.Empty
            LdapNameLbl.Text = String.Empty
            LdapTypeLbl.Text = String.Empty
        End If
    End Sub

    Private Sub OKBtn_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles OKBtn.Click
        ' Checks run in order: first a confirmed attribute, then a display name. In name-only mode
        ' an empty display name is accepted.
        If _LdapAttribute Is Nothing Then
            MessageBox.Show("Please select an LDAP attribute and use the Confirm button to validate it", "No LDAP Attribute Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        ElseIf String.IsNullOrWhiteSpace(NameBox.Text) AndAlso Not AttributeNameOnlyMode Then
            MessageBox.Show("Please enter a display name for this attribute", "No Name Entered", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Else
            If Not IsInEditMode Then Me.SelectedLdapAttribute = _LdapAttribute
            ' In edit mode SelectedLdapAttribute is the same instance as _LdapAttribute, so this
            ' writes the new name onto the caller's object.
            Me.SelectedLdapAttribute.DisplayName = NameBox.Text
            Me.DialogResult = True
        End If
    End Sub

End Class
