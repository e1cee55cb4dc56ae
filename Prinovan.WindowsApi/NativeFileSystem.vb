Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Prinovan.WindowsApi.ApiDefinitions

''' <summary>
''' Shared wrappers over Win32 shell, networking and security calls. Failures come back as
''' Win32Exception when the API reports a Win32 error, and as ApplicationException for NetApi
''' status codes.
''' </summary>
Public Class NativeFileSystem

#Region "Properties dialogue"

    ''' <summary>
    ''' Show the properties dialogue of a file or a folder using the native Windows properties dialogue box
    ''' </summary>
    ''' <param name="Path">The path to the file or folder to show the properties for</param>
    ''' <remarks>The properties dialogue will always show the general tab (first tab), it is not possible to show other tabs using an API call.</remarks>
    Public Shared Sub ShowExplorerProperties(ByVal Path As String)
        Dim Info As New SHELLEXECUTEINFO
        ' cbSize must be filled in before the call, because ShellExecuteEx checks it against
        ' the structure layout it expects.
        Info.cbSize = Runtime.InteropServices.Marshal.SizeOf(Info)
        Info.lpVerb = "properties"
        Info.lpFile = Path
        Info.nShow = SW_SHOW
        ' SEE_MASK_INVOKEIDLIST has the "properties" verb resolved through the shell's item
        ' handlers, which opens the dialogue rather than launching the file.
        Info.fMask = SEE_MASK_INVOKEIDLIST
        If ShellExecuteEx(Info) = False Then
            ' Must have failed showing the Properties dialog
            Throw New Win32Exception()
        End If
    End Sub

#End Region

#Region "Drive letters"

    ''' <summary>
    ''' Assign a temporary drive letter to a local path
    ''' </summary>
    ''' <param name="DriveLetter">The drive letter to assign, e.g. K</param>
    ''' <param name="Path">The path to assign to the drive letter, can be any path e.g. C:\some\path or a share - \\some\share</param>
    ''' <remarks>Assigned drive letter(s) are unique per user and the data entry is removed automatically when the user logs out from Windows. 
    ''' This function performs the same function as SUBST command entered at the command prompt but is implemented as a native API call</remarks>
    Public Shared Sub AssignDriveLetterToPath(ByVal DriveLetter As Char, ByVal Path As String)
        ' A flag value of zero asks DefineDosDevice to add a new definition for the device
        ' name built below, e.g. "K:".
        Dim DefineFlags As UInt32 = 0
        If DefineDosDevice(DefineFlags, DriveLetter & ":", Path) = False Then
            Throw New Win32Exception
        End If
    End Sub

    ''' <summary>
    ''' Removes an assigned drive letter
    ''' </summary>
    ''' <param name="DriveLetter">The drive letter to remove, e.g. K, P, etc.</param>
    ''' <param name="Path">The path assigned to the drive letter, e.g. C:\some\path or \\some\share</param>
    ''' <remarks>This is equivalent to the SUBST /d command. A drive letter assigned with SUBST that is not in the registry will be lost again when the
    ''' user logs off. Drive letters in the registry will be restored at logon.</remarks>
    Public Shared Sub RemoveAssignedDriveLetter(ByVal DriveLetter As Char, ByVal Path As String)
        If DefineDosDevice(6UI, DriveLetter & ":", Path) = False Then
            Throw New Win32Exception
        End If
    End Sub

#End Region

#Region "Share management"

    ''' <summary>
    ''' Returns a list of shared folders on the local machine
    ''' </summary>
    ''' <returns>Returns a list of shared folders</returns>
    ''' <remarks>The name returned is the name assigned to the share</remarks>
    Public Shared Function GetSharedFolders() As List(Of SharedFolderInfo)
        ' A null server name makes NetShareEnum enumerate the local computer.
        Return GetSharedFolders(Nothing)
    End Function

    ''' <summary>
    ''' Returns a list of shared folders
    ''' </summary>
    ''' <returns>Returns a list of shared folders</returns>
    ''' <remarks>The name returned is the name assigned to the share</remarks>
    Public Shared Function GetSharedFolders(ByVal Server As String) As List(Of SharedFolderInfo)
        Dim dwLevel As Integer = 1
        Dim shBuf As IntPtr = IntPtr.Zero
        Dim dwEntriesRead As Integer, dwTotalEntries As Integer
        Dim shiBuff As ApiDefinitions.SHARE_INFO_1
        Dim res As ApiDefinitions.NET_API_STATUS
        Dim lShares As New List(Of SharedFolderInfo)()

        Try
            ' A preferred maximum length of -1 asks for every entry in one buffer allocated by
            ' NetShareEnum. dwTotalEntries is not used afterwards.
            res = NetShareEnum(Server, dwLevel, shBuf, -1, dwEntriesRead, dwTotalEntries, New IntPtr(0))

            ' Any non-zero status ends the call without returning a list.
            If res <> NET_API_STATUS.NERR_SUCCESS Then
                Throw New ApplicationException("NetShareEnum failed with error code " & res)
            End If

            If dwEntriesRead > 0 Then
                ' lLen is the stride between consecutive entries in the returned array, and it
                ' is never less than 12 bytes.
                Dim lLen = Math.Max(12, Marshal.SizeOf(GetType(ApiDefinitions.SHARE_INFO_1)))
                Dim lBase = shBuf.ToInt64()

                For i = 0 To dwEntriesRead - 1
                    shiBuff = CType(Marshal.PtrToStructure(New IntPtr(lBase), GetType(ApiDefinitions.SHARE_INFO_1)), ApiDefinitions.SHARE_INFO_1)

                    ' Only disk shares (hidden ones such as C$ included) are returned, but lBase
                    ' still advances past every entry. STYPE_DISKTREE is 0, so the type bits are
                    ' compared, not tested with And.
                    If (shiBuff.shi1_type And ShareType.STYPE_MASK) = ShareType.STYPE_DISKTREE Then
                        lShares.Add(New SharedFolderInfo(shiBuff.shi1_netname, shiBuff.shi1_remark))
                    End If

                    lBase += lLen
                Next
            End If

            Return lShares
        Finally
            ' The buffer belongs to NetShareEnum and must go back through NetApiBufferFree,
            ' including when the status check throws.
            If shBuf <> IntPtr.Zero Then
                NetApiBufferFree(shBuf)
            End If
        End Try
    End Function

#Region "Recycle Bin"

    ''' <summary>
    ''' Empties the Recycle Bin
    ''' </summary>
    ''' <param name="RequireConfirmation">True to show the confirmation dialogue</param>
    ''' <param name="ShowProgress">True to display the progress dialogue</param>
    ''' <param name="PlaySound">True to play the recycling sounds</param>
    Public Shared Sub EmptyRecycleBin(ByVal RequireConfirmation As Boolean, ByVal ShowProgress As Boolean, ByVal PlaySound As Boolean)
        ' Each option set to False adds its SHERB_NO* flag. With all three True the flags stay
        ' 0 and the shell's default behaviour applies.
        Dim uiFlags As UInt32 = 0

        If Not RequireConfirmation Then
            uiFlags = uiFlags Or RECYCLEBIN_FLAGS.SHERB_NOCONFIRMATION
        End If

        If Not ShowProgress Then
            uiFlags = uiFlags Or RECYCLEBIN_FLAGS.SHERB_NOPROGRESSUI
        End If

        If Not PlaySound Then
            uiFlags = uiFlags Or RECYCLEBIN_FLAGS.SHERB_NOSOUND
        End If

        ' There is no owner window, and a null root path makes the call cover the bins on all
        ' drives.
        SHEmptyRecycleBin(IntPtr.Zero, Nothing, uiFlags)
    End Sub

    ''' <summary>
    ''' Get the count of elements in the Recycle Bin, per drive or all drives
    ''' </summary>
    ''' <param name="DriveLetter">The drive letter to check the Recycle Bin on</param>
    ''' <returns>Returns the number of items in the Recycle Bin for the calling user</returns>
    Public Shared Function GetRecycleBinItemCount(ByVal DriveLetter As Char) As UInt64
        Return QueryRecycleBin(DriveLetter).i64NumItems
    End Function

    ''' <summary>
    ''' Gets the size of the Recycle Bin in bytes, per drive or all drives
    ''' </summary>
    ''' <param name="DriveLetter">The drive letter to check the Recycle Bin on</param>
    ''' <returns>Returns the size of all Recycle Bins in bytes</returns>
    Public Shared Function GetRecycleBinSize(ByVal DriveLetter As Char) As UInt64
        Return QueryRecycleBin(DriveLetter).i64Size
    End Function

    ''' <summary>
    ''' Queries Recycle Bin and stores information in a SHQUERYRBINFO structure
    ''' </summary>
    ''' <param name="DriveLetter">The drive letter to query the Recycle Bin info of</param>
    ''' <returns>Returns a SHQEURYRBINFO structure containing the size in bytes and number of items in the Recycle Bin</returns>
    ''' <remarks>Not for public consumption</remarks>
    Private Shared Function QueryRecycleBin(ByVal DriveLetter As Char) As SHQUERYRBINFO
        ' The root is built from the letter, e.g. "C:\". cbSize must be set before
        ' SHQueryRecycleBin reads the structure.
        Dim SHQryRBInfo As New SHQUERYRBINFO
        SHQryRBInfo.cbSize = Runtime.InteropServices.Marshal.SizeOf(SHQryRBInfo)
        ' A failed query, such as for a drive that does not exist, throws rather than reading as
        ' an empty bin.
        Marshal.ThrowExceptionForHR(SHQueryRecycleBin(DriveLetter & ":\", SHQryRBInfo))
        Return SHQryRBInfo
    End Function

#End Region

    ''' <summary>
    ''' Force True closes the connection even when files are open on it. False makes the call
    ''' return an error code instead, which is thrown.
    ''' </summary>
    Public Shared Sub RemoveNetworkDrive(ByVal DriveLetter As Char, ByVal Force As Boolean)
        ' Attempt to disconnect from the remote share
        Dim WNetRes As UInt32 = WNetCancelConnection(DriveLetter & ":", CONNECT_UPDATE_PROFILE, Force)
        If WNetRes <> WinError.NO_ERROR Then
            ' Failed to disconnect from the drive
            Throw New Win32Exception(CInt(WNetRes))
        End If
    End Sub

    ''' <summary>
    ''' This always forces cancellation of the connection to the UNC path itself, which drops
    ''' the session holding the credentials set by SetCredentialsForUncPath.
    ''' </summary>
    Public Shared Sub ForgetCredentialsForUncPath(ByVal UncPath As String)
        ' Attempt to disconnect from the remote share
        Dim WNetRes As UInt32 = WNetCancelConnection(UncPath, CONNECT_UPDATE_PROFILE, True)
        If WNetRes <> WinError.NO_ERROR Then
            ' Failed to disconnect from the drive
            Throw New Win32Exception(CInt(WNetRes))
        End If
    End Sub

    Public Shared Sub MapNetworkDrive(ByVal UncPath As String, ByVal DriveLetter As Char, ByVal Persistent As Boolean, Optional ByVal ConnectionUsername As String = Nothing, Optional ByVal ConnectionPassword As String = Nothing)
        If String.IsNullOrEmpty(UncPath) Then
            Throw New ArgumentException("No UNC path specified", "UncPath")
        End If

        ' WNetAddConnection2 takes the password before the user name. Passing Nothing for
        ' either uses the calling user's default credentials.
        Dim NetRsrc As New NETRESOURCE
        NetRsrc.dwType = RESOURCETYPE_DISK
        NetRsrc.lpLocalName = DriveLetter & ":"
        NetRsrc.lpRemoteName = UncPath
        ' Nothing converts to 0 here, so a non-persistent mapping passes no flags.
        Dim ConnectFlags As UInt32 = Nothing
        ' CONNECT_UPDATE_PROFILE records the mapping in the user profile so it is restored at
        ' the next logon.
        If Persistent Then ConnectFlags = CONNECT_UPDATE_PROFILE

        ' Attempt to connect to the remote share
        Dim WNetRes As UInt32 = WNetAddConnection2(NetRsrc, ConnectionPassword, ConnectionUsername, ConnectFlags)
        If WNetRes <> WinError.NO_ERROR Then
            ' Failed to connect to the drive
            Throw New Win32Exception(CInt(WNetRes))
        End If
    End Sub

    Public Shared Sub SetCredentialsForUncPath(ByVal UncPath As String, ByVal ConnectionUsername As String, ByVal ConnectionPassword As String)
        If String.IsNullOrEmpty(UncPath) Then
            Throw New ArgumentException("No UNC path specified", "UncPath")
        End If

        Dim NetRsrc As New NETRESOURCE
        NetRsrc.dwType = RESOURCETYPE_DISK
        ' With no lpLocalName, this makes a connection without a drive letter. Later access to
        ' UncPath in this logon session reuses these credentials.
        NetRsrc.lpRemoteName = UncPath
        Dim ConnectFlags As UInt32 = Nothing

        ' Attempt to connect to the remote share
        Dim WNetRes As UInt32 = WNetAddConnection2(NetRsrc, ConnectionPassword, ConnectionUsername, ConnectFlags)
        If WNetRes <> WinError.NO_ERROR Then
            ' Failed to connect to the drive
            Throw New Win32Exception(CInt(WNetRes))
        End If
    End Sub

    Public Shared Function GetUncPathFromNetworkDrive(ByVal DriveLetter As Char) As String
        ' The length passed is the buffer capacity in characters. If the call writes nothing,
        ' an empty string is returned.
        Dim ConnectName As New Text.StringBuilder(255)
        WNetGetConnection(DriveLetter & ":", ConnectName, ConnectName.Capacity)
        Return ConnectName.ToString()
    End Function

    Public Shared Function GetFreeSpaceOnRemoteDisk(ByVal Path As String) As UInt64
        If String.IsNullOrEmpty(Path) Then
            Throw New ArgumentException("Path cannot be empty", "Path")
        End If

        ' Append a trailing backslash if the path doesn't end with one
        If Not Path.EndsWith("\") Then Path &= "\"

        ' The backslash added above is needed because GetDiskFreeSpaceEx wants a UNC path to
        ' name the share root with a trailing backslash, e.g. \\server\share\.
        Dim FreeBytesAvailable As UInt64 = 0, TotalNumberOfBytes As UInt64 = 0, TotalNumberOfBytesFree As UInt64 = 0
        ' The result is megabytes of TotalNumberOfBytesFree, which is free space on the whole
        ' volume, not FreeBytesAvailable for this caller. For example, 5,368,709,120 / 1024 /
        ' 1024 = 5120. CULng rounds the Double quotient to a whole number.
        If GetDiskFreeSpaceEx(Path, FreeBytesAvailable, TotalNumberOfBytes, TotalNumberOfBytesFree) Then
            ' Success
            Return CULng(TotalNumberOfBytesFree / 1024 / 1024)
        Else
            Throw New Win32Exception()
        End If
    End Function

    Public Shared Sub ShareExistingFolder(ByVal LocalPath As String, ByVal ShareName As String, ByVal Sharecomment As String)
        ' An empty computer name makes NetShareAdd act on the local computer.
        ShareExistingFolder(LocalPath, ShareName, Sharecomment, String.Empty)
    End Sub

    Public Shared Sub ShareExistingFolder(ByVal LocalPath As String, ByVal ShareName As String, ByVal Sharecomment As String, ByVal ComputerName As String)
        ' Setup the share information structure        
        Dim udtShareinfo As New SHARE_INFO_2
        udtShareinfo.shi2_netname = ShareName
        udtShareinfo.shi2_type = ShareType.STYPE_DISKTREE
        udtShareinfo.shi2_remark = Sharecomment
        udtShareinfo.shi2_permissions = 0
        ' -1 places no limit on concurrent connections to the share.
        udtShareinfo.shi2_max_uses = -1
        udtShareinfo.shi2_current_uses = 0
        udtShareinfo.shi2_path = LocalPath
        udtShareinfo.shi2_passwd = Nothing

        Dim parm_err As UInt32 = 0
        ' parm_err is only meaningful when a member of the structure is rejected. The message
        ' below reports just the status.
        Dim Ret As NET_API_STATUS = NetShareAdd(ComputerName, 2, udtShareinfo, parm_err)

        ' Check the return value of the API call for possible errors
        If Ret <> NET_API_STATUS.NERR_SUCCESS Then
            Throw New ApplicationException("Unable to share folder " & LocalPath & ". The following error was reported: " & Ret.ToString)
        End If
    End Sub

    Public Shared Sub ShareExistingFolder(ByVal LocalPath As String, ByVal ShareName As String, ByVal ShareComment As String, ByVal SharePermissions As List(Of SharePermissionEntry))
        ' An empty computer name targets the local computer, as in the level 2 overload.
        ShareExistingFolder(LocalPath, ShareName, ShareComment, SharePermissions, String.Empty)
    End Sub

    Public Shared Sub ShareExistingFolder(ByVal LocalPath As String, ByVal ShareName As String, ByVal ShareComment As String, ByVal SharePermissions As List(Of SharePermissionEntry), ByVal ComputerName As String)
        Dim dwRes As UInt32
        Dim pSecurityDescriptor As IntPtr
        Dim NewAcl As IntPtr
        Dim Name As String, ExplicitAccessError As UInt32

        ' Arguments are checked before any ACL or memory is allocated, so nothing needs
        ' releasing when they fail.
        If String.IsNullOrEmpty(ShareName) OrElse _
            String.IsNullOrEmpty(LocalPath) OrElse _
            SharePermissions Is Nothing OrElse _
            SharePermissions.Count = 0 Then
            Throw New ArgumentException("Invalid argument specified - ShareName, LocalPath and SharePermissions arguments must not be empty")
        End If

        ' There is one explicit access entry per permission, in list order.
        Dim ea(SharePermissions.Count - 1) As EXPLICIT_ACCESS

        ' Setup the explicit access structure for each account in the ACL
        For idx As Integer = 0 To ea.Length - 1
            Name = String.Empty
            ' The trustee name is "DOMAIN\account", or the bare account when DomainName is
            ' empty, e.g. "LAB\Operators".
            If String.IsNullOrEmpty(SharePermissions(idx).DomainName) = False Then Name &= SharePermissions(idx).DomainName & "\"
            Name &= SharePermissions(idx).UserOrGroupName

            Dim udtTrustee As New TRUSTEE
            udtTrustee.MultipleTrusteeOperation = MULTIPLE_TRUSTEE_OPERATION.NO_MULTIPLE_TRUSTEE
            udtTrustee.pMultipleTrustee = Nothing
            udtTrustee.TrusteeForm = TRUSTEE_FORM.TRUSTEE_IS_NAME
            udtTrustee.ptstrName = Name
            udtTrustee.TrusteeType = TRUSTEE_TYPE.TRUSTEE_IS_UNKNOWN

            With ea(idx)
                ' AllowOrDeny True grants the permission and False denies it.
                If SharePermissions(idx).AllowOrDeny Then
                    .grfAccessMode = ACCESS_MODE.GRANT_ACCESS
                Else
                    .grfAccessMode = ACCESS_MODE.DENY_ACCESS
                End If

                ' A Permission outside the three members matches no branch and leaves the mask
                ' at 0. This includes the default 0 of a new SharePermissionEntry.
                If SharePermissions(idx).Permission = SharePermission.Read Then
                    .grfAccessPermissions = &HA0020000UI
                ElseIf SharePermissions(idx).Permission = SharePermission.FullControl Then
                    .grfAccessPermissions = AccessMask.GENERIC_ALL
                ElseIf SharePermissions(idx).Permission = SharePermission.Change Then
                    .grfAccessPermissions = &H1301BFUI
                End If

                .grfInheritance = InheritanceFlags.NO_INHERITANCE
                .Trustee = udtTrustee
            End With

            ' NewAcl is passed as both the old ACL and the output, so each call merges one
            ' more entry into the ACL built so far. On the first pass it is IntPtr.Zero, so a
            ' new ACL is started.
            ExplicitAccessError = SetEntriesInAcl(1, ea(idx), NewAcl, NewAcl)
            ' Check for the most common error i.e. the SID cannot be mapped
            If ExplicitAccessError = 1332 Then
                Throw New ApplicationException("The account " & Name & " could not be mapped to a security identifier (SID). Check that the account name is correct and that the domain where the account is held is contactable. The share has not been created")
            ElseIf ExplicitAccessError <> WinError.NO_ERROR Then
                Throw New ApplicationException("The account " & Name & " could not be added to the ACL as the follow error was encountered: " & ExplicitAccessError & ". The share has not been created")
            End If

        Next idx

        ' Initialize an empty security descriptor
        Dim sd As New SECURITY_DESCRIPTOR
        sd.Revision = SECURITY_DESCRIPTOR_REVISION

        ' Initialize the security descriptor
        dwRes = InitializeSecurityDescriptor(sd, SECURITY_DESCRIPTOR_REVISION)
        If dwRes = 0 Then
            Throw New ApplicationException("An error was encountered during the call to the InitializeSecurityDescriptor API. The share has not been created.You may be able to get more information on the error by checking the Err.LastDllError property")
        End If

        ' Set the discretionary access control list in the security descriptor
        dwRes = SetSecurityDescriptorDacl(sd, True, NewAcl, False)
        ' The descriptor only points at NewAcl, so that ACL must stay allocated until
        ' NetShareAdd has returned.
        If dwRes = 0 Then
            Throw New ApplicationException("An error was encountered during the call to the SetSecurityDescriptorDacl API. The share has not been created.You may be able to get more information on the error by checking the Err.LastDllError property")
        End If

        ' Check that the security descriptor is valid
        If IsValidSecurityDescriptor(sd) = 0 Then
            Throw New ApplicationException("No errors were reported from previous API calls but the security descriptor is not valid. The share has not been created.")
        End If

        ' Copy the security descriptor to unmanaged memory
        pSecurityDescriptor = Marshal.AllocCoTaskMem(Marshal.SizeOf(sd))
        Try
            ' fDeleteOld is False because the block was just allocated and holds nothing to
            ' release.
            Marshal.StructureToPtr(sd, pSecurityDescriptor, False)

            ' Setup the share information structure        
            Dim udtShareinfo As New SHARE_INFO_502
            udtShareinfo.shi502_netname = ShareName
            udtShareinfo.shi502_type = ShareType.STYPE_DISKTREE
            udtShareinfo.shi502_remark = ShareComment
            udtShareinfo.shi502_permissions = 0
            udtShareinfo.shi502_max_uses = -1
            udtShareinfo.shi502_current_uses = 0
            udtShareinfo.shi502_path = LocalPath
            udtShareinfo.shi502_passwd = Nothing
            udtShareinfo.shi502_reserved = 0
            ' This pointer must stay valid until NetShareAdd returns, which is why the block
            ' is freed only in the Finally after the call.
            udtShareinfo.shi502_security_descriptor = pSecurityDescriptor

            Dim parm_err As New Integer
            ' Level 502 is the share level that carries a security descriptor, so
            ' SharePermissions apply to the new share.
            Dim Ret As NET_API_STATUS = NetShareAdd(ComputerName, 502, udtShareinfo, parm_err)

            ' Check the return value of the API call for possible errors
            If Ret <> NET_API_STATUS.NERR_SUCCESS Then
                Throw New ApplicationException("Unable to share folder " & LocalPath & ". The following error was reported: " & Ret.ToString)
            End If
        Finally
            Marshal.FreeCoTaskMem(pSecurityDescriptor)
        End Try
    End Sub

#End Region

#Region "Supporting classes"

    ''' <summary>
    ''' Holds the name and remark of one share as read from NetShareEnum.
    ''' </summary>
    Public Class SharedFolderInfo

        Public Property Name As String
        Public Property Description As String

        Public Sub New()

        End Sub

        Public Sub New(ByVal ShareName As String, ByVal ShareDescription As String)
            Name = ShareName
            Description = ShareDescription
        End Sub

    End Class

    ''' <summary>
    ''' Describes one trustee for ShareExistingFolder. The names default to empty rather than
    ''' Nothing, and AllowOrDeny defaults to True, which grants.
    ''' </summary>
    Public Class SharePermissionEntry
        Public Property DomainName As String = String.Empty
        Public Property UserOrGroupName As String = String.Empty
        Public Property Permission As SharePermission
        Public Property AllowOrDeny As Boolean = True

        Public Sub New()

        End Sub

        Public Sub New(ByVal Domain As String, ByVal AccountName As String, ByVal DesiredPermission As SharePermission, ByVal AlloworDenyPermission As Boolean)
            DomainName = Domain
            UserOrGroupName = AccountName
            Permission = DesiredPermission
            AllowOrDeny = AlloworDenyPermission
        End Sub

    End Class

    ''' <summary>
    ''' No member has the value 0, so an unset Permission matches none of these.
    ''' </summary>
    Public Enum SharePermission
        Read = 1
        FullControl = 2
        Change = 3
    End Enum

#End Region

End Class
