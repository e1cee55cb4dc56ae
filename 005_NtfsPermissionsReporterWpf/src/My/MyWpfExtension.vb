#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF projects.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' Each ThreadSafeObjectProvider hands out a separate instance per thread. My.Computer,
        ''' My.User, My.Windows and My.Log read on a worker thread are therefore not the objects
        ''' seen on the UI thread.
        ''' </summary>
        Private ReadOnly s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private ReadOnly s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        Private ReadOnly s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        Private ReadOnly s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)

        ''' <summary>
        ''' Returns information about the current application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As Application
            Get
                ' Returns Nothing when no WPF Application is running in this AppDomain. The cast
                ' throws InvalidCastException if Application.Current is of some other Application
                ' class.
                Return CType(System.Windows.Application.Current, Application)
            End Get
        End Property

        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns information for the current Web user.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns the application log object.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Provides access to WPF windows added to this project.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                ' Every thread gets its own MyWindows, so the window cache below is also per
                ' thread. A window read here on a worker thread is a new object, not the one
                ' already open on the UI thread. Since a WPF window may only be used from the
                ' thread that created it, this keeps each cached window with its own thread.
                Return s_Windows.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' MyGroupCollection names the base type this group covers, the methods used to create and
        ''' release instances, and the expression that reaches the group. The property and field
        ''' pairs below follow that pattern, one pair per Window subclass.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        <Global.Microsoft.VisualBasic.MyGroupCollection("System.Windows.Window", "Create__Instance__", "Dispose__Instance__", "My.MyWpfExtenstionModule.Windows")> _
        <Global.System.Runtime.CompilerServices.CompilerGenerated()> _
        Friend NotInheritable Class MyWindows

            ''' <summary>
            ''' The getter keeps returning the same instance until the property is set to Nothing,
            ''' even after that window has been closed. A closed WPF window cannot be shown again,
            ''' so set the property to Nothing before reading it to obtain a fresh one. The same
            ''' rules hold for every window property below.
            ''' </summary>
            Public Property AboutWindow() As AboutWindow
                Get
                    m_AboutWindow = Create__Instance__(m_AboutWindow)
                    Return m_AboutWindow
                End Get
                Set(ByVal value As AboutWindow)
                    ' Assigning the instance already held, or Nothing when nothing is held, is a
                    ' no-op rather than an error.
                    If m_AboutWindow Is value Then
                        Return
                    End If

                    ' Nothing only drops the cached reference; the window is neither closed nor
                    ' hidden. A window that is still open stays on screen, and the next read
                    ' creates a second instance beside it.
                    If value Is Nothing Then
                        Dispose__Instance__(m_AboutWindow)
                        Return
                    End If

                    ' Any other window object is rejected, so the cache only ever holds an
                    ' instance created by its own getter.
                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' The backing field is public. Writing it directly skips the setter's Nothing-only
            ''' rule, and reading it never creates a window, unlike the property. It is hidden from
            ''' editor member lists.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_AboutWindow As AboutWindow

            Public Property ActivationWindow() As ActivationWindow
                Get
                    m_ActivationWindow = Create__Instance__(m_ActivationWindow)
                    Return m_ActivationWindow
                End Get
                Set(ByVal value As ActivationWindow)
                    If m_ActivationWindow Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_ActivationWindow)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_ActivationWindow As ActivationWindow

            Public Property AddExcludedAccountDialog() As AddExcludedAccountDialog
                Get
                    m_AddExcludedAccountDialog = Create__Instance__(m_AddExcludedAccountDialog)
                    Return m_AddExcludedAccountDialog
                End Get
                Set(ByVal value As AddExcludedAccountDialog)
                    If m_AddExcludedAccountDialog Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_AddExcludedAccountDialog)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_AddExcludedAccountDialog As AddExcludedAccountDialog

            Public Property AddExcludedDirectoryDialog() As AddExcludedDirectoryDialog
                Get
                    m_AddExcludedDirectoryDialog = Create__Instance__(m_AddExcludedDirectoryDialog)
                    Return m_AddExcludedDirectoryDialog
                End Get
                Set(ByVal value As AddExcludedDirectoryDialog)
                    If m_AddExcludedDirectoryDialog Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_AddExcludedDirectoryDialog)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_AddExcludedDirectoryDialog As AddExcludedDirectoryDialog

            Public Property AddFolderDialog() As AddFolderDialog
                Get
                    m_AddFolderDialog = Create__Instance__(m_AddFolderDialog)
                    Return m_AddFolderDialog
                End Get
                Set(ByVal value As AddFolderDialog)
                    If m_AddFolderDialog Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_AddFolderDialog)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_AddFolderDialog As AddFolderDialog

            Public Property CommandLineHelpWindow() As CommandLineHelpWindow
                Get
                    m_CommandLineHelpWindow = Create__Instance__(m_CommandLineHelpWindow)
                    Return m_CommandLineHelpWindow
                End Get
                Set(ByVal value As CommandLineHelpWindow)
                    If m_CommandLineHelpWindow Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_CommandLineHelpWindow)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_CommandLineHelpWindow As CommandLineHelpWindow

            Public Property CompareOptionsDialog() As CompareOptionsDialog
                Get
                    m_CompareOptionsDialog = Create__Instance__(m_CompareOptionsDialog)
                    Return m_CompareOptionsDialog
                End Get
                Set(ByVal value As CompareOptionsDialog)
                    If m_CompareOptionsDialog Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_CompareOptionsDialog)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_CompareOptionsDialog As CompareOptionsDialog

            Public Property ComparisonSelectionDialog() As ComparisonSelectionDialog
                Get
                    m_ComparisonSelectionDialog = Create__Instance__(m_ComparisonSelectionDialog)
                    Return m_ComparisonSelectionDialog
                End Get
                Set(ByVal value As ComparisonSelectionDialog)
                    If m_ComparisonSelectionDialog Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_ComparisonSelectionDialog)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_ComparisonSelectionDialog As ComparisonSelectionDialog

            Public Property ComparisonWindow() As ComparisonWindow
                Get
                    m_ComparisonWindow = Create__Instance__(m_ComparisonWindow)
                    Return m_ComparisonWindow
                End Get
                Set(ByVal value As ComparisonWindow)
                    If m_ComparisonWindow Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_ComparisonWindow)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_ComparisonWindow As ComparisonWindow

            Public Property ConfigureFilterGroupDialog() As ConfigureFilterGroupDialog
                Get
                    m_ConfigureFilterGroupDialog = Create__Instance__(m_ConfigureFilterGroupDialog)
                    Return m_ConfigureFilterGroupDialog
                End Get
                Set(ByVal value As ConfigureFilterGroupDialog)
                    If m_ConfigureFilterGroupDialog Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_ConfigureFilterGroupDialog)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_ConfigureFilterGroupDialog As ConfigureFilterGroupDialog

            Public Property ConfigureFilterItemDialog() As ConfigureFilterItemDialog
                Get
                    m_ConfigureFilterItemDialog = Create__Instance__(m_ConfigureFilterItemDialog)
                    Return m_ConfigureFilterItemDialog
                End Get
                Set(ByVal value As ConfigureFilterItemDialog)
                    If m_ConfigureFilterItemDialog Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_ConfigureFilterItemDialog)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_ConfigureFilterItemDialog As ConfigureFilterItemDialog

            Public Property ConfigureFilterWindow() As ConfigureFilterWindow
                Get
                    m_ConfigureFilterWindow = Create__Instance__(m_ConfigureFilterWindow)
                    Return m_ConfigureFilterWindow
                End Get
                Set(ByVal value As ConfigureFilterWindow)
                    If m_ConfigureFilterWindow Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_ConfigureFilterWindow)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_ConfigureFilterWindow As ConfigureFilterWindow

            Public Property EditCmdConfigWindow() As EditCmdConfigWindow
                Get
                    m_EditCmdConfigWindow = Create__Instance__(m_EditCmdConfigWindow)
                    Return m_EditCmdConfigWindow
                End Get
                Set(ByVal value As EditCmdConfigWindow)
                    If m_EditCmdConfigWindow Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_EditCmdConfigWindow)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_EditCmdConfigWindow As EditCmdConfigWindow

            Public Property EditExcludedAccountsDialog() As EditExcludedAccountsDialog
                Get
                    m_EditExcludedAccountsDialog = Create__Instance__(m_EditExcludedAccountsDialog)
                    Return m_EditExcludedAccountsDialog
                End Get
                Set(ByVal value As EditExcludedAccountsDialog)
                    If m_EditExcludedAccountsDialog Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_EditExcludedAccountsDialog)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_EditExcludedAccountsDialog As EditExcludedAccountsDialog

            Public Property EditExcludedDirectoriesDialog() As EditExcludedDirectoriesDialog
                Get
                    m_EditExcludedDirectoriesDialog = Create__Instance__(m_EditExcludedDirectoriesDialog)
                    Return m_EditExcludedDirectoriesDialog
                End Get
                Set(ByVal value As EditExcludedDirectoriesDialog)
                    If m_EditExcludedDirectoriesDialog Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_EditExcludedDirectoriesDialog)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_EditExcludedDirectoriesDialog As EditExcludedDirectoriesDialog

            Public Property EditSmtpSettingsDialog() As EditSmtpSettingsDialog
                Get
                    m_EditSmtpSettingsDialog = Create__Instance__(m_EditSmtpSettingsDialog)
                    Return m_EditSmtpSettingsDialog
                End Get
                Set(ByVal value As EditSmtpSettingsDialog)
                    If m_EditSmtpSettingsDialog Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_EditSmtpSettingsDialog)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_EditSmtpSettingsDialog As EditSmtpSettingsDialog

            Public Property EnterAdvancedPermissionDialog() As EnterAdvancedPermissionDialog
                Get
                    m_EnterAdvancedPermissionDialog = Create__Instance__(m_EnterAdvancedPermissionDialog)
                    Return m_EnterAdvancedPermissionDialog
                End Get
                Set(ByVal value As EnterAdvancedPermissionDialog)
                    If m_EnterAdvancedPermissionDialog Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_EnterAdvancedPermissionDialog)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_EnterAdvancedPermissionDialog As EnterAdvancedPermissionDialog

            Public Property EnterApplyToDialog() As EnterApplyToDialog
                Get
                    m_EnterApplyToDialog = Create__Instance__(m_EnterApplyToDialog)
                    Return m_EnterApplyToDialog
                End Get
                Set(ByVal value As EnterApplyToDialog)
                    If m_EnterApplyToDialog Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_EnterApplyToDialog)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_EnterApplyToDialog As EnterApplyToDialog

            Public Property EnterBooleanDialog() As EnterBooleanDialog
                Get
                    m_EnterBooleanDialog = Create__Instance__(m_EnterBooleanDialog)
                    Return m_EnterBooleanDialog
                End Get
                Set(ByVal value As EnterBooleanDialog)
                    If m_EnterBooleanDialog Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_EnterBooleanDialog)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_EnterBooleanDialog As EnterBooleanDialog

            Public Property EnterCredentialsDialog() As EnterCredentialsDialog
                Get
                    m_EnterCredentialsDialog = Create__Instance__(m_EnterCredentialsDialog)
                    Return m_EnterCredentialsDialog
                End Get
                Set(ByVal value As EnterCredentialsDialog)
                    If m_EnterCredentialsDialog Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_EnterCredentialsDialog)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_EnterCredentialsDialog As EnterCredentialsDialog

            Public Property EnterGroupScopeDialog() As EnterGroupScopeDialog
                Get
                    m_EnterGroupScopeDialog = Create__Instance__(m_EnterGroupScopeDialog)
                    Return m_EnterGroupScopeDialog
                End Get
                Set(ByVal value As EnterGroupScopeDialog)
                    If m_EnterGroupScopeDialog Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_EnterGroupScopeDialog)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_EnterGroupScopeDialog As EnterGroupScopeDialog

            Public Property EnterPrincipalDialog() As EnterPrincipalDialog
                Get
                    m_EnterPrincipalDialog = Create__Instance__(m_EnterPrincipalDialog)
                    Return m_EnterPrincipalDialog
                End Get
                Set(ByVal value As EnterPrincipalDialog)
                    If m_EnterPrincipalDialog Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_EnterPrincipalDialog)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_EnterPrincipalDialog As EnterPrincipalDialog
            Public Property EnterPrincipalTypeDialog() As EnterPrincipalTypeDialog
                Get
                    m_EnterPrincipalTypeDialog = Create__Instance__(m_EnterPrincipalTypeDialog)
                    Return m_EnterPrincipalTypeDialog
                End Get
                Set(ByVal value As EnterPrincipalTypeDialog)
                    If m_EnterPrincipalTypeDialog Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_EnterPrincipalTypeDialog)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_EnterPrincipalTypeDialog As EnterPrincipalTypeDialog

            Public Property EnterSimplePermissionsDialog() As EnterSimplePermissionsDialog
                Get
                    m_EnterSimplePermissionsDialog = Create__Instance__(m_EnterSimplePermissionsDialog)
                    Return m_EnterSimplePermissionsDialog
                End Get
                Set(ByVal value As EnterSimplePermissionsDialog)
                    If m_EnterSimplePermissionsDialog Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_EnterSimplePermissionsDialog)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_EnterSimplePermissionsDialog As EnterSimplePermissionsDialog

            Public Property EnterStringDialog() As EnterStringDialog
                Get
                    m_EnterStringDialog = Create__Instance__(m_EnterStringDialog)
                    Return m_EnterStringDialog
                End Get
                Set(ByVal value As EnterStringDialog)
                    If m_EnterStringDialog Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_EnterStringDialog)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_EnterStringDialog As EnterStringDialog

            Public Property ExportOptionsDialog() As ExportOptionsDialog
                Get
                    m_ExportOptionsDialog = Create__Instance__(m_ExportOptionsDialog)
                    Return m_ExportOptionsDialog
                End Get
                Set(ByVal value As ExportOptionsDialog)
                    If m_ExportOptionsDialog Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_ExportOptionsDialog)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_ExportOptionsDialog As ExportOptionsDialog

            Public Property ImportExcludedDirsDialog() As ImportExcludedDirsDialog
                Get
                    m_ImportExcludedDirsDialog = Create__Instance__(m_ImportExcludedDirsDialog)
                    Return m_ImportExcludedDirsDialog
                End Get
                Set(ByVal value As ImportExcludedDirsDialog)
                    If m_ImportExcludedDirsDialog Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_ImportExcludedDirsDialog)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_ImportExcludedDirsDialog As ImportExcludedDirsDialog

            Public Property LoadSaveProgressDialog() As LoadSaveProgressDialog
                Get
                    m_LoadSaveProgressDialog = Create__Instance__(m_LoadSaveProgressDialog)
                    Return m_LoadSaveProgressDialog
                End Get
                Set(ByVal value As LoadSaveProgressDialog)
                    If m_LoadSaveProgressDialog Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_LoadSaveProgressDialog)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_LoadSaveProgressDialog As LoadSaveProgressDialog

            ''' <summary>
            ''' Only a MainWindow created through this getter is cached here. A MainWindow
            ''' constructed with New elsewhere is not found, and reading this property then creates
            ''' another instance.
            ''' </summary>
            Public Property MainWindow() As MainWindow
                Get
                    m_MainWindow = Create__Instance__(m_MainWindow)
                    Return m_MainWindow
                End Get
                Set(ByVal value As MainWindow)
                    If m_MainWindow Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_MainWindow)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_MainWindow As MainWindow

            Public Property ManageDirectoriesDialog() As ManageDirectoriesDialog
                Get
                    m_ManageDirectoriesDialog = Create__Instance__(m_ManageDirectoriesDialog)
                    Return m_ManageDirectoriesDialog
                End Get
                Set(ByVal value As ManageDirectoriesDialog)
                    If m_ManageDirectoriesDialog Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_ManageDirectoriesDialog)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_ManageDirectoriesDialog As ManageDirectoriesDialog

            Public Property OptionsWindow() As OptionsWindow
                Get
                    m_OptionsWindow = Create__Instance__(m_OptionsWindow)
                    Return m_OptionsWindow
                End Get
                Set(ByVal value As OptionsWindow)
                    If m_OptionsWindow Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_OptionsWindow)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_OptionsWindow As OptionsWindow

            Public Property ReportSettingsSummaryWindow() As ReportSettingsSummaryWindow
                Get
                    m_ReportSettingsSummaryWindow = Create__Instance__(m_ReportSettingsSummaryWindow)
                    Return m_ReportSettingsSummaryWindow
                End Get
                Set(ByVal value As ReportSettingsSummaryWindow)
                    If m_ReportSettingsSummaryWindow Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_ReportSettingsSummaryWindow)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_ReportSettingsSummaryWindow As ReportSettingsSummaryWindow

            Public Property WindowsStillOpenDialog() As WindowsStillOpenDialog
                Get
                    m_WindowsStillOpenDialog = Create__Instance__(m_WindowsStillOpenDialog)
                    Return m_WindowsStillOpenDialog
                End Get
                Set(ByVal value As WindowsStillOpenDialog)
                    If m_WindowsStillOpenDialog Is value Then
                        Return
                    End If

                    If value Is Nothing Then
                        Dispose__Instance__(m_WindowsStillOpenDialog)
                        Return
                    End If

                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_WindowsStillOpenDialog As WindowsStillOpenDialog

            ''' <summary>
            ''' Returns instance unchanged when it is set; otherwise it constructs a new T. While
            ''' T's constructor runs, T is recorded in a per-thread table. A second request for the
            ''' same type during that construction fails with InvalidOperationException instead of
            ''' recursing until the stack overflows. Such a request can come from the window's own
            ''' constructor or from code it calls. The caller assigns its field only after this
            ''' returns, so the field alone would still read Nothing during construction and could
            ''' not reveal the re-entry.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                If instance Is Nothing Then
                    ' The table is created on first use because a ThreadStatic field starts as
                    ' Nothing on every thread, and an initializer would run for only one of them.
                    If s_WindowBeingCreated IsNot Nothing Then
                        ' The table is keyed by type, so a window constructor may still create
                        ' windows of other types through My.Windows. Only the type currently under
                        ' construction is blocked.
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable()
                    End If
                    ' Hashtable.Add throws ArgumentException for a key already present; the check
                    ' above keeps that from happening on this thread.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        ' The new window is returned without being stored; the calling property
                        ' writes it into its own field.
                        Return New T()
                    Finally
                        ' Removal runs in Finally so that a constructor which throws does not
                        ' leave T marked. Otherwise every later access to that window type on this
                        ' thread would fail with the re-entry error.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    Return instance
                End If
            End Function

            ''' <summary>
            ''' Clears the caller's field through ByRef and nothing more. The window is not closed,
            ''' so it stays alive while it is open or referenced elsewhere.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                instance = Nothing
            End Sub

            ''' <summary>
            ''' ThreadSafeObjectProvider requires a public parameterless constructor, so this one
            ''' must remain.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' ThreadStatic gives each thread its own table. A window under construction on one
            ''' thread therefore never blocks creating the same type on another thread.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ThreadStaticAttribute()> Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable
            ''' <summary>
            ''' Equals and GetHashCode keep Object's reference identity; they appear here only with
            ''' EditorBrowsable Never, which hides them from editor member lists.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            <Global.System.Runtime.CompilerServices.CompilerGenerated()> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            <Global.System.Runtime.CompilerServices.CompilerGenerated()> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function
            ''' <summary>
            ''' This Friend GetType shadows Object.GetType for calls on a MyWindows expression
            ''' inside the assembly. Because MyWindows is NotInheritable, the result always matches
            ''' the runtime type.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            <Global.System.Runtime.CompilerServices.CompilerGenerated()> _
            Friend Overloads Function [GetType]() As Global.System.Type
                Return GetType(MyWindows)
            End Function
            ''' <summary>
            ''' Forwards to Object.ToString, so the result is the full type name.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            <Global.System.Runtime.CompilerServices.CompilerGenerated()> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function
        End Class
    End Module

End Namespace

#End If
