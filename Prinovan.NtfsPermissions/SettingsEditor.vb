' Keeps the application's per-user settings as values under one key of HKEY_CURRENT_USER, each
' exposed as a shared property that goes to the registry on every get and set with nothing cached.
' Flags are written as DWORD 1 or 0 and read back as text, then converted, so an absent value
' falls back to a default chosen per property. Text settings come back as an empty string when
' unset. List settings live in their own subkeys, one value per item, and each save replaces the
' whole list. Registry failures are rethrown as ApplicationException carrying the original
' message.
Imports Microsoft.Win32

Public Class SettingsEditor

    ''' <summary>
    ''' Relative to HKEY_CURRENT_USER. The single-value getters pass this path to ReadSingleValue,
    ''' WriteSingleRegistryValue writes to the same key, and the list properties append their own
    ''' subkeys to it.
    ''' </summary>
    Public Const REG_SETTINGS_PATH_USER As String = "Software\Prinovan\NtfsReporter\Settings"

#Region "--- Properties ---"
    Public Shared Property CheckForUpdates As Boolean
        Get
            ' A stored DWORD 1 comes back through CStr as the text "1", which CBool turns into
            ' True; a stored 0 gives False.
            Dim str As String = ReadSingleValue("CheckForUpdates", REG_SETTINGS_PATH_USER)
            ' An empty result means the value or key was never written, so this flag reads as True
            ' until it is saved.
            If String.IsNullOrEmpty(str) Then
                Return True
            Else
                ' CBool throws InvalidCastException when the text is neither numeric nor
                ' True/False, for instance after a hand edit, and that exception is not wrapped.
                Return CBool(str)
            End If
        End Get
        Set(value As Boolean)
            ' The flag is kept as an Integer so the DWORD overload of SaveSingleValue is chosen;
            ' False writes 0.
            Dim i As Integer = 0
            If value Then
                i = 1
            End If
            SaveSingleValue("CheckForUpdates", i)
        End Set
    End Property

    Public Shared Property LocalMachineSidLookup As Boolean
        Get
            ' This follows the same pattern as CheckForUpdates, but an unset value reads as False,
            ' so the flag stays off until a 1 is saved.
            Dim str As String = ReadSingleValue("LocalMachineSidLookup", REG_SETTINGS_PATH_USER)
            If String.IsNullOrEmpty(str) Then
                Return False
            Else
                Return CBool(str)
            End If
        End Get
        Set(value As Boolean)
            Dim i As Integer = 0
            If value Then
                i = 1
            End If
            SaveSingleValue("LocalMachineSidLookup", i)
        End Set
    End Property

    Public Shared Property AutoExpandRootFolders As Boolean
        Get
            Dim str As String = ReadSingleValue("AutoExpandRootFolders", REG_SETTINGS_PATH_USER)
            If String.IsNullOrEmpty(str) Then
                ' Each get opens and closes the registry key anew, so reading this inside a loop
                ' costs one registry access per call.
                Return True
            Else
                Return CBool(str)
            End If
        End Get
        Set(value As Boolean)
            Dim i As Integer = 0
            If value Then
                i = 1
            End If
            SaveSingleValue("AutoExpandRootFolders", i)
        End Set
    End Property

    Public Shared Property UseEffects As Boolean
        Get
            Dim str As String = ReadSingleValue("UseEffects", REG_SETTINGS_PATH_USER)
            If String.IsNullOrEmpty(str) Then
                Return True
            Else
                Return CBool(str)
            End If
        End Get
        Set(value As Boolean)
            Dim i As Integer = 0
            If value Then
                i = 1
            End If
            SaveSingleValue("UseEffects", i)
        End Set
    End Property

    Public Shared Property RibbonIsMinimised As Boolean
        Get
            Dim str As String = ReadSingleValue("RibbonIsMinimised", REG_SETTINGS_PATH_USER)
            ' An absent value and a stored 0 both read as False, so this property cannot tell
            ' "never set" apart from "set off".
            If String.IsNullOrEmpty(str) Then
                Return False
            Else
                Return CBool(str)
            End If
        End Get
        Set(value As Boolean)
            Dim i As Integer = 0
            If value Then
                i = 1
            End If
            SaveSingleValue("RibbonIsMinimised", i)
        End Set
    End Property

    Public Shared Property DoNotCheckOpenWindowsOnClose As Boolean
        Get
            Dim str As String = ReadSingleValue("DoNotCheckOpenWindowsOnClose", REG_SETTINGS_PATH_USER)
            If String.IsNullOrEmpty(str) Then
                Return False
            Else
                Return CBool(str)
            End If
        End Get
        Set(value As Boolean)
            Dim i As Integer = 0
            If value Then
                i = 1
            End If
            SaveSingleValue("DoNotCheckOpenWindowsOnClose", i)
        End Set
    End Property

    Public Shared Property EveryoneSidMatchesPrincipalFilter As Boolean
        Get
            Dim str As String = ReadSingleValue("EveryoneSidMatchesPrincipalFilter", REG_SETTINGS_PATH_USER)
            If String.IsNullOrEmpty(str) Then
                Return True
            Else
                Return CBool(str)
            End If
        End Get
        Set(value As Boolean)
            Dim i As Integer = 0
            If value Then
                i = 1
            End If
            SaveSingleValue("EveryoneSidMatchesPrincipalFilter", i)
        End Set
    End Property

    Public Shared Property HideExcludedPermissionsFromTree As Boolean
        Get
            Dim str As String = ReadSingleValue("HideExcludedPermissionsFromTree", REG_SETTINGS_PATH_USER)
            If String.IsNullOrEmpty(str) Then
                Return False
            Else
                Return CBool(str)
            End If
        End Get
        Set(value As Boolean)
            Dim i As Integer = 0
            If value Then
                i = 1
            End If
            SaveSingleValue("HideExcludedPermissionsFromTree", i)
        End Set
    End Property

    Public Shared Property AddDriveLettersOnLaunch As Boolean
        Get
            Dim str As String = ReadSingleValue("AddDriveLettersOnLaunch", REG_SETTINGS_PATH_USER)
            If String.IsNullOrEmpty(str) Then
                Return True ' use true as default here
            Else
                Return CBool(str)
            End If
        End Get
        Set(value As Boolean)
            Dim i As Integer = 0
            If value Then
                i = 1
            End If
            SaveSingleValue("AddDriveLettersOnLaunch", i)
        End Set
    End Property

    Public Shared Property NoPermissionColours As Boolean
        Get
            Dim str As String = ReadSingleValue("NoPermissionColours", REG_SETTINGS_PATH_USER)
            If String.IsNullOrEmpty(str) Then
                Return False
            Else
                Return CBool(str)
            End If
        End Get
        Set(value As Boolean)
            Dim i As Integer = 0
            If value Then
                i = 1
            End If
            SaveSingleValue("NoPermissionColours", i)
        End Set
    End Property

    Public Shared Property ExpandGroupMembersByDefault As Boolean
        Get
            Dim str As String = ReadSingleValue("ExpandGroupMembersByDefault", REG_SETTINGS_PATH_USER)
            If String.IsNullOrEmpty(str) Then
                ' This defaults to True when unset, so a fresh profile behaves as if the flag had
                ' been saved as 1.
                Return True
            Else
                Return CBool(str)
            End If
        End Get
        Set(value As Boolean)
            Dim i As Integer = 0
            If value Then
                i = 1
            End If
            SaveSingleValue("ExpandGroupMembersByDefault", i)
        End Set
    End Property

    Public Shared Property ShowErrorLogOnError As Boolean
        Get
            Dim str As String = ReadSingleValue("ShowErrorLogOnError", REG_SETTINGS_PATH_USER)
            If String.IsNullOrEmpty(str) Then
                Return True
            Else
                Return CBool(str)
            End If
        End Get
        Set(value As Boolean)
            Dim i As Integer = 0
            If value Then
                i = 1
            End If
            SaveSingleValue("ShowErrorLogOnError", i)
        End Set
    End Property

    Public Shared Property CollapseSettingsOnRun As Boolean
        Get
            Dim str As String = ReadSingleValue("CollapseSettingsOnRun", REG_SETTINGS_PATH_USER)
            If String.IsNullOrEmpty(str) Then
                Return True
            Else
                Return CBool(str)
            End If
        End Get
        Set(value As Boolean)
            Dim i As Integer = 0
            If value Then
                i = 1
            End If
            SaveSingleValue("CollapseSettingsOnRun", i)
        End Set
    End Property

    Public Shared Property LookupPrincipalDisplayNames As Boolean
        Get
            Dim str As String = ReadSingleValue("LookupPrincipalDisplayNames", REG_SETTINGS_PATH_USER)
            If String.IsNullOrEmpty(str) Then
                Return True
            Else
                Return CBool(str)
            End If
        End Get
        Set(value As Boolean)
            Dim i As Integer = 0
            If value Then
                i = 1
            End If
            SaveSingleValue("LookupPrincipalDisplayNames", i)
        End Set
    End Property

    Public Shared Property LookupAccountDisabledState As Boolean
        Get
            Dim str As String = ReadSingleValue("LookupAccountDisabledState", REG_SETTINGS_PATH_USER)
            If String.IsNullOrEmpty(str) Then
                Return True
            Else
                Return CBool(str)
            End If
        End Get
        Set(value As Boolean)
            Dim i As Integer = 0
            If value Then
                i = 1
            End If
            SaveSingleValue("LookupAccountDisabledState", i)
        End Set
    End Property

    Public Shared Property CachePrincipalDetails As Boolean
        Get
            Dim str As String = ReadSingleValue("CachePrincipalDetails", REG_SETTINGS_PATH_USER)
            If String.IsNullOrEmpty(str) Then
                Return True
            Else
                Return CBool(str)
            End If
        End Get
        Set(value As Boolean)
            Dim i As Integer = 0
            If value Then
                i = 1
            End If
            SaveSingleValue("CachePrincipalDetails", i)
        End Set
    End Property

    Public Shared Property ThrottleCpu As Boolean
        Get
            ' The value name is spelled "ThrottleCPU", not the property name. Reads and writes
            ' must keep this exact spelling, because ReadSingleValue matches names
            ' case-sensitively.
            Dim str As String = ReadSingleValue("ThrottleCPU", REG_SETTINGS_PATH_USER)
            If String.IsNullOrEmpty(str) Then
                Return False
            Else
                Return CBool(str)
            End If
        End Get
        Set(value As Boolean)
            Dim i As Integer = 0
            If value Then
                i = 1
            End If
            SaveSingleValue("ThrottleCPU", i)
        End Set
    End Property

    Public Shared Property CacheGroupMembership As Boolean
        Get
            Dim str As String = ReadSingleValue("CacheGroupMembership", REG_SETTINGS_PATH_USER)
            If String.IsNullOrEmpty(str) Then
                Return True
            Else
                Return CBool(str)
            End If
        End Get
        Set(value As Boolean)
            Dim i As Integer = 0
            If value Then
                i = 1
            End If
            SaveSingleValue("CacheGroupMembership", i)
        End Set
    End Property

    Public Shared Property SmtpUseSsl As Boolean
        Get
            Dim str As String = ReadSingleValue("SmtpUseSsl", REG_SETTINGS_PATH_USER)
            If String.IsNullOrEmpty(str) Then
                Return False
            Else
                Return CBool(str)
            End If
        End Get
        Set(value As Boolean)
            Dim i As Integer = 0
            If value Then
                i = 1
            End If
            SaveSingleValue("SmtpUseSsl", i)
        End Set
    End Property

    Public Shared Property SmtpPort As Integer
        Get
            Dim str As String = ReadSingleValue("SmtpPort", REG_SETTINGS_PATH_USER)
            ' IsNullOrWhiteSpace also catches a value made only of spaces, which then yields 25. A
            ' stored DWORD 587 reads back as "587" and CInt gives 587, while non-numeric text
            ' makes CInt throw.
            If String.IsNullOrWhiteSpace(str) Then
                Return 25
            Else
                Return CInt(str)
            End If
        End Get
        Set(value As Integer)
            ' The port is written as a DWORD through the Integer overload, matching how the getter
            ' parses it back.
            SaveSingleValue("SmtpPort", value)
        End Set
    End Property

    Public Shared Property SmtpServer As String
        Get
            ' An unset server comes back as an empty string, not Nothing.
            Return ReadSingleValue("SmtpServer", REG_SETTINGS_PATH_USER)
        End Get
        Set(value As String)
            ' The value is stored as REG_SZ. Passing Nothing makes RegistryKey.SetValue throw
            ' ArgumentNullException, which surfaces as an ApplicationException.
            SaveSingleValue("SmtpServer", value)
        End Set
    End Property

    Public Shared Property SmtpFromAddress As String
        Get
            Return ReadSingleValue("SmtpFromAddress", REG_SETTINGS_PATH_USER)
        End Get
        Set(value As String)
            SaveSingleValue("SmtpFromAddress", value)
        End Set
    End Property

    Public Shared Property SmtpToAddress As String
        Get
            Return ReadSingleValue("SmtpToAddress", REG_SETTINGS_PATH_USER)
        End Get
        Set(value As String)
            SaveSingleValue("SmtpToAddress", value)
        End Set
    End Property

    Public Shared Property SmtpUser As String
        Get
            Return ReadSingleValue("SmtpUser", REG_SETTINGS_PATH_USER)
        End Get
        Set(value As String)
            SaveSingleValue("SmtpUser", value)
        End Set
    End Property

    Public Shared Property SmtpPass As String
        Get
            ' SmtpPass and SmtpPassEnc are separate value names, and nothing in this class
            ' converts between them.
            Return ReadSingleValue("SmtpPass", REG_SETTINGS_PATH_USER)
        End Get
        Set(value As String)
            SaveSingleValue("SmtpPass", value)
        End Set
    End Property

    Public Shared Property SmtpPassEnc As String
        Get
            Return ReadSingleValue("SmtpPassEnc", REG_SETTINGS_PATH_USER)
        End Get
        Set(value As String)
            SaveSingleValue("SmtpPassEnc", value)
        End Set
    End Property

    ''' <summary>
    ''' List of folders previously accessed by the user - used to populate recent locations.
    ''' </summary>
    Public Shared Property TargetDirectories As List(Of String)
        Get
            ' Items come back in the order GetValueNames yields them. A missing subkey gives an
            ' empty list rather than Nothing.
            Return ReadMultiValue(REG_SETTINGS_PATH_USER & "\TargetDirectories\List")
        End Get
        Set(value As List(Of String))
            ' This replaces the whole list: every existing value under the subkey is deleted
            ' before Item1 to ItemN are written, so a shorter list leaves no stale entries.
            SaveMultiValue(REG_SETTINGS_PATH_USER & "\TargetDirectories\List", value)
        End Set
    End Property

    Public Shared Property RememberedUsernames As List(Of String)
        Get
            Return ReadMultiValue(REG_SETTINGS_PATH_USER & "\RememberedUsernames\List")
        End Get
        Set(value As List(Of String))
            SaveMultiValue(REG_SETTINGS_PATH_USER & "\RememberedUsernames\List", value)
        End Set
    End Property

    ''' <summary>
    ''' Raw value for visible columns selected in settings panel. Retained for backwards reference. Not used in latest version.
    ''' </summary>
    Public Shared Property LegacyVisibleColumns As List(Of String)
        Get
            ' This list uses a different subkey from VisibleColumns, so writing either list never
            ' clears the other.
            Return ReadMultiValue(REG_SETTINGS_PATH_USER & "\VisibleColumns\List")
        End Get
        Set(value As List(Of String))
            SaveMultiValue(REG_SETTINGS_PATH_USER & "\VisibleColumns\List", value)
        End Set
    End Property

    ''' <summary>
    ''' List of visible columns as enumerated values. Saved as integers, converted back to enumerated values when read.
    ''' </summary>
    Public Shared Property VisibleColumns As List(Of PermissionsColumnType)
        Get
            'uses '\VisibleColumnTypes\' to allow for migration of VisibleColumns since they are not directly
            'compatible with the previous string-based method:
            Dim _strList As List(Of String) = ReadMultiValue(REG_SETTINGS_PATH_USER & "\VisibleColumnTypes\List")
            ' Each stored string is parsed with CInt and cast to the enum, so "11" becomes Owner.
            ' The cast does not check membership: "99" yields an undefined value that AllColumns
            ' has no entry for, and non-numeric text throws.
            Return _strList.Select(Function(x) CType(CInt(x), PermissionsColumnType)).ToList
        End Get
        Set(value As List(Of PermissionsColumnType))
            ' Each member is stored as its number in text, so AllowOrDeny becomes "10". Unlike
            ' SaveMultiValue, this setter needs a non-null list, because Select is called on value
            ' directly.
            Dim _strList As List(Of String) = value.Select(Function(x) CInt(x).ToString).ToList
            SaveMultiValue(REG_SETTINGS_PATH_USER & "\VisibleColumnTypes\List", _strList)
        End Set
    End Property

#End Region

#Region "--- Registry read/write functions ---"

    ''' <summary>
    ''' Text settings are stored as REG_SZ.
    ''' </summary>
    Private Shared Sub SaveSingleValue(ValueName As String, Value As String)
        WriteSingleRegistryValue(ValueName, Value, RegistryValueKind.String)
    End Sub

    ''' <summary>
    ''' Integer settings, including every Boolean flag as 0 or 1, are stored as REG_DWORD.
    ''' </summary>
    Private Shared Sub SaveSingleValue(ValueName As String, Value As Integer)
        WriteSingleRegistryValue(ValueName, Value, RegistryValueKind.DWord)
    End Sub

    Private Shared Sub WriteSingleRegistryValue(ValueName As String, Value As Object, RegType As RegistryValueKind)
        ' An empty subkey name puts values directly in REG_SETTINGS_PATH_USER, the same key every
        ' single-value getter reads.
        WriteSingleRegistryValue(ValueName, Value, RegType, String.Empty)
    End Sub

    Private Shared Sub WriteSingleRegistryValue(ValueName As String, Value As Object, RegType As RegistryValueKind, SubKeyName As String)

        Dim _Key As RegistryKey = Nothing
        Dim _RootKey As RegistryKey = Nothing

        Try
            'create or open the sub-key:
            _RootKey = Registry.CurrentUser
            ' CreateSubKey opens the key for writing and creates any missing part of the path, so
            ' the first save on a fresh profile needs no setup.
            _Key = _RootKey.CreateSubKey(REG_SETTINGS_PATH_USER & SubKeyName)

            'write to the registry:
            _Key.SetValue(ValueName, Value, RegType)

        Catch ex As Exception
            ' Any failure, such as a Nothing value or denied access, is rethrown as
            ' ApplicationException with only the original message text.
            Throw New ApplicationException("Error writing to registry: " & ex.Message)

        Finally
            If _Key IsNot Nothing Then
                _Key.Close()
            End If
            If _RootKey IsNot Nothing Then
                _RootKey.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Rewrites one list subkey: it deletes all values there, then writes each ValueList entry as
    ''' REG_SZ under a numbered name.
    ''' </summary>
    Private Shared Sub SaveMultiValue(RegistryPath As String, ValueList As List(Of String))

        Dim _Key As RegistryKey = Nothing
        Dim _RootKey As RegistryKey = Nothing

        Try
            _RootKey = Registry.CurrentUser
            _Key = _RootKey.CreateSubKey(RegistryPath)

            'clear all keys in target path
            For Each _valueName In _Key.GetValueNames
                ' Deleting inside the loop is fine, because GetValueNames returns an array
                ' snapshot taken before the loop starts.
                _Key.DeleteValue(_valueName)
            Next

            'recreate key names based on values in list:
            If ValueList IsNot Nothing Then
                For _ValueIndex As Integer = 0 To ValueList.Count - 1
                    ' The & operator binds more loosely than +, so index 0 gives the name "Item1"
                    ' and index 2 gives "Item3". A Nothing ValueList leaves the subkey present but
                    ' empty.
                    _Key.SetValue("Item" & _ValueIndex + 1, ValueList(_ValueIndex), RegistryValueKind.String)
                Next
            End If

        Catch ex As Exception
            Throw New ApplicationException("Error writing to registry: " & ex.Message)

        Finally
            If _Key IsNot Nothing Then
                _Key.Close()
            End If
            If _RootKey IsNot Nothing Then
                _RootKey.Close()
            End If
        End Try

    End Sub

    Private Shared Function ReadSingleValue(ValueName As String, RegistryPath As String) As String
        Dim _Key As RegistryKey = Nothing
        Dim _RootKey As RegistryKey = Nothing
        Try
            _RootKey = Registry.CurrentUser
            ' OpenSubKey opens the key read-only and returns Nothing when the path is absent,
            ' rather than creating it.
            _Key = _RootKey.OpenSubKey(RegistryPath)

            ' Contains compares names case-sensitively, so a value is found only under the exact
            ' case it was stored with. Either kind of miss returns an empty string, which the
            ' getters treat as unset.
            If _Key Is Nothing OrElse Not _Key.GetValueNames.Contains(ValueName) Then
                Return String.Empty
            Else
                ' CStr turns a DWORD into its decimal text, so flags reach the getters as "0" or
                ' "1".
                Return CStr(_Key.GetValue(ValueName, String.Empty))
            End If

        Catch ex As Exception
            Throw New ApplicationException("Error reading " & ValueName & " setting from registry: " & ex.Message)

        Finally

            If _Key IsNot Nothing Then
                _Key.Close()
            End If

            If _RootKey IsNot Nothing Then
                _RootKey.Close()
            End If
        End Try
    End Function

    Private Shared Function ReadMultiValue(RegistryPath As String) As List(Of String)
        Dim _Key As RegistryKey = Nothing
        Dim _RootKey As RegistryKey = Nothing
        Try
            _RootKey = Registry.CurrentUser
            _Key = _RootKey.OpenSubKey(RegistryPath)

            'retrieve strings as a list of strings
            Dim _result As New List(Of String)
            If _Key IsNot Nothing Then
                ' Every value under the subkey is read whatever its name, so a value added by hand
                ' also appears in the list. Order follows GetValueNames, not the Item numbers.
                For Each _valName In _Key.GetValueNames
                    _result.Add(CStr(_Key.GetValue(_valName)))
                Next
            End If

            Return _result

        Catch ex As Exception
            ' Read failures are wrapped with the path in the message, and the original exception
            ' is not attached.
            Throw New ApplicationException("Error reading from " & RegistryPath & " : " & ex.Message)

        Finally
            If _Key IsNot Nothing Then
                _Key.Close()
            End If

            If _RootKey IsNot Nothing Then
                _RootKey.Close()
            End If
        End Try
    End Function

#End Region

End Class
