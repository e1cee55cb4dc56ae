Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' P/Invoke declarations, structures, enums and constants used by the wrapper classes.
''' Calls whose callers throw New Win32Exception() set SetLastError.
''' </summary>
Public Module ApiDefinitions

#Region "Shell and kernel"

    ''' <summary>
    ''' SW_SHOW goes in SHELLEXECUTEINFO.nShow. SEE_MASK_INVOKEIDLIST goes in fMask and lets
    ''' ShellExecuteEx run verbs that come from a context menu handler, such as "properties".
    ''' </summary>
    Public Const SW_SHOW As Integer = 5
    Public Const SEE_MASK_INVOKEIDLIST As UInteger = &HC

    ''' <summary>
    ''' Field order and types must match the native SHELLEXECUTEINFOW, because Sequential layout
    ''' marshals fields in declaration order. CharSet.Unicode turns the String fields into wide
    ''' strings for the W entry point.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure SHELLEXECUTEINFO
        ''' <summary>
        ''' The caller must set cbSize to Marshal.SizeOf of this structure before the call.
        ''' </summary>
        Public cbSize As Integer
        Public fMask As UInteger
        Public hwnd As IntPtr
        Public lpVerb As String
        Public lpFile As String
        Public lpParameters As String
        Public lpDirectory As String
        Public nShow As Integer
        Public hInstApp As IntPtr
        Public lpIDList As IntPtr
        Public lpClass As String
        Public hkeyClass As IntPtr
        Public dwHotKey As UInteger
        Public hIcon As IntPtr
        ''' <summary>
        ''' hProcess is filled only when fMask includes SEE_MASK_NOCLOSEPROCESS. With
        ''' SEE_MASK_INVOKEIDLIST alone it stays zero.
        ''' </summary>
        Public hProcess As IntPtr
    End Structure

    ''' <summary>
    ''' ByRef passes a pointer, so the native call can write hInstApp and hProcess back.
    ''' SetLastError lets New Win32Exception() read the failure code after a False return.
    ''' </summary>
    <DllImport("shell32.dll", EntryPoint:="ShellExecuteExW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Function ShellExecuteEx(ByRef lpExecInfo As SHELLEXECUTEINFO) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="DefineDosDeviceW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Function DefineDosDevice(ByVal dwFlags As UInt32, ByVal lpDeviceName As String, ByVal lpTargetPath As String) As Boolean
    End Function

    ''' <summary>
    ''' The three ByRef counts are in bytes. lpFreeBytesAvailable respects the calling user's quota,
    ''' while lpTotalNumberOfFreeBytes covers the whole volume.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetDiskFreeSpaceExW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Function GetDiskFreeSpaceEx(ByVal lpDirectoryName As String, ByRef lpFreeBytesAvailable As UInt64, ByRef lpTotalNumberOfBytes As UInt64, ByRef lpTotalNumberOfFreeBytes As UInt64) As Boolean
    End Function

    ''' <summary>
    ''' The caller sets cbSize to the structure size before calling SHQueryRecycleBin.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure SHQUERYRBINFO
        Public cbSize As Integer
        Public i64Size As UInt64
        Public i64NumItems As UInt64
    End Structure

    ''' <summary>
    ''' Flags lets the values be combined: 1 Or 2 Or 4 = 7 empties with no confirmation, progress
    ''' window or sound.
    ''' </summary>
    <Flags>
    Public Enum RECYCLEBIN_FLAGS As UInteger
        SHERB_NOCONFIRMATION = 1
        SHERB_NOPROGRESSUI = 2
        SHERB_NOSOUND = 4
    End Enum

    ''' <summary>
    ''' Returns an HRESULT, 0 on success, instead of setting the last error. A Nothing root path
    ''' sums the recycle bins on all drives.
    ''' </summary>
    <DllImport("shell32.dll", EntryPoint:="SHQueryRecycleBinW", CharSet:=CharSet.Unicode)>
    Public Function SHQueryRecycleBin(ByVal pszRootPath As String, ByRef pSHQueryRBInfo As SHQUERYRBINFO) As Integer
    End Function

    ''' <summary>
    ''' Also returns an HRESULT. dwFlags takes RECYCLEBIN_FLAGS values, and a Nothing root empties
    ''' every drive's bin.
    ''' </summary>
    <DllImport("shell32.dll", EntryPoint:="SHEmptyRecycleBinW", CharSet:=CharSet.Unicode)>
    Public Function SHEmptyRecycleBin(ByVal hwnd As IntPtr, ByVal pszRootPath As String, ByVal dwFlags As UInt32) As Integer
    End Function

    ''' <summary>
    ''' Returns the number of icons extracted. Because the handles are ByRef IntPtr, it can receive
    ''' at most one large and one small icon, which fits nIcons = 1.
    ''' </summary>
    <DllImport("shell32.dll", EntryPoint:="ExtractIconExW", CharSet:=CharSet.Unicode)>
    Public Function ExtractIconEx(ByVal lpszFile As String, ByVal nIconIndex As Integer, ByRef phiconLarge As IntPtr, ByRef phiconSmall As IntPtr, ByVal nIcons As UInt32) As UInt32
    End Function

    ''' <summary>
    ''' Each non-zero handle from ExtractIconEx stays owned by the caller until it is passed here.
    ''' </summary>
    <DllImport("user32.dll")>
    Public Function DestroyIcon(ByVal hIcon As IntPtr) As Boolean
    End Function

#End Region

#Region "Shares"

    ''' <summary>
    ''' Values 0 to 3 are not separate bits. The low byte holds one base type and the two high bits
    ''' are flags. For example, &amp;H80000003 And STYPE_MASK gives 3, which is STYPE_IPC, and
    ''' STYPE_SPECIAL is also set.
    ''' </summary>
    <Flags>
    Public Enum ShareType As UInteger
        STYPE_DISKTREE = 0
        STYPE_PRINTQ = 1
        STYPE_DEVICE = 2
        STYPE_IPC = 3
        ''' <summary>The bits of shi1_type that hold one of the four types above.</summary>
        STYPE_MASK = &HFF
        STYPE_TEMPORARY = &H40000000
        ''' <summary>
        ''' The UI suffix is needed because &amp;H80000000 on its own is a negative Integer literal
        ''' in VB, which cannot be a UInteger member.
        ''' </summary>
        STYPE_SPECIAL = &H80000000UI
    End Enum

    ''' <summary>
    ''' The Net functions return their status directly, so their declarations have no SetLastError.
    ''' Codes below 2100 are Win32 errors, and codes from 2100 up are NERR codes.
    ''' </summary>
    Public Enum NET_API_STATUS As UInteger
        NERR_SUCCESS = 0
        ERROR_ACCESS_DENIED = 5
        ERROR_NOT_ENOUGH_MEMORY = 8
        ERROR_INVALID_PARAMETER = 87
        ERROR_INVALID_NAME = 123
        ERROR_INVALID_LEVEL = 124
        ERROR_MORE_DATA = 234
        NERR_UnknownDevDir = 2116
        NERR_RedirectedPath = 2117
        NERR_DuplicateShare = 2118
        NERR_BufTooSmall = 2123
        NERR_NetNameNotFound = 2310
        NERR_InvalidComputer = 2351
    End Enum

    ''' <summary>
    ''' Matches level 1. The buffer from NetShareEnum holds an array of these, read by stepping the
    ''' pointer by Marshal.SizeOf and calling PtrToStructure.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure SHARE_INFO_1
        Public shi1_netname As String
        Public shi1_type As UInt32
        Public shi1_remark As String
    End Structure

    ''' <summary>
    ''' A shi2_max_uses of -1 means no limit on connections.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure SHARE_INFO_2
        Public shi2_netname As String
        Public shi2_type As UInt32
        Public shi2_remark As String
        Public shi2_permissions As UInt32
        Public shi2_max_uses As Integer
        Public shi2_current_uses As UInt32
        Public shi2_path As String
        Public shi2_passwd As String
    End Structure

    ''' <summary>
    ''' Level 502 adds a security descriptor that sets the share's permissions. The shi502_reserved
    ''' field must be 0.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure SHARE_INFO_502
        Public shi502_netname As String
        Public shi502_type As UInt32
        Public shi502_remark As String
        Public shi502_permissions As UInt32
        Public shi502_max_uses As Integer
        Public shi502_current_uses As UInt32
        Public shi502_path As String
        Public shi502_passwd As String
        Public shi502_reserved As Integer
        Public shi502_security_descriptor As IntPtr
    End Structure

    ''' <summary>
    ''' Level picks which SHARE_INFO structure fills BufPtr. A PrefMaxLen of -1 asks for every entry
    ''' at once, and ERROR_MORE_DATA means only part came back. The buffer is allocated by the API
    ''' and is freed with NetApiBufferFree.
    ''' </summary>
    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
    Public Function NetShareEnum(ByVal ServerName As String, ByVal Level As Integer, ByRef BufPtr As IntPtr, ByVal PrefMaxLen As Integer, ByRef EntriesRead As Integer, ByRef TotalEntries As Integer, ByVal ResumeHandle As IntPtr) As NET_API_STATUS
    End Function

    ''' <summary>
    ''' The two overloads differ only in the structure marshaled, so Level must be 2 or 502 to match
    ''' it. On ERROR_INVALID_PARAMETER, ParmErr receives the index of the bad member.
    ''' </summary>
    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
    Public Function NetShareAdd(ByVal ServerName As String, ByVal Level As Integer, ByRef Buf As SHARE_INFO_2, ByRef ParmErr As UInt32) As NET_API_STATUS
    End Function

    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
    Public Function NetShareAdd(ByVal ServerName As String, ByVal Level As Integer, ByRef Buf As SHARE_INFO_502, ByRef ParmErr As Integer) As NET_API_STATUS
    End Function

    ''' <summary>
    ''' Frees buffers that NetShareEnum and DsGetDcName allocate, and returns 0 on success.
    ''' </summary>
    <DllImport("netapi32.dll")>
    Public Function NetApiBufferFree(ByVal Buffer As IntPtr) As Integer
    End Function

#End Region

#Region "Network connections"

    ''' <summary>
    ''' RESOURCETYPE_DISK goes in NETRESOURCE.dwType. CONNECT_UPDATE_PROFILE makes an added
    ''' connection persistent, or removes the remembered one when cancelling.
    ''' </summary>
    Public Const RESOURCETYPE_DISK As UInteger = 1
    Public Const CONNECT_UPDATE_PROFILE As UInteger = 1

    Public Class WinError
        Public Const NO_ERROR As UInteger = 0
        ''' <summary>
        ''' After LookupAccountSid fails with this code, the cch arguments hold the buffer sizes it
        ''' needs.
        ''' </summary>
        Public Const ERROR_INSUFFICIENT_BUFFER As Integer = 122
    End Class

    ''' <summary>
    ''' WNetAddConnection2 reads only dwType, lpLocalName (such as "Z:", or Nothing for no drive
    ''' letter), lpRemoteName and lpProvider.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure NETRESOURCE
        Public dwScope As UInt32
        Public dwType As UInt32
        Public dwDisplayType As UInt32
        Public dwUsage As UInt32
        Public lpLocalName As String
        Public lpRemoteName As String
        Public lpComment As String
        Public lpProvider As String
    End Structure

    ''' <summary>
    ''' Returns the error code directly, 0 on success. A Nothing user name or password uses the
    ''' current user's credentials.
    ''' </summary>
    <DllImport("mpr.dll", EntryPoint:="WNetAddConnection2W", CharSet:=CharSet.Unicode)>
    Public Function WNetAddConnection2(ByRef lpNetResource As NETRESOURCE, ByVal lpPassword As String, ByVal lpUserName As String, ByVal dwFlags As UInt32) As UInt32
    End Function

    ''' <summary>
    ''' lpName may be a drive such as "Z:" or a remote name. fForce True disconnects even while
    ''' files are open.
    ''' </summary>
    <DllImport("mpr.dll", EntryPoint:="WNetCancelConnection2W", CharSet:=CharSet.Unicode)>
    Public Function WNetCancelConnection(ByVal lpName As String, ByVal dwFlags As UInt32, ByVal fForce As Boolean) As UInt32
    End Function

    ''' <summary>
    ''' lpnLength passes in the StringBuilder capacity in characters. If it is too small, the call
    ''' returns ERROR_MORE_DATA and sets lpnLength to the size needed for a retry.
    ''' </summary>
    <DllImport("mpr.dll", EntryPoint:="WNetGetConnectionW", CharSet:=CharSet.Unicode)>
    Public Function WNetGetConnection(ByVal lpLocalName As String, ByVal lpRemoteName As StringBuilder, ByRef lpnLength As Integer) As Integer
    End Function

#End Region

#Region "Security"

    ''' <summary>
    ''' InitializeSecurityDescriptor accepts only revision 1.
    ''' </summary>
    Public Const SECURITY_DESCRIPTOR_REVISION As UInteger = 1

    ''' <summary>
    ''' These enums rely on default numbering from 0, so the member order must match the native
    ''' constants.
    ''' </summary>
    Public Enum MULTIPLE_TRUSTEE_OPERATION
        NO_MULTIPLE_TRUSTEE
        TRUSTEE_IS_IMPERSONATE
    End Enum

    Public Enum TRUSTEE_FORM
        TRUSTEE_IS_SID
        TRUSTEE_IS_NAME
        TRUSTEE_BAD_FORM
        TRUSTEE_IS_OBJECTS_AND_SID
        TRUSTEE_IS_OBJECTS_AND_NAME
    End Enum

    Public Enum TRUSTEE_TYPE
        TRUSTEE_IS_UNKNOWN
        TRUSTEE_IS_USER
        TRUSTEE_IS_GROUP
        TRUSTEE_IS_DOMAIN
        TRUSTEE_IS_ALIAS
        TRUSTEE_IS_WELL_KNOWN_GROUP
        TRUSTEE_IS_DELETED
        TRUSTEE_IS_INVALID
        TRUSTEE_IS_COMPUTER
    End Enum

    Public Enum ACCESS_MODE
        NOT_USED_ACCESS
        GRANT_ACCESS
        SET_ACCESS
        DENY_ACCESS
        REVOKE_ACCESS
        SET_AUDIT_SUCCESS
        SET_AUDIT_FAILURE
    End Enum

    Public Enum AccessMask As UInteger
        GENERIC_ALL = &H10000000
    End Enum

    Public Enum InheritanceFlags As UInteger
        NO_INHERITANCE = 0
    End Enum

    ''' <summary>
    ''' With TRUSTEE_IS_NAME, ptstrName holds an account name as a wide string. A single trustee
    ''' uses pMultipleTrustee = IntPtr.Zero and NO_MULTIPLE_TRUSTEE.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure TRUSTEE
        Public pMultipleTrustee As IntPtr
        Public MultipleTrusteeOperation As MULTIPLE_TRUSTEE_OPERATION
        Public TrusteeForm As TRUSTEE_FORM
        Public TrusteeType As TRUSTEE_TYPE
        Public ptstrName As String
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure EXPLICIT_ACCESS
        Public grfAccessPermissions As UInt32
        Public grfAccessMode As ACCESS_MODE
        Public grfInheritance As UInt32
        Public Trustee As TRUSTEE
    End Structure

    ''' <summary>A security descriptor in absolute form.</summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure SECURITY_DESCRIPTOR
        ''' <summary>
        ''' Absolute form stores pointers, so the ACL that Dacl points to must stay allocated for as
        ''' long as the descriptor is used.
        ''' </summary>
        Public Revision As Byte
        Public Sbz1 As Byte
        Public Control As Short
        Public Owner As IntPtr
        Public Group As IntPtr
        Public Sacl As IntPtr
        Public Dacl As IntPtr
    End Structure

    ''' <summary>
    ''' Merges the entries into OldAcl, starting from an empty list when OldAcl is IntPtr.Zero. The
    ''' error code comes back directly. NewAcl receives a local allocation that is freed with
    ''' LocalFree. Passing one structure ByRef suits a count of 1.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="SetEntriesInAclW", CharSet:=CharSet.Unicode)>
    Public Function SetEntriesInAcl(ByVal cCountOfExplicitEntries As Integer, ByRef pListOfExplicitEntries As EXPLICIT_ACCESS, ByVal OldAcl As IntPtr, ByRef NewAcl As IntPtr) As UInt32
    End Function

    ''' <summary>
    ''' Returns nonzero on success and leaves the descriptor with no owner, group or ACLs.
    ''' </summary>
    <DllImport("advapi32.dll", SetLastError:=True)>
    Public Function InitializeSecurityDescriptor(ByRef pSecurityDescriptor As SECURITY_DESCRIPTOR, ByVal dwRevision As UInt32) As Integer
    End Function

    ''' <summary>
    ''' Setting bDaclPresent to True with a zero pDacl gives a NULL DACL, which grants everyone all
    ''' access.
    ''' </summary>
    <DllImport("advapi32.dll", SetLastError:=True)>
    Public Function SetSecurityDescriptorDacl(ByRef pSecurityDescriptor As SECURITY_DESCRIPTOR, ByVal bDaclPresent As Boolean, ByVal pDacl As IntPtr, ByVal bDaclDefaulted As Boolean) As Integer
    End Function

    <DllImport("advapi32.dll")>
    Public Function IsValidSecurityDescriptor(ByRef pSecurityDescriptor As SECURITY_DESCRIPTOR) As Integer
    End Function

    ''' <summary>
    ''' Undersized builders make the call return False with error 122. A Nothing system name looks
    ''' the SID up on the local computer. peUse receives a SID_NAME_USE value, such as 1 for a user.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="LookupAccountSidW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Function LookupAccountSid(ByVal lpSystemName As String, ByVal Sid As Byte(), ByVal lpName As StringBuilder, ByRef cchName As Integer, ByVal lpReferencedDomainName As StringBuilder, ByRef cchReferencedDomainName As Integer, ByRef peUse As Integer) As Boolean
    End Function

#End Region

#Region "Domain controllers"

    ''' <summary>
    ''' The DS_IS flags describe the form of the domain name passed in, and the DS_RETURN flags
    ''' choose the form returned. Each pair is mutually exclusive.
    ''' </summary>
    Public Const DS_IS_FLAT_NAME As UInteger = &H10000
    Public Const DS_IS_DNS_NAME As UInteger = &H20000
    Public Const DS_RETURN_DNS_NAME As UInteger = &H40000000
    Public Const DS_RETURN_FLAT_NAME As UInteger = &H80000000UI

    ''' <summary>
    ''' Read with Marshal.PtrToStructure from the pointer that DsGetDcName returns.
    ''' DomainControllerName starts with "\\".
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure DOMAIN_CONTROLLER_INFO
        Public DomainControllerName As String
        Public DomainControllerAddress As String
        Public DomainControllerAddressType As UInt32
        Public DomainGuid As Guid
        Public DomainName As String
        Public DnsForestName As String
        Public Flags As UInt32
        Public DcSiteName As String
        Public ClientSiteName As String
    End Structure

    ''' <summary>
    ''' Returns a Win32 error directly. The structure pointed to by DomainControllerInfo must be
    ''' freed with NetApiBufferFree.
    ''' </summary>
    <DllImport("netapi32.dll", EntryPoint:="DsGetDcNameW", CharSet:=CharSet.Unicode)>
    Public Function DsGetDcName(ByVal ComputerName As String, ByVal DomainName As String, ByVal DomainGuid As IntPtr, ByVal SiteName As String, ByVal Flags As UInt32, ByRef DomainControllerInfo As IntPtr) As Integer
    End Function

#End Region

#Region "Windows"

    ''' <summary>
    ''' Posting WM_CLOSE asks a window to close as its close button would, so the application can
    ''' still prompt or refuse.
    ''' </summary>
    Public Const WM_CLOSE As Integer = &H10

    ''' <summary>
    ''' The callback returns True to continue and False to stop the enumeration.
    ''' </summary>
    Public Delegate Function EnumWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As Boolean

    ''' <summary>
    ''' Covers only top-level windows. The delegate must stay referenced until EnumWindows returns.
    ''' </summary>
    <DllImport("user32.dll")>
    Public Function EnumWindows(ByVal lpEnumFunc As EnumWindowsProc, ByVal lParam As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The return value is the thread id; the process id comes back through lpdwProcessId.
    ''' </summary>
    <DllImport("user32.dll")>
    Public Function GetWindowThreadProcessId(ByVal hWnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
    End Function

    <DllImport("user32.dll")>
    Public Function IsWindowVisible(ByVal hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' nMaxCount includes the terminator, so the capacity should be GetWindowTextLength + 1.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetWindowTextW", CharSet:=CharSet.Unicode)>
    Public Function GetWindowText(ByVal hWnd As IntPtr, ByVal lpString As StringBuilder, ByVal nMaxCount As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowTextLengthW")>
    Public Function GetWindowTextLength(ByVal hWnd As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Queues the message and returns at once, without waiting for the window to handle it.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="PostMessageW")>
    Public Function PostMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean
    End Function

#End Region

End Module
