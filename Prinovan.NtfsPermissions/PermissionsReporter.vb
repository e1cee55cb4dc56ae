Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices.ActiveDirectory
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports Prinovan.WindowsApi
Imports Prinovan.ActiveDirectory

''' <summary>
''' Instance state is limited to _ServerHostingShare and _LocalBuiltinPrincipalCache, both filled
''' while RecursiveGetPermissions runs. Every setting, flag, callback, lock and the other caches are
''' Shared, so all instances in the process read the same Settings and Cancelled flag and feed the
''' same principal, group member and domain caches. Two reports running at once therefore both use
''' whatever Settings object was last assigned.
''' </summary>
Public Class PermissionsReporter

#Region "Class members"

#Region "Flags used during processing"

    ''' <summary>
    ''' Host name taken from the UNC root, or from the UNC path behind a mapped drive, by the first
    ''' call of RecursiveGetPermissions. It is used for remote SID translation, owner lookups, the
    ''' machine-context account check, domain controller discovery and the IPC$ credential mapping.
    ''' It remains Nothing when no UNC path can be found for the root.
    ''' </summary>
    Private _ServerHostingShare As String = Nothing
    ''' <summary>
    ''' Holds principals whose SID begins with BUILTIN_SID_AUTHORITY. Builtin SIDs are the same
    ''' strings on every Windows machine but name the local groups of whichever machine is queried,
    ''' so they are kept per instance rather than in the Shared cache, where a group resolved on one
    ''' host could be served for another. Reset does not clear it; it lives as long as the instance.
    ''' </summary>
    Private _LocalBuiltinPrincipalCache As New Dictionary(Of String, SecurityPrincipalDetails)


#End Region

#Region "Constant values"

    ''' <summary>
    ''' Both prefixes are compared with StartsWith on the SID string. A SID such as S-1-5-32-545
    ''' counts as builtin, while S-1-5-21-1-2-3-1001 counts as an account-domain SID. Machine
    ''' accounts also carry the S-1-5-21 prefix, which is why GetPrincipalDetails tries the machine
    ''' context first and only treats a SID with this prefix as a domain account when that lookup
    ''' finds nothing.
    ''' </summary>
    Public Const BUILTIN_SID_AUTHORITY = "S-1-5-32"
    ''' <summary>
    ''' In GetPrincipalDetails this prefix decides whether local display names are copied, whether
    ''' local groups are expanded and whether the Active Directory search runs at all.
    ''' </summary>
    Public Const DOMAIN_SID_AUTHORITY = "S-1-5-21"

#End Region

#Region "Classwide objects used to share information between report runs"

    ''' <summary>
    ''' Serialises adds to both _PrincipalDetailsCache and this instance's
    ''' _LocalBuiltinPrincipalCache in LookupSidDetails. Each add re-checks ContainsKey inside the
    ''' lock, because another thread may have resolved the same SID between the earlier cache test
    ''' and the add.
    ''' </summary>
    Private Shared _PrincipalDetailsCacheLock As New Object
    Private Shared _PrincipalDisplayNameCacheLock As New Object
    Private Shared _PrincipalTypeCacheLock As New Object
    ''' <summary>
    ''' Taken by GetAdGroupMembers around the paired adds to GroupMemberCache and
    ''' PrimaryGroupMemberCache, so both dictionaries gain the same group SID key in one step.
    ''' </summary>
    Private Shared _GroupMembershipCacheLock As New Object
    ''' <summary>
    ''' Taken by GetDomainRoot around adds to DomainDetailsCache; reads of that cache are made
    ''' outside it.
    ''' </summary>
    Private Shared _DomainDetailsCacheLock As New Object

#End Region

#End Region

#Region "Objects used to share information between usage instances"

#Region "Classwide flags to share information between report runs"

    ''' <summary>
    ''' Shared, so setting Cancelled stops every running report, not just one instance.
    ''' RecursiveGetPermissions tests it only on entry to each folder, so the current folder's ACL
    ''' and principal lookups finish before the walk stops.
    ''' </summary>
    Private Shared _Cancelled As Boolean = False

    ''' <summary>
    ''' When True, every permission node that receives group member children from
    ''' AddGroupMemberNodes is marked expanded. Reset sets it back to False.
    ''' </summary>
    Private Shared _AutoExpandGroups As Boolean

    ''' <summary>
    ''' When True, RecursiveGetPermissions marks non-matching rules in a folder where another rule
    ''' matched as DoesNotMatchFilter instead of SiblingMatchesFilter. It also removes every
    ''' permission node marked DoesNotMatchFilter from each folder once that folder's subfolders are
    ''' done.
    ''' </summary>
    Private Shared _HideSiblingMatches As Boolean
    ''' <summary>
    ''' Defaults to True. When set, a principal-name or principal-SID filter with group expansion
    ''' counts any list entry whose SID is Everyone (the world SID) or Authenticated Users as a
    ''' match, for the Is and Is Not operators alike.
    ''' </summary>
    Private Shared _EveryoneSidMatchesPrincipalFilter As Boolean = True

    'Switches used to speed up completion and avoid failures due to inability to contact the PDC

    Private Shared _CachePrincipalDetails As Boolean
    ''' <summary>
    ''' When True, GetAdGroupMembers serves a group's direct and primary member lists from
    ''' GroupMemberCache and PrimaryGroupMemberCache by SID and stores the lists it fetches. A group
    ''' granted access on many folders is then queried once per cache lifetime.
    ''' </summary>
    Private Shared _CacheGroupMembership As Boolean
    ''' <summary>
    ''' When True, LookupSidDetails and the owner lookup translate SIDs on the local machine only,
    ''' skipping the remote call to _ServerHostingShare. GetPrincipalDetails still uses
    ''' _ServerHostingShare for its machine-context account check, and GetDomainRoot still passes it
    ''' to the domain controller lookup.
    ''' </summary>
    Private Shared _UseLocalMachineForSidLookups As Boolean

#End Region

#Region "Classwide objects"

    ''' <summary>
    ''' One Shared ReportSettings object serves all instances. Reset replaces it with a new default
    ''' object, so code that kept the old reference keeps seeing the old values.
    ''' </summary>
    Private Shared _Settings As New ReportSettings
    ''' <summary>
    ''' Keyed by SID string. It holds every non-builtin principal that LookupSidDetails resolved,
    ''' and also failed lookups (Type Unknown, SID as name). A SID that failed once is therefore
    ''' neither retried nor reported again while its entry stays.
    ''' </summary>
    Private Shared _PrincipalDetailsCache As New Dictionary(Of String, SecurityPrincipalDetails)
    ''' <summary>
    ''' Keyed by NetBIOS domain name. A Nothing value is stored when no domain controller
    ''' information was found, and GetDomainRoot then throws for that domain on every later call
    ''' without asking again. Reset does not clear it.
    ''' </summary>
    Private Shared _DomainDetailsCache As New Dictionary(Of String, NativeNetwork.DomainControllerInfo)
    ''' <summary>
    ''' Keyed by group SID. GetAdGroupMembers adds to this and PrimaryGroupMemberCache together, so
    ''' a key present here is also present in the primary cache. The stored lists are the same List
    ''' objects assigned to the group's SecurityPrincipalDetails, so later changes to those lists
    ''' show through the cache.
    ''' </summary>
    Private Shared _GroupMemberCache As New Dictionary(Of String, List(Of SecurityPrincipalDetails))
    Private Shared _PrimaryGroupMemberCache As New Dictionary(Of String, List(Of SecurityPrincipalDetails))

#End Region

#Region "Delegates to call back to main thread when using BackgroundWorker instance"

    Public Shared Property Cancelled() As Boolean
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Public Shared Property AutoExpandGroups() As Boolean
        Get
            Return _AutoExpandGroups
        End Get
        Set(value As Boolean)
            _AutoExpandGroups = value
        End Set
    End Property

    Public Shared Property HideSiblingMatches() As Boolean
        Get
            Return _HideSiblingMatches
        End Get
        Set(value As Boolean)
            _HideSiblingMatches = value
        End Set
    End Property

    Public Shared Property EveryoneSidMatchesPrincipalFilter() As Boolean
        Get
            Return _EveryoneSidMatchesPrincipalFilter
        End Get
        Set(value As Boolean)
            _EveryoneSidMatchesPrincipalFilter = value
        End Set
    End Property

    Public Shared Property CachePrincipalDetails() As Boolean
        Get
            Return _CachePrincipalDetails
        End Get
        Set(value As Boolean)
            _CachePrincipalDetails = value
        End Set
    End Property

    Public Shared Property CacheGroupMembership() As Boolean
        Get
            Return _CacheGroupMembership
        End Get
        Set(value As Boolean)
            _CacheGroupMembership = value
        End Set
    End Property

    Public Shared Property UseLocalMachineForSidLookups() As Boolean
        Get
            Return _UseLocalMachineForSidLookups
        End Get
        Set(value As Boolean)
            _UseLocalMachineForSidLookups = value
        End Set
    End Property

    ''' <summary>
    ''' When True, each call of RecursiveGetPermissions sleeps 80 milliseconds before reading its
    ''' folder. A tree of 1,000 folders therefore spends at least 80 seconds sleeping.
    ''' </summary>
    Public Shared Property ThrottleCpuUsage() As Boolean

    Public Shared Property Settings As ReportSettings
        Get
            Return _Settings
        End Get
        Set(value As ReportSettings)
            _Settings = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this replaces the Shared dictionary object itself. LookupSidDetails reads and writes
    ''' the backing field, so a replacement is seen by lookups made after the assignment.
    ''' </summary>
    Public Shared Property PrincipalDetailsCache As Dictionary(Of String, SecurityPrincipalDetails)
        Get
            Return _PrincipalDetailsCache
        End Get
        Set(value As Dictionary(Of String, SecurityPrincipalDetails))
            _PrincipalDetailsCache = value
        End Set
    End Property

    ''' <summary>
    ''' The setter swaps the whole dictionary that GetDomainRoot reads and fills, including any
    ''' cached Nothing entries and the binding method recorded in each entry's Flags.
    ''' </summary>
    Public Shared Property DomainDetailsCache() As Dictionary(Of String, NativeNetwork.DomainControllerInfo)
        Get
            Return _DomainDetailsCache
        End Get
        Set(value As Dictionary(Of String, NativeNetwork.DomainControllerInfo))
            _DomainDetailsCache = value
        End Set
    End Property

    Public Shared Property GroupMemberCache As Dictionary(Of String, List(Of SecurityPrincipalDetails))
        Get
            Return _GroupMemberCache
        End Get
        Set(value As Dictionary(Of String, List(Of SecurityPrincipalDetails)))
            _GroupMemberCache = value
        End Set
    End Property

    Public Shared Property PrimaryGroupMemberCache As Dictionary(Of String, List(Of SecurityPrincipalDetails))
        Get
            Return _PrimaryGroupMemberCache
        End Get
        Set(value As Dictionary(Of String, List(Of SecurityPrincipalDetails)))
            _PrimaryGroupMemberCache = value
        End Set
    End Property

    Private Shared ReadOnly Property GetDisplayName As Boolean
        Get
            If Settings.GetAccountDetails = True _
            OrElse FilterContainsType(Settings.Filter.Children(0), FilterTargetProperty.TargetPropertyType.PrincipalName) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' True only when the ExcludedAccounts list exists and has entries. RecursiveGetPermissions
    ''' uses it to decide whether to run its final pass that removes excluded accounts.
    ''' </summary>
    Private Shared ReadOnly Property AtLeastOneAccountExcluded As Boolean
        Get
            If Settings.ExcludedAccounts IsNot Nothing AndAlso Settings.ExcludedAccounts.Count > 0 Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' True when any leaf of the root filter group targets GroupEmpty. GetPrincipalDetails then
    ''' fetches each group's empty state, which costs an extra directory query per group, and also
    ''' runs its account queries for non-group principals.
    ''' </summary>
    Private Shared ReadOnly Property GetGroupEmptyState As Boolean
        Get
            Return FilterContainsType(Settings.Filter.Children(0), FilterTargetProperty.TargetPropertyType.GroupEmpty)
        End Get
    End Property

    ''' <summary>
    ''' Group members are fetched when the report shows expanded groups or when any principal-name,
    ''' principal-SID or full-permissions-list filter asks for expansion, so a filter can force
    ''' member lookups that are never displayed. In GetPrincipalDetails and LookupSidDetails a
    ''' parameter of the same name hides this property. GetPermissionsNodes passes this property's
    ''' value, and GetAdGroupMembers reads it when deciding whether to cache.
    ''' </summary>
    Private Shared ReadOnly Property GetGroupMembers As Boolean
        Get
            If Settings.ExpandGroups = True Then
                Return True
            Else
                Return FilterContainsGroupMembershipQuery(Settings.Filter.Children(0))
            End If
        End Get
    End Property

    ''' <summary>
    ''' Nested members are fetched when the setting asks for them or when a principal filter uses
    ''' ExpandNestedGroupMembership. GetAdGroupMembers and the local group branch pass this value
    ''' down as each member's own get-members flag, which is what makes the lookup go one group
    ''' deeper per level.
    ''' </summary>
    Private Shared ReadOnly Property GetNestedGroupMembers As Boolean
        Get
            If Settings.GetNestedGroupMembers = True Then
                Return True
            Else
                Return FilterContainsNestedGroupMembershipQuery(Settings.Filter.Children(0))
            End If
        End Get
    End Property

    ''' <summary>
    ''' Falls back to the same test as GetGroupMembers, so any group-expanding filter also triggers
    ''' the search for accounts whose primary group is the group.
    ''' </summary>
    Private Shared ReadOnly Property GetPrimaryGroupMembers() As Boolean
        Get
            If Settings.GetPrimaryGroupMembers = True Then
                Return True
            Else
                Return FilterContainsGroupMembershipQuery(Settings.Filter.Children(0))
            End If
        End Get
    End Property

    ''' <summary>
    ''' All five callback getters throw NullReferenceException when read while unset, and
    ''' RecursiveGetPermissions can read all five, so the host must assign every callback before a
    ''' run. They are Shared, so one set of callbacks serves every instance.
    ''' </summary>
    Public Shared Property AddNodeCallback As Action(Of PermissionsTreeNode, PermissionsTreeNode)
        Get
            If _AddNodeCallback Is Nothing Then
                Throw New System.NullReferenceException("Internal error: AddNodeCallback was not set before attempting to use it")
            End If
            Return _AddNodeCallback
        End Get
        Set(value As Action(Of PermissionsTreeNode, PermissionsTreeNode))
            _AddNodeCallback = value
        End Set
    End Property

#Disable Warning IDE1006 ' Naming Styles
    Private Shared _AddNodeCallback As Action(Of PermissionsTreeNode, PermissionsTreeNode)
#Enable Warning IDE1006 ' Naming Styles

    ''' <summary>
    ''' Receives each permission node that matches the filter and is not an excluded account, plus
    ''' the member children of such nodes, in the order they are checked. Nothing in this class
    ''' takes a node back out once it has been passed here, even if a later pass removes the same
    ''' node through RemoveNodeCallback.
    ''' </summary>
    Public Shared Property AddNodeToTableCallback As Action(Of PermissionsTreeNode)
        Get
            If _AddNodeToTableCallback Is Nothing Then
                Throw New System.NullReferenceException("Internal error: AddNodeToTableCallback was not set before attempting to use it")
            End If
            Return _AddNodeToTableCallback
        End Get
        Set(value As Action(Of PermissionsTreeNode))
            _AddNodeToTableCallback = value
        End Set
    End Property

#Disable Warning IDE1006 ' Naming Styles
    Private Shared _AddNodeToTableCallback As Action(Of PermissionsTreeNode)
#Enable Warning IDE1006 ' Naming Styles

    ''' <summary>
    ''' Called with a parent and the node to remove. RecursiveGetPermissions passes RootNode.Parent
    ''' when a whole folder is dropped, and otherwise calls it inside backward loops over
    ''' RootNode.Children, so the callback may remove from that collection without disturbing the
    ''' loops' indexes.
    ''' </summary>
    Public Shared Property RemoveNodeCallback As Action(Of PermissionsTreeNode, PermissionsTreeNode)
        Get
            If _RemoveNodeCallback Is Nothing Then
                Throw New System.NullReferenceException("Internal error: RemoveNodeCallback was not set before attempting to use it")
            End If
            Return _RemoveNodeCallback
        End Get
        Set(value As Action(Of PermissionsTreeNode, PermissionsTreeNode))
            _RemoveNodeCallback = value
        End Set
    End Property


#Disable Warning IDE1006 ' Naming Styles
    Private Shared _RemoveNodeCallback As Action(Of PermissionsTreeNode, PermissionsTreeNode)
#Enable Warning IDE1006 ' Naming Styles


    ''' <summary>
    ''' Receives a folder node and its whole collection of permission nodes in one call.
    ''' RecursiveGetPermissions then iterates RootNode.Children, so the permission nodes are
    ''' filter-tested only once this callback has attached them to the folder.
    ''' </summary>
    Public Shared Property AddNodesCallback As Action(Of PermissionsTreeNode, ObjectModel.ObservableCollection(Of PermissionsTreeNode))
        Get
            If _AddNodesCallback Is Nothing Then
                Throw New System.NullReferenceException("Internal error: AddNodeCallback was not set before attempting to use it")
            End If
            Return _AddNodesCallback
        End Get
        Set(value As Action(Of PermissionsTreeNode, ObjectModel.ObservableCollection(Of PermissionsTreeNode)))
            _AddNodesCallback = value
        End Set
    End Property

#Disable Warning IDE1006 ' Naming Styles
    Private Shared _AddNodesCallback As Action(Of PermissionsTreeNode, ObjectModel.ObservableCollection(Of PermissionsTreeNode))
#Enable Warning IDE1006 ' Naming Styles

    ''' <summary>
    ''' Used for every recoverable failure: SID translation, owner lookup, account details, group
    ''' membership, credentials, subfolder enumeration and attribute checks. None of these stop the
    ''' walk; the report carries on with whatever was resolved.
    ''' </summary>
    Public Shared Property ErrorCallback As Action(Of ErrorDetails)
        Get
            If _ErrorCallback Is Nothing Then
                Throw New System.NullReferenceException("Internal error: ErrorCallback was not set before attempting to use it")
            End If
            Return _ErrorCallback
        End Get
        Set(value As Action(Of ErrorDetails))
            _ErrorCallback = value
        End Set
    End Property

#Disable Warning IDE1006 ' Naming Styles
    Private Shared _ErrorCallback As Action(Of ErrorDetails)
#Enable Warning IDE1006 ' Naming Styles

#End Region

#End Region

#Region "Public functions and subroutines"

    ''' <summary>
    ''' Puts the options back to their defaults between report runs. It clears only the principal
    ''' and group member caches; domain details and each instance's built-in cache are kept.
    ''' </summary>
    Public Shared Sub Reset()
        ' The new ReportSettings replaces the old one, so any settings the host wants must be
        ' assigned after Reset, not before.
        Settings = New ReportSettings
        ' Clearing the principal cache makes the next run translate every SID again. The flags
        ' HideSiblingMatches, EveryoneSidMatchesPrincipalFilter, CachePrincipalDetails,
        ' CacheGroupMembership, UseLocalMachineForSidLookups and ThrottleCpuUsage keep their
        ' current values.
        PrincipalDetailsCache.Clear()
        ' Both member caches are cleared together, keeping the rule GetAdGroupMembers relies on: a
        ' key present in GroupMemberCache is also present in PrimaryGroupMemberCache.
        GroupMemberCache.Clear()
        PrimaryGroupMemberCache.Clear()
        AutoExpandGroups = False
        ' Cancelled must be cleared before the next run. While it stays True, every folder visit
        ' returns at once with a "User cancelled report" node.
        Cancelled = False
    End Sub

#End Region

#Region "Private functions and subroutines"

#Region "Filter Checks"

    ''' <summary>
    ''' Checks to see if a particular type of FilterItem is contained within a FilterItem
    ''' collection
    ''' </summary>
    ''' <param name="Item">The FilterItem to check for the specified type</param>
    ''' <param name="Type">The TargetPropertyType to check for</param>
    ''' <returns>True if the filter contains an item with the specified target
    ''' property</returns>
    ''' <remarks>Used to determine whether or not to query expensive properties like
    ''' group membership, folder permissions, current domain membership and so forth
    ''' </remarks>
    Private Shared Function FilterContainsType(Item As FilterItem, Type As FilterTargetProperty.TargetPropertyType) As Boolean

        'local properties
        Dim FilterItemResult As Boolean = False

        'run through each child item of the current item passed into the call
        '(which may be a filter or a filter group)
        For Each Child In Item.Children

            'if the current item is a group then process recursively
            If Child.IsGroup = True Then FilterItemResult = FilterContainsType(Child, Type)

            'if the item is an actual filter (e.g. not a group) then see if it
            'matches the search property
            If Child.IsGroup = False Then FilterItemResult = (Child.TargetProperty.Type = Type)

            'if the filter matches then return true
            If FilterItemResult = True Then Return True

        Next

        'return the result if we reach this point
        Return FilterItemResult

    End Function

    ''' <summary>
    ''' Returns True as soon as any leaf, at any depth of nested filter groups, targets
    ''' PrincipalName, PrincipalSid or DirectoryFullPermissionsList with either the
    ''' ExpandGroupMembership or the ExpandNestedGroupMembership option. GetGroupMembers and
    ''' GetPrimaryGroupMembers use it so that members are fetched whenever a filter will need them.
    ''' An item without children gives False.
    ''' </summary>
    Private Shared Function FilterContainsGroupMembershipQuery(Item As FilterItem) As Boolean

        'local properties
        Dim FilterItemResult As Boolean = False

        'run through each child item of the current item passed into the call
        '(which may be a filter or a filter group)
        For Each Child In Item.Children

            'if the current item is a group then process recursively
            If Child.IsGroup = True Then FilterItemResult = FilterContainsGroupMembershipQuery(Child)

            'if the item is an actual filter (e.g. not a group) then see if it
            'matches the search property
            If Child.IsGroup = False Then

                ' Principal name and SID filters keep their expansion choice in Value.Options.
                ' Both options count here because nested expansion walks GroupMembers and so needs
                ' the direct members fetched too.
                If Child.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.PrincipalName _
                OrElse Child.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.PrincipalSid Then
                    If (Child.Value.Options And FilterValue.ValueOption.ExpandGroupMembership) = FilterValue.ValueOption.ExpandGroupMembership _
                    OrElse (Child.Value.Options And FilterValue.ValueOption.ExpandNestedGroupMembership) = FilterValue.ValueOption.ExpandNestedGroupMembership Then
                        FilterItemResult = True
                    End If
                ElseIf Child.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.DirectoryFullPermissionsList Then
                    ' MatchFilterItem re-evaluates a full-permissions-list filter as
                    ' principal-name tests carrying these same options, so its options also decide
                    ' whether members are needed.
                    If (Child.Value.Options And FilterValue.ValueOption.ExpandGroupMembership) = FilterValue.ValueOption.ExpandGroupMembership _
                    OrElse (Child.Value.Options And FilterValue.ValueOption.ExpandNestedGroupMembership) = FilterValue.ValueOption.ExpandNestedGroupMembership Then
                        FilterItemResult = True
                    End If
                End If

            End If

            'if the filter matches then return true
            If FilterItemResult = True Then Return True

        Next

        'return the result if we reach this point
        Return FilterItemResult

    End Function

    ''' <summary>
    ''' Same walk as FilterContainsGroupMembershipQuery, but only ExpandNestedGroupMembership
    ''' counts. Plain expansion therefore fetches direct members without recursing into member
    ''' groups.
    ''' </summary>
    Private Shared Function FilterContainsNestedGroupMembershipQuery(Item As FilterItem) As Boolean

        'local properties
        Dim FilterItemResult As Boolean = False

        'run through each child item of the current item passed into the call
        '(which may be a filter or a filter group)
        For Each Child In Item.Children

            'if the current item is a group then process recursively
            If Child.IsGroup = True Then FilterItemResult = FilterContainsNestedGroupMembershipQuery(Child)

            'if the item is an actual filter (e.g. not a group) then see if it
            'matches the search property
            If Child.IsGroup = False Then

                If Child.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.PrincipalName _
                OrElse Child.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.PrincipalSid Then
                    If (Child.Value.Options And FilterValue.ValueOption.ExpandNestedGroupMembership) = FilterValue.ValueOption.ExpandNestedGroupMembership Then
                        FilterItemResult = True
                    End If
                ElseIf Child.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.DirectoryFullPermissionsList Then
                    If (Child.Value.Options And FilterValue.ValueOption.ExpandNestedGroupMembership) = FilterValue.ValueOption.ExpandNestedGroupMembership Then
                        FilterItemResult = True
                    End If
                End If

            End If

            'if the filter matches then return true
            If FilterItemResult = True Then Return True

        Next

        'return the result if we reach this point
        Return FilterItemResult

    End Function

    ''' <summary>
    ''' Some access control lists report generic rights like "ReadAndExecute" rather
    ''' than "ExecuteFile, ReadData, ReadExtendedAttributes, ReadAttributes,
    ''' ReadPermissions and Synchronize". This function maps generic rights to "real"
    ''' Filesystem rights so that the string based methods of checking access
    ''' rights return accurate information.
    ''' </summary>
    ''' <param name="OriginalRights"></param>
    ''' <returns></returns>
    ''' <remarks>Generic rights are defined in winnt.h as:
    ''' #define GENERIC_READ                     (0x80000000L)
    ''' #define GENERIC_WRITE                    (0x40000000L)
    ''' #define GENERIC_EXECUTE                  (0x20000000L)
    ''' #define GENERIC_ALL                      (0x10000000L)
    ''' 
    ''' These four values are combined with the three filesystem rights to produce
    ''' the values for FileSystemRights.
    ''' 
    ''' # define FILE_GENERIC_EXECUTE (STANDARD_RIGHTS_EXECUTE 
    '''    | FILE_READ_ATTRIBUTES 
    '''    | FILE_EXECUTE 
    '''    | SYNCHRONIZE) = 0x1200A0,
    ''' 
    ''' # define FILE_GENERIC_READ (STANDARD_RIGHTS_READ 
    '''    | FILE_READ_DATA 
    '''    | FILE_READ_ATTRIBUTES 
    '''    | FILE_READ_EA 
    '''    | SYNCHRONIZE) = 0x120089,
    ''' 
    ''' # define FILE_GENERIC_WRITE (STANDARD_RIGHTS_WRITE 
    '''    | FILE_WRITE_DATA 
    '''    | FILE_WRITE_ATTRIBUTES 
    '''    | FILE_WRITE_EA 
    '''    | FILE_APPEND_DATA 
    '''    | SYNCHRONIZE) = 0x120116,
    ''' 
    ''' # define FILE_GENERIC_ALL (STANDARD_RIGHTS_REQUIRED 
    '''    | SYNCHRONIZE 
    '''    | 0x1FF) = 0x1F01FF
    ''' </remarks>
    Public Shared Function MapGenericRightsToFileSystemRights(OriginalRights As FileSystemRights) As FileSystemRights

        ' Starts empty and gains the file rights of each generic bit found. The generic bits
        ' themselves are not copied, so the caller ORs the result back onto the original mask and
        ' strips the high bits afterwards.
        Dim NewRights As FileSystemRights = 0

        ' GENERIC_EXECUTE adds ExecuteFile, ReadAttributes, ReadPermissions and Synchronize: 0x20
        ' + 0x80 + 0x20000 + 0x100000 = 0x1200A0, matching FILE_GENERIC_EXECUTE in
        ' MappedGenericRights.
        If (OriginalRights And GenericRights.GENERIC_EXECUTE) <> 0 Then
            'NewPermissions = (STANDARD_RIGHTS_EXECUTE | FILE_READ_ATTRIBUTES | FILE_EXECUTE | SYNCHRONIZE)
            NewRights = NewRights Or FileSystemRights.ExecuteFile Or FileSystemRights.ReadAttributes Or FileSystemRights.ReadPermissions Or FileSystemRights.Synchronize
        End If

        ' GENERIC_READ gives 0x1 + 0x8 + 0x80 + 0x20000 + 0x100000 = 0x120089. GENERIC_READ is the
        ' sign bit of the 32-bit enum, so the And result is negative and only a <> 0 test catches
        ' it.
        If (OriginalRights And GenericRights.GENERIC_READ) <> 0 Then
            'NewPermissions = (STANDARD_RIGHTS_READ | FILE_READ_DATA | FILE_READ_ATTRIBUTES | FILE_READ_EA | SYNCHRONIZE)
            NewRights = NewRights Or FileSystemRights.ReadData Or FileSystemRights.ReadExtendedAttributes Or FileSystemRights.ReadAttributes Or FileSystemRights.ReadPermissions Or FileSystemRights.Synchronize
        End If

        ' GENERIC_WRITE gives WriteData 0x2 + AppendData 0x4 + WriteExtendedAttributes 0x10 +
        ' WriteAttributes 0x100 + ReadPermissions + Synchronize = 0x120116.
        If (OriginalRights And GenericRights.GENERIC_WRITE) <> 0 Then
            'NewPermissions = (STANDARD_RIGHTS_WRITE | FILE_WRITE_DATA | FILE_WRITE_ATTRIBUTES | FILE_WRITE_EA | FILE_APPEND_DATA | SYNCHRONIZE);
            NewRights = NewRights Or FileSystemRights.WriteData Or FileSystemRights.AppendData Or FileSystemRights.WriteExtendedAttributes Or FileSystemRights.WriteAttributes Or FileSystemRights.ReadPermissions Or FileSystemRights.Synchronize
        End If

        ' GENERIC_ALL maps straight to FullControl. Because each block ORs into NewRights, a mask
        ' with both GENERIC_READ and GENERIC_WRITE gets 0x120089 Or 0x120116 = 0x12019F.
        If (OriginalRights And GenericRights.GENERIC_ALL) <> 0 Then
            'NewPermissions := (STANDARD_RIGHTS_ALL | SPECIFIC_RIGHTS_ALL);
            NewRights = NewRights Or FileSystemRights.FullControl
        End If

        ' Returns 0 when no generic bit is set, so ORing the result onto an ordinary mask changes
        ' nothing.
        Return NewRights

    End Function

#End Region

#Region "SID/Group Membership lookup and related functions"

    ''' <summary>
    ''' Fills or replaces the caller's SecurityPrincipalDetails for Principal.Sid. Because Principal
    ''' is ByRef, a cache hit or a successful GetPrincipalDetails hands the caller a different
    ''' object, and a property passed as the argument, such as NewPermission.Principal, is assigned
    ''' that object when the call returns. Failed translations still leave a usable principal named
    ''' by its SID. GetPrincipalDetails and GetAdGroupMembers call back into this method for each
    ''' group member, which is how member groups are expanded, and NestedGroupMemberSids is passed
    ''' through unchanged so that the recursion cannot revisit a group.
    ''' </summary>
    Private Sub LookupSidDetails(ByRef Principal As SecurityPrincipalDetails, DirectoryPath As String, GetGroupMembers As Boolean, NestedGroupMemberSids As List(Of String))

        'Check the cache to see if this SID has already been resolved, otherwise attempt
        'to translate it. Unless instructed to use the local machine, the SID is first
        'translated on the server hosting the share and then on the local machine if
        'that fails
        Dim FoundPrincipalInCache As Boolean = False

        ' The caches are consulted only when caching is on. With it off every call translates
        ' again, and the final add is skipped too.
        If CachePrincipalDetails = True Then

            ' The Shared cache is tried first, then this instance's builtin cache. A SID can only
            ' be in one of them, since the add below chooses the cache by prefix.
            If _PrincipalDetailsCache.ContainsKey(Principal.Sid) Then
                'Need to refresh the pointer in case the cache is reset
                Principal = _PrincipalDetailsCache(Principal.Sid)
                FoundPrincipalInCache = True
                Log.WriteDebugEntry("SID " & Principal.Sid & " was translated to principal name " & Principal.PrincipalName & " (found in shared principal details cache)")
            ElseIf _LocalBuiltinPrincipalCache.ContainsKey(Principal.Sid) Then
                'Need to refresh the pointer in case the cache is reset
                Principal = _LocalBuiltinPrincipalCache(Principal.Sid)
                FoundPrincipalInCache = True
                Log.WriteDebugEntry("SID " & Principal.Sid & " was translated to principal name " & Principal.PrincipalName & " (found in local principal details cache)")
            End If

        End If

        If FoundPrincipalInCache = False Then

            Log.WriteDebugEntry("SID " & Principal.Sid & " was not found in cache, attempting lookup...")

            Dim ResolvedPrincipal As NativeSecurity.SecurityPrincipalInfo = Nothing

            ' Assumed unresolvable until a translation call returns without throwing. The flag
            ' then decides below whether the resolved branch or the SID-only fallback runs.
            Principal.NameCannotBeResolved = True

            Try

                ' With UseLocalMachineForSidLookups on, this block does nothing and
                ' ResolvedPrincipal stays Nothing, so the local attempt below always runs.
                If UseLocalMachineForSidLookups = False Then
                    ResolvedPrincipal = NativeSecurity.TranslateSidToPrincipal(New SecurityIdentifier(Principal.Sid), _ServerHostingShare)
                    Principal.NameCannotBeResolved = False
                End If

            Catch ex As Exception
                Log.WriteDebugEntry("Failed to translate " & Principal.Sid & " to principal name (using remote computer " &
                                    _ServerHostingShare & ") : " & ex.Message.Trim & " - Encountered on directory: " & DirectoryPath & " - this error will not be shown again for this SID")
            End Try

            'Just in case we fail to get a successful SID lookup using the remote system

            If ResolvedPrincipal Is Nothing Then
                ' Reached when the remote translation was skipped, threw, or returned Nothing. A
                ' second failure leaves NameCannotBeResolved True.
                Try
                    Log.WriteDebugEntry("Could not translate SID to principal name using remote computer, so attempting local translation")
                    ResolvedPrincipal = NativeSecurity.TranslateSidToPrincipal(New SecurityIdentifier(Principal.Sid))
                    Principal.NameCannotBeResolved = False
                Catch ex As Exception
                    Log.WriteDebugEntry("Failed to translate " & Principal.Sid & " to principal name: " & ex.Message.Trim & " - Encountered on directory: " & DirectoryPath & " - this error will not be shown again for this SID")
                    ' Only the local failure is reported through ErrorCallback; a remote failure
                    ' followed by local success is only logged. When caching is on, the fallback
                    ' principal is cached below, so later lookups of the same SID hit the cache
                    ' and raise no further error.
                    ErrorCallback.Invoke(New ErrorDetails(Now.ToString, "Failed to translate " & Principal.Sid & " to NT account name: " & ex.Message.Trim &
                                                          " - this error will not be shown again for this SID", ErrorDetails.ErrorSeverity.Warning, DirectoryPath))
                End Try
            End If

            'Get the SID details from the principal returned by the external lookup
            If Principal.NameCannotBeResolved = False Then

                Log.WriteDebugEntry("SID lookup successful. SID = " & ResolvedPrincipal.Sid.Value & ", Name = " & ResolvedPrincipal.Domain & "\" &
                                    ResolvedPrincipal.Name & ", Type = " & ResolvedPrincipal.Type.ToString)

                Dim NewDetails As SecurityPrincipalDetails = Nothing

                Try
                    ' GetPrincipalDetails does the expensive work: account details, group members
                    ' and the directory search. If it throws, the failure is reported and the
                    ' basic name from translation is still used below.
                    NewDetails = GetPrincipalDetails(ResolvedPrincipal, DirectoryPath, GetGroupMembers, NestedGroupMemberSids)
                Catch ex As Exception
                    Log.WriteDebugEntry("Failed to get additional details for " & Principal.Sid & " to principal name: " & ex.Message.Trim & " - Encountered on directory: " & DirectoryPath & " - this error will not be shown again for this SID")
                    ErrorCallback.Invoke(New ErrorDetails(Now.ToString, "Failed to translate " & Principal.Sid & " to NT account name: " & ex.Message.Trim & " - this error will not be shown again for this SID",
                                                          ErrorDetails.ErrorSeverity.Warning, DirectoryPath))
                End Try

                If NewDetails IsNot Nothing Then
                    ' The fresh object replaces the caller's, discarding anything the caller had
                    ' set on the old one besides what GetPrincipalDetails fills in again.
                    Principal = NewDetails
                Else
                    'if here then failed to get additional details
                    'Gather whatever we can from the SID lookup
                    If Not String.IsNullOrEmpty(ResolvedPrincipal.Domain) Then
                        Principal.PrincipalName = ResolvedPrincipal.Domain & "\" & ResolvedPrincipal.Name
                    Else
                        Principal.PrincipalName = ResolvedPrincipal.Name
                    End If
                    Principal.DisplayName = Principal.PrincipalName
                End If

            Else
                'if here then failed to get even basic details due to SID lookup failure
                Principal.PrincipalName = Principal.Sid
                ' Both names become the SID string, e.g. S-1-5-21-1-2-3-1105, so the node still
                ' shows something and name filters compare against the SID.
                Principal.DisplayName = Principal.Sid
                ' Unknown carries into the node's Type in GetPermissionsNodes, which the
                ' PrincipalType filter reports as "unknown".
                Principal.Type = SecurityPrincipalDetails.PrincipalType.Unknown
                Log.WriteDebugEntry("Can't get principal details for SID " & Principal.Sid & " as the SID could not be resolved to a security principal name")
            End If

            'Add the principal to the cache
            If CachePrincipalDetails = True Then

                ' Both caches are written under this one Shared lock, including the per-instance
                ' builtin cache.
                SyncLock _PrincipalDetailsCacheLock

                    ' Builtin SIDs go to the per-instance cache. Everything else, including
                    ' failures with Type Unknown, goes to the Shared cache.
                    If Principal.Sid.StartsWith(BUILTIN_SID_AUTHORITY) Then
                        If Not _LocalBuiltinPrincipalCache.ContainsKey(Principal.Sid) Then
                            _LocalBuiltinPrincipalCache.Add(Principal.Sid, Principal)
                        End If
                    Else
                        If Not _PrincipalDetailsCache.ContainsKey(Principal.Sid) Then
                            _PrincipalDetailsCache.Add(Principal.Sid, Principal)
                        End If
                    End If

                End SyncLock

            End If

        End If

    End Sub

#End Region

#Region "Permissions ACL processing"

    ''' <summary>
    ''' Builds one permission node per access rule of CurrentNode's folder, covering explicit and
    ''' inherited rules with their SIDs unresolved. It resolves each rule's principal through
    ''' LookupSidDetails, maps the rights and inheritance flags, optionally attaches group member
    ''' children, merges rules that differ only in apply-to scope, and returns the list sorted. It
    ''' also sets CurrentNode.IsInherited and CurrentNode.Owner as side effects. Exceptions from
    ''' reading the ACL propagate to RecursiveGetPermissions, which shows an error node instead.
    ''' </summary>
    Private Function GetPermissionsNodes(CurrentNode As PermissionsTreeNode, RootPath As String) As ObjectModel.ObservableCollection(Of PermissionsTreeNode)

        ' FullPath is the real path stored on nodes and used for relative paths. The ACL itself is
        ' read through SubstitutePath, the alias used when the real path is too long.
        Dim DirectoryPath As String = CurrentNode.FullPath

        'Run the search
        Dim PermissionsList As New SortableObservableCollection(Of PermissionsTreeNode)

        ' Only the Access and Owner sections are requested, which is enough for the rules and the
        ' owner. If the folder cannot be read this throws to the caller.
        Dim ACL As DirectorySecurity = New DirectoryInfo(CurrentNode.SubstitutePath).GetAccessControl(AccessControlSections.Access Or AccessControlSections.Owner)

        'Check for inheritance
        Try
            Log.WriteDebugEntry("Checking if ACL is protected")
            ' A protected ACL blocks inheritance from the parent. The folder's IsInherited becomes
            ' the value RecursiveGetPermissions returns, which its parent uses to count the
            ' children that do not inherit.
            If ACL.AreAccessRulesProtected = True Then
                Log.WriteDebugEntry("ACL is protected, so inheritance is disabled")
                CurrentNode.IsInherited = False
            Else
                Log.WriteDebugEntry("ACL is not protected, so inheritance is enabled")
                CurrentNode.IsInherited = True
            End If
        Catch ex As Exception
            Log.WriteDebugEntry("Error checking to see if ACL is protected: " & ex.Message)
        End Try

        ' "Unknown" is kept when GetOwner is off. If translation throws after the owner was read,
        ' the SID string is kept instead.
        Dim DirectoryOwner As String = "Unknown"
        If Settings.GetOwner = True Then
            Try
                Dim Owner As SecurityIdentifier = ACL.GetOwner(GetType(SecurityIdentifier))
                DirectoryOwner = Owner.Value
                Dim Principal As NativeSecurity.SecurityPrincipalInfo = Nothing
                ' The owner lookup follows the same local-or-remote choice as LookupSidDetails,
                ' but without the local fallback or caching.
                If UseLocalMachineForSidLookups = True Then
                    Principal = NativeSecurity.TranslateSidToPrincipal(Owner)
                Else
                    Principal = NativeSecurity.TranslateSidToPrincipal(Owner, _ServerHostingShare)
                End If
                If String.IsNullOrEmpty(Principal.Domain) Then
                    DirectoryOwner = Principal.Name
                Else
                    DirectoryOwner = Principal.Domain & "\" & Principal.Name
                End If
            Catch ex As Exception
                ErrorCallback.Invoke(New ErrorDetails(Now.ToString, "Error getting owner: " & ex.Message, ErrorDetails.ErrorSeverity.MinorError, CurrentNode.FullPath))
            End Try
        End If

        ' Every permission node created below copies this owner string.
        CurrentNode.Owner = DirectoryOwner

        'Get the permissions
        For Each Permission As FileSystemAccessRule In ACL.GetAccessRules(True, True, GetType(SecurityIdentifier))

            'Create the permissions node
            Dim NewPermission As New PermissionsTreeNode With {.FullPath = DirectoryPath, .IsPermissionsNode = True, .FilterStatus = FilterItem.FilterMatchStatus.CheckingFilter, .Type = PermissionsTreeNode.PermissionsTreeNodeType.Unknown}

            'Get the relative path
            Dim RelativePath As String = DirectoryPath.Remove(0, RootPath.Length)

            ' Example: RootPath C:\Data and folder C:\Data\Sub give \Sub. For the root folder
            ' itself the remainder is empty and becomes \.
            If RelativePath.StartsWith("\") = False Then
                RelativePath = "\" & RelativePath
            End If

            NewPermission.RelativePath = RelativePath

            'Add the SID/NTAccount name
            NewPermission.Principal.Sid = Permission.IdentityReference.Value

            'Get the owner
            NewPermission.Owner = DirectoryOwner

            'Create a generic list to hold nested child group entries
            Dim NestedChildGroupSids As New List(Of String)

            ' NewPermission.Principal is passed ByRef, so after the call the node may hold a
            ' cached object that other nodes share. The nested-SID list is new for each rule, so a
            ' group reached through two rules is expanded once for each.
            LookupSidDetails(NewPermission.Principal, DirectoryPath, GetGroupMembers, NestedChildGroupSids)

            ' The node's Type mirrors the principal type (User, Group, DisabledUser and so on),
            ' which the PrincipalType and AccountDisabled filters read.
            NewPermission.Type = NewPermission.Principal.Type

            'Add the allow or deny flag
            NewPermission.AllowOrDeny = (Permission.AccessControlType = AccessControlType.Allow)

            'Check for is inherited
            If Permission.IsInherited = True Then
                NewPermission.IsInherited = True
                ' The prefix is written first and the display name appended at the end, giving for
                ' example "[Inherited] Administrators".
                NewPermission.DisplayText = "[Inherited] "
            End If

            'Add the permissions information
            Dim Permissions As FileSystemRights = Permission.FileSystemRights

            'Strip out any NT generic rights and map them to file system rights
            '   If the permissions are -1 then this is normally equal to full control
            If Permissions = -1 Then
                ' A mask of -1 has every bit set, all four generic bits included, and is taken as
                ' FullControl rather than mapped.
                Permissions = FileSystemRights.FullControl
            Else
                ' Example: GENERIC_READ alone is 0x80000000; mapping adds 0x120089, giving
                ' 0x80120089.
                Permissions = Permissions Or PermissionsReporter.MapGenericRightsToFileSystemRights(Permissions)
                ' Continuing the example: the left shift by 8 gives 0x12008900, dropping the top
                ' byte that held the generic bits, and the right shift by 8 gives 0x120089, the
                ' FILE_GENERIC_READ value.
                Permissions = Permissions << 8  'to strip the high order 8 bits
                Permissions = Permissions >> 8
            End If

            NewPermission.Permissions = Permissions

            ' The branches are tested in order and the first match wins. Combinations not listed,
            ' such as no inheritance flags with a non-zero propagation flag, leave ApplyTo at its
            ' default. Container and object inherit without InheritOnly cover the folder and both
            ' kinds of children: 7.
            If (Permission.InheritanceFlags And InheritanceFlags.ContainerInherit) = InheritanceFlags.ContainerInherit _
            AndAlso (Permission.InheritanceFlags And InheritanceFlags.ObjectInherit) = InheritanceFlags.ObjectInherit _
            AndAlso (Permission.PropagationFlags And PropagationFlags.InheritOnly) <> PropagationFlags.InheritOnly Then
                NewPermission.ApplyTo = ApplyToOption.ThisFolderSubFoldersAndFiles
            ElseIf Permission.InheritanceFlags = InheritanceFlags.ContainerInherit _
            AndAlso (Permission.PropagationFlags And PropagationFlags.InheritOnly) <> PropagationFlags.InheritOnly Then
                ' ContainerInherit alone without InheritOnly: this folder and subfolders, 3.
                NewPermission.ApplyTo = ApplyToOption.ThisFolderAndSubFolders
            ElseIf Permission.InheritanceFlags = 0 _
            AndAlso Permission.PropagationFlags = 0 Then
                ' No inheritance and no propagation flags: the rule applies only here, 1.
                NewPermission.ApplyTo = ApplyToOption.ThisFolderOnly
            ElseIf Permission.InheritanceFlags = InheritanceFlags.ObjectInherit _
            AndAlso (Permission.PropagationFlags And PropagationFlags.InheritOnly) <> PropagationFlags.InheritOnly Then
                ' ObjectInherit alone without InheritOnly: this folder and files, 5.
                NewPermission.ApplyTo = ApplyToOption.ThisFolderAndFiles
            ElseIf (Permission.InheritanceFlags And InheritanceFlags.ContainerInherit) = InheritanceFlags.ContainerInherit _
            AndAlso (Permission.InheritanceFlags And InheritanceFlags.ObjectInherit) = InheritanceFlags.ObjectInherit _
            AndAlso (Permission.PropagationFlags And PropagationFlags.InheritOnly) = PropagationFlags.InheritOnly Then
                ' With InheritOnly the folder itself drops out: both inherit flags give 6,
                ' container inherit alone gives 2 and object inherit alone gives 4.
                NewPermission.ApplyTo = ApplyToOption.SubFoldersAndFilesOnly
            ElseIf Permission.InheritanceFlags = InheritanceFlags.ContainerInherit _
            AndAlso (Permission.PropagationFlags And PropagationFlags.InheritOnly) = PropagationFlags.InheritOnly Then
                NewPermission.ApplyTo = ApplyToOption.SubFoldersOnly
            ElseIf Permission.InheritanceFlags = InheritanceFlags.ObjectInherit _
            AndAlso (Permission.PropagationFlags And PropagationFlags.InheritOnly) = PropagationFlags.InheritOnly Then
                NewPermission.ApplyTo = ApplyToOption.FilesOnly
            End If

            'Finalise the node by adding the display text
            NewPermission.DisplayText &= NewPermission.Principal.DisplayName

            'Add child groupmembers if this is a group and we are expanding groups
            If Settings.ExpandGroups = True Then
                ' Uses Settings.ExpandGroups rather than the GetGroupMembers property, so members
                ' fetched only because a filter needs them are not shown as child nodes. Nested
                ' members are flattened into the same child list by AddGroupMemberNodes.
                AddGroupMemberNodes(NewPermission, NewPermission.Principal.PrincipalName, NewPermission.Principal.GroupMembers, "[Direct Member] ", DirectoryPath)
                If Settings.GetPrimaryGroupMembers = True Then
                    AddGroupMemberNodes(NewPermission, NewPermission.Principal.PrincipalName, NewPermission.Principal.PrimaryGroupMembers, "[Primary Member] ", DirectoryPath)
                End If
                ' Children is rebuilt from a sorted copy, so member nodes appear in the order
                ' given by PermissionsTreeNode's comparison rather than in fetch order.
                Dim NewList = NewPermission.Children.ToList
                NewList.Sort()
                NewPermission.Children = New ObjectModel.ObservableCollection(Of PermissionsTreeNode)(NewList)
            End If

            'Add the permissions node to the list after first checking that it does not
            'duplicate an existing entry for the same account but with a different
            'apply to setting
            Dim IsUnique As Boolean = True

            ' Two rules count as the same when inheritance, rights mask, SID and allow/deny all
            ' match. The apply-to scope is left out so that rules split by scope can be merged.
            For Each PermissionEntry In PermissionsList
                If PermissionEntry.IsInherited = NewPermission.IsInherited _
                AndAlso PermissionEntry.Permissions = NewPermission.Permissions _
                AndAlso PermissionEntry.Principal.Sid = NewPermission.Principal.Sid _
                AndAlso PermissionEntry.AllowOrDeny = NewPermission.AllowOrDeny Then
                    IsUnique = False
                    ' ApplyToOption is a flag set, so ORing joins the scopes. A ThisFolderOnly (1)
                    ' rule and a SubFoldersAndFilesOnly (6) rule for the same account become one
                    ' node with 7, ThisFolderSubFoldersAndFiles.
                    PermissionEntry.ApplyTo = PermissionEntry.ApplyTo Or NewPermission.ApplyTo
                    Exit For
                End If
            Next

            ' Only the first of a set of duplicate rules becomes a node; any member children built
            ' for a later duplicate are discarded with it.
            If IsUnique = True Then
                PermissionsList.Add(NewPermission)
            End If

            NestedChildGroupSids = Nothing

        Next

        Try
            ' Sort uses PermissionsTreeNode's comparison. A failure there is only logged, and the
            ' list is returned in ACL order.
            PermissionsList.Sort()
        Catch ex As Exception
            Log.WriteDebugEntry("Error sorting permissions list: " & ex.Message)
        End Try

        Return PermissionsList

    End Function

#End Region

#Region "Recursive Permissions Enumeration"

    ''' <summary>
    ''' Adds one child node per member to RootNode, copying the parent rule's rights, relative path,
    ''' inheritance, allow/deny and apply-to so each member row can be filtered and listed like the
    ''' rule itself. Nested members are not placed under their own group's node: the recursive call
    ''' passes the same RootNode, so every level ends up as siblings, with FromGroup naming the
    ''' group each came from. The top-level callers pass MemberList without a Nothing test; only the
    ''' nested call checks it.
    ''' </summary>
    Private Sub AddGroupMemberNodes(RootNode As PermissionsTreeNode, ParentGroup As String, MemberList As List(Of SecurityPrincipalDetails), MemberPrefix As String, DirectoryPath As String)

        For Each Member In MemberList

            ' Set inside the loop, so a group with no members leaves the node's expansion state
            ' untouched.
            RootNode.IsExpanded = AutoExpandGroups

            ' The prefix, such as "[Direct Member] ", goes in front of the member's display name.
            Dim MemberNode As New PermissionsTreeNode(MemberPrefix & Member.DisplayName, DirectoryPath, PermissionsTreeNode.PermissionsTreeNodeType.Unknown, True)

            ' FromGroup records the group whose list held this member; for nested levels that is
            ' the member group, not the group granted access.
            MemberNode.FromGroup = ParentGroup
            MemberNode.Type = Member.Type
            MemberNode.Parent = RootNode
            MemberNode.RelativePath = RootNode.RelativePath
            MemberNode.Permissions = RootNode.Permissions
            MemberNode.FilterStatus = FilterItem.FilterMatchStatus.CheckingFilter
            MemberNode.Principal = Member
            ' This writes to the member object in the list, which is the object held in the
            ' group's member list and, with group caching on, in GroupMemberCache as well.
            MemberNode.Principal.ParentGroupName = ParentGroup
            MemberNode.IsInherited = RootNode.IsInherited
            MemberNode.AllowOrDeny = RootNode.AllowOrDeny
            MemberNode.ApplyTo = RootNode.ApplyTo

            'Recurse into child group members as required
            If Settings.GetNestedGroupMembers = True _
            AndAlso Member.GroupMembers IsNot Nothing Then
                ' Runs before the member's own node is added, so nested members enter Children
                ' ahead of their group; GetPermissionsNodes sorts the children afterwards.
                AddGroupMemberNodes(RootNode, Member.PrincipalName, Member.GroupMembers, "[Nested Member] ", DirectoryPath)
            End If

            RootNode.Children.Add(MemberNode)

        Next

    End Sub

    ''' <summary>
    ''' Case-insensitive test against every entry of Settings.ExcludedDirectories. A DirectoryName
    ''' entry matches the last path segment anywhere in the tree, so Temp skips both D:\A\temp and
    ''' D:\B\Temp. Any other entry type must equal the whole path, so D:\A\Temp does not match
    ''' D:\A\Temp\ with a trailing backslash. The caller passes the real path, not the substitute
    ''' path.
    ''' </summary>
    Private Shared Function DirectoryIsExcluded(DirectoryPath As String) As Boolean
        For Each ExcludedDir In Settings.ExcludedDirectories
            If ExcludedDir.Type = ExcludedDirectory.ExcludedDirectoryType.DirectoryName Then
                If String.Compare(Path.GetFileName(DirectoryPath), ExcludedDir.Path, True) = 0 Then
                    Return True
                End If
            Else
                If String.Compare(DirectoryPath, ExcludedDir.Path, True) = 0 Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Builds a new SecurityPrincipalDetails from the translated SID: name and display name from
    ''' the domain and account, and a type from the SID type and a few well-known SIDs. Only if
    ''' account details, group empty state or group members are wanted does it query the machine
    ''' context of _ServerHostingShare and, for SIDs not found there, Active Directory. Failures in
    ''' those extra queries are reported through ErrorCallback and the partly filled object is still
    ''' returned, so callers get at least the name and type.
    ''' </summary>
    Private Function GetPrincipalDetails(PrincipalBasicInfo As NativeSecurity.SecurityPrincipalInfo, CurrentDirectoryPath As String, GetGroupMembers As Boolean, NestedGroupSids As List(Of String)) As SecurityPrincipalDetails

        'First get the details from the SID
        Dim NewPrincipal As New SecurityPrincipalDetails With {.Sid = PrincipalBasicInfo.Sid.Value,
                                                               .NameCannotBeResolved = False
                                                               }

        If Not String.IsNullOrEmpty(PrincipalBasicInfo.Domain) Then
            NewPrincipal.DomainNetbiosName = PrincipalBasicInfo.Domain
            NewPrincipal.PrincipalName = PrincipalBasicInfo.Domain & "\" & PrincipalBasicInfo.Name
        Else
            NewPrincipal.PrincipalName = PrincipalBasicInfo.Name
        End If
        ' The display name is the part after the first backslash, user1 in the example; local or
        ' directory account details may replace it later.
        If NewPrincipal.PrincipalName.Contains("\") Then
            NewPrincipal.DisplayName = NewPrincipal.PrincipalName.Split("\"c)(1)
        Else
            NewPrincipal.DisplayName = NewPrincipal.PrincipalName
        End If
        ' Computer, group and user SID types map directly; every other SID type becomes Other
        ' until the well-known overrides below.
        If PrincipalBasicInfo.Type = NativeSecurity.SecurityPrincipalInfo.SidType.SidTypeComputer Then
            NewPrincipal.Type = SecurityPrincipalDetails.PrincipalType.Computer
        ElseIf PrincipalBasicInfo.Type = NativeSecurity.SecurityPrincipalInfo.SidType.SidTypeGroup Then
            NewPrincipal.Type = SecurityPrincipalDetails.PrincipalType.Group
        ElseIf PrincipalBasicInfo.Type = NativeSecurity.SecurityPrincipalInfo.SidType.SidTypeUser Then
            'This may get set to DisabledUser when the account details are retrieved
            NewPrincipal.Type = SecurityPrincipalDetails.PrincipalType.User
        Else
            NewPrincipal.Type = SecurityPrincipalDetails.PrincipalType.Other
        End If

        'Do this here for speed and because this is a known entity
        If PrincipalBasicInfo.Sid.IsWellKnown(WellKnownSidType.LocalSystemSid) Then
            ' Well-known SIDs are typed here without any lookup, whatever the translated SID type
            ' said: the system, creator owner, network service and local service accounts as
            ' users, and Everyone as a group.
            NewPrincipal.Type = SecurityPrincipalDetails.PrincipalType.User
        ElseIf PrincipalBasicInfo.Sid.IsWellKnown(WellKnownSidType.WorldSid) Then
            NewPrincipal.Type = SecurityPrincipalDetails.PrincipalType.Group
        ElseIf PrincipalBasicInfo.Sid.IsWellKnown(WellKnownSidType.CreatorOwnerSid) Then
            NewPrincipal.Type = SecurityPrincipalDetails.PrincipalType.User
        ElseIf PrincipalBasicInfo.Sid.IsWellKnown(WellKnownSidType.NetworkServiceSid) Then
            NewPrincipal.Type = SecurityPrincipalDetails.PrincipalType.User
        ElseIf PrincipalBasicInfo.Sid.IsWellKnown(WellKnownSidType.LocalServiceSid) Then
            NewPrincipal.Type = SecurityPrincipalDetails.PrincipalType.User
        End If

        'Get the other details
        'Note: It is very important here to use the AccountManagement.Principal class as 
        'DirectoryEntry or native Active Directory methods and properties will not
        'handle local machine account principal properly unless DirectoryEntry is bound
        'to the local machine with computer class WinNt:// where the method and property
        'syntax is different

        If Settings.GetAccountDetails = True _
        Or GetGroupEmptyState = True _
        Or GetGroupMembers = True Then

            'Check to see if the SID is that of a machine account
            'When checking to see if this is a local account, we use ServerHostingShare
            'to determine the machine because the path being reported on may be a UNC
            'path referring to a share hosted on another machine
            Dim LocalPrincipal As Principal = Nothing
            ' Stays False unless the machine context finds the SID. The domain search below runs
            ' only while it is False.
            Dim IsLocalAccount As Boolean = False

            Try
                ' The machine checked is the share's host when one is known, otherwise this
                ' machine. Alternative credentials are used only for a remote host.
                If String.IsNullOrWhiteSpace(_ServerHostingShare) Then
                    LocalPrincipal = Principal.FindByIdentity(New PrincipalContext(ContextType.Machine), IdentityType.Sid, NewPrincipal.Sid)
                ElseIf String.IsNullOrEmpty(Settings.AltCredentialsUsername) Then
                    LocalPrincipal = Principal.FindByIdentity(New PrincipalContext(ContextType.Machine, _ServerHostingShare), IdentityType.Sid, NewPrincipal.Sid)
                Else
                    LocalPrincipal = Principal.FindByIdentity(New PrincipalContext(ContextType.Machine, _ServerHostingShare, Settings.AltCredentialsUsername,
                                                                                   Settings.AltCredentialsPassword), IdentityType.Sid, NewPrincipal.Sid)
                End If
            Catch ex As Exception
                Log.WriteDebugEntry("Error checking to see if " & NewPrincipal.PrincipalName & " (" & NewPrincipal.Sid & ") is a local account: " & ex.Message)
            End Try

            'If we are getting account details and this principal is a group from the builtin authority
            'then it has builtin scope
            If Settings.GetAccountDetails = True AndAlso
            PrincipalBasicInfo.Type = NativeSecurity.SecurityPrincipalInfo.SidType.SidTypeGroup AndAlso
            PrincipalBasicInfo.Sid.Value.StartsWith(BUILTIN_SID_AUTHORITY) Then
                ' Builtin scope comes from the SID prefix alone, so it is set even when the
                ' machine lookup failed.
                NewPrincipal.GroupScope = GroupScopeOption.Builtin
            End If

            ' FindByIdentity returns Nothing when the context holds no principal with this SID; an
            ' exception above has the same effect.
            If LocalPrincipal IsNot Nothing Then

                Log.WriteDebugEntry("This is a local account")

                IsLocalAccount = True

                ' Records which host a builtin principal belongs to, since the same builtin SID
                ' names a different group on each machine.
                If PrincipalBasicInfo.Sid.Value.StartsWith(BUILTIN_SID_AUTHORITY) AndAlso Not String.IsNullOrEmpty(_ServerHostingShare) Then
                    NewPrincipal.BuiltinComputerName = _ServerHostingShare
                End If

                'Get the other principal details if required
                If Settings.GetAccountDetails = True Then

                    ' The local display name is copied only for account-domain and builtin SIDs;
                    ' well-known SIDs keep the translated name.
                    If PrincipalBasicInfo.Sid.Value.StartsWith(DOMAIN_SID_AUTHORITY) OrElse
                    PrincipalBasicInfo.Sid.Value.StartsWith(BUILTIN_SID_AUTHORITY) Then
                        If Not String.IsNullOrEmpty(LocalPrincipal.DisplayName) Then NewPrincipal.DisplayName = LocalPrincipal.DisplayName
                    End If

                    'Always set the description if we are getting account details
                    If Not String.IsNullOrEmpty(LocalPrincipal.Description) Then NewPrincipal.Description = LocalPrincipal.Description

                    'Check the disabled flag for local users
                    If PrincipalBasicInfo.Type = NativeSecurity.SecurityPrincipalInfo.SidType.SidTypeUser Then

                        Try

                            ' The disabled bit is read from the machine account's UserFlags. This
                            ' covers local users only, since domain users go through the Active
                            ' Directory branch.
                            Using LocalDE As DirectoryEntry = CType(LocalPrincipal.GetUnderlyingObject, DirectoryEntry)

                                Const ADS_UF_ACCOUNTDISABLE = 2

                                ' Example: UserFlags 0x202 has bit 0x2 set, so the user becomes
                                ' DisabledUser; 0x200 leaves it as User.
                                If (CInt(LocalDE.Properties("UserFlags").Value) And ADS_UF_ACCOUNTDISABLE) = ADS_UF_ACCOUNTDISABLE Then
                                    NewPrincipal.Type = SecurityPrincipalDetails.PrincipalType.DisabledUser
                                End If

                            End Using

                        Catch ex As Exception
                            Log.WriteDebugEntry("Failed to determine disabled state for local user account " & NewPrincipal.PrincipalName & " due to the following error: " & ex.Message.Trim)
                            ErrorCallback.Invoke(New ErrorDetails(Now.ToString, "Failed to determine disabled state for local account " _
                                                                  & NewPrincipal.PrincipalName & " due to the following error: " & ex.Message.Trim,
                                                                  ErrorDetails.ErrorSeverity.MinorError, CurrentDirectoryPath))
                        End Try

                    End If

                End If

                'Add group members for local groups
                If NewPrincipal.Type = SecurityPrincipalDetails.PrincipalType.Group Then

                    ' Only account-domain and builtin local groups are expanded, and their members
                    ' are read through the group's Members method rather than through a directory
                    ' search.
                    If PrincipalBasicInfo.Sid.Value.StartsWith(DOMAIN_SID_AUTHORITY) OrElse
                    PrincipalBasicInfo.Sid.Value.StartsWith(BUILTIN_SID_AUTHORITY) Then

                        'Get the group members
                        If GetGroupMembers = True Then
                            Try
                                Log.WriteDebugEntry("Getting members from " & LocalPrincipal.Name)
                                ' Each enumerated member is a native directory object, which is
                                ' wrapped in a DirectoryEntry so that its objectSid can be read.
                                Dim LocalMembers = CType(LocalPrincipal.GetUnderlyingObject, DirectoryEntry).Invoke("Members", Nothing)
                                For Each LocalMember In LocalMembers
                                    Try
                                        Log.WriteDebugEntry("Processing new group member")
                                        Using LocalDE As New DirectoryEntry(LocalMember)
                                            Log.WriteDebugEntry("Getting SID from member " & LocalDE.Name)
                                            ' Members without an objectSid property are reported
                                            ' and skipped; the loop carries on with the next
                                            ' member.
                                            If LocalDE.Properties.Contains("objectSid") Then
                                                Log.WriteDebugEntry("Found SID. Performing lookup")
                                                ' objectSid holds the binary SID; converting it to
                                                ' its string form gives the key that every cache
                                                ' uses.
                                                Dim MemberDetails = New SecurityPrincipalDetails With {.Sid = (New SecurityIdentifier(CType(LocalDE.Properties("objectSid").Value, Byte()), 0)).Value}
                                                ' Passing GetNestedGroupMembers as the get-members
                                                ' flag means that a member which is itself a group
                                                ' is expanded only when nested expansion is wanted.
                                                LookupSidDetails(MemberDetails, CurrentDirectoryPath, GetNestedGroupMembers, NestedGroupSids)
                                                Log.WriteDebugEntry("Finished looking up SID details. Adding member to group membership list")
                                                NewPrincipal.GroupMembers.Add(MemberDetails.ShallowCopy)
                                            Else
                                                'if here then this is a foreign security principal probably
                                                Log.WriteDebugEntry("Unable to get SID from local group member " & LocalMember.ToString)
                                                ErrorCallback.Invoke(New ErrorDetails(Now.ToString, "Unable to get SID from local group member " & LocalMember.ToString,
                                                                                      ErrorDetails.ErrorSeverity.MinorError, CurrentDirectoryPath))
                                            End If
                                        End Using
                                    Catch ex As Exception
                                        Log.WriteDebugEntry("Failed to get details from local group member from group " & LocalPrincipal.Name &
                                                            " due to the following error: " & ex.Message.Trim)
                                        ErrorCallback.Invoke(New ErrorDetails(Now.ToString, "Failed to get details from local group member from group " _
                                                                              & LocalPrincipal.Name & " due to the following error: " & ex.Message.Trim,
                                                                              ErrorDetails.ErrorSeverity.MinorError, CurrentDirectoryPath))
                                    End Try
                                Next
                                Log.WriteDebugEntry("Successfully finished processing group members from group " & LocalPrincipal.Name)
                            Catch ex As Exception
                                Log.WriteDebugEntry("Failed to get group members from local group" & NewPrincipal.PrincipalName & " due to the following error: " & ex.Message.Trim)
                                ErrorCallback.Invoke(New ErrorDetails(Now.ToString, "Failed to get group members from local group " _
                                                                      & NewPrincipal.PrincipalName & " due to the following error: " & ex.Message.Trim, ErrorDetails.ErrorSeverity.MinorError, CurrentDirectoryPath))
                            End Try
                        End If

                        'Get the empty state for the group
                        If GetGroupEmptyState = True Then
                            Try
                                Using LocalDE As DirectoryEntry = CType(LocalPrincipal.GetUnderlyingObject, DirectoryEntry)
                                    ' This call passes True where the domain branch passes False.
                                    ' The empty state stays unset if the check throws.
                                    NewPrincipal.IsEmptyGroup = DomainSearcher.IsGroupEmpty(LocalDE, True)
                                End Using
                            Catch ex As Exception
                                Log.WriteDebugEntry("Failed to determine number of group members in group" & NewPrincipal.PrincipalName & " due to the following error: " & ex.Message.Trim)
                                ErrorCallback.Invoke(New ErrorDetails(Now.ToString, "Failed to determine number of group members in group " _
                                                                      & NewPrincipal.PrincipalName & " due to the following error: " & ex.Message.Trim, ErrorDetails.ErrorSeverity.MinorError, CurrentDirectoryPath))
                            End Try
                        End If

                    End If

                End If

            End If

            'If it is a domain SID then use Active Directory search methods to get the other details
            If IsLocalAccount = False AndAlso Not String.IsNullOrEmpty(PrincipalBasicInfo.Domain) AndAlso PrincipalBasicInfo.Sid.Value.StartsWith(DOMAIN_SID_AUTHORITY) Then

                ' Reached only for SIDs not found on the machine that have a translated domain and
                ' the S-1-5-21 prefix. Builtin and well-known SIDs never reach the directory
                ' search.
                Log.WriteDebugEntry("Account " & NewPrincipal.PrincipalName & " could not be found on the local machine, searching domain...")
                'This code based on: http://stackoverflow.com/questions/11279249/adding-external-built-in-forest-users-to-an-ad-role-group
                Try
                    ' GetDomainRoot also writes the domain's DNS name into
                    ' NewPrincipal.DomainDnsName through its ByRef parameter when the domain is
                    ' known, before any bind is attempted.
                    Using RootDE As DirectoryEntry = GetDomainRoot(PrincipalBasicInfo.Domain, NewPrincipal.DomainDnsName)
                        Using Searcher As New DirectorySearcher(RootDE)

                            'Turn up page size for faster search
                            Searcher.PageSize = 1000

                            'Return the attributes that will give us the information we need
                            Searcher.PropertiesToLoad.AddRange(New String() {"cn", "sAMAccountType", "objectSid", "objectClass"})
                            'If we are getting account details then get disabled state and other attributes
                            If Settings.GetAccountDetails = True Then

                                ' The extra attributes are requested only when details are wanted.
                                ' Without them, displayName, userAccountControl and groupType are
                                ' absent from the result, so the disabled check and the group
                                ' scope are skipped.
                                Searcher.PropertiesToLoad.AddRange(New String() {"displayName", "name", "description", "userAccountControl", "groupType"})

                            End If

                            'Query on the SID and the SID history
                            Dim SidBuilder As New System.Text.StringBuilder
                            ' BinaryLength is the SID's byte count, so the array holds exactly the
                            ' binary SID.
                            Dim SidBinary(0 To PrincipalBasicInfo.Sid.BinaryLength - 1) As Byte
                            PrincipalBasicInfo.Sid.GetBinaryForm(SidBinary, 0)
                            'convert to octets to build the search picture, e.g. \01\02\03\04
                            For ByteIndex = 0 To SidBinary.Length - 1
                                ' Each byte becomes a backslash and two hex digits, the form LDAP
                                ' filters use for binary values; bytes 1, 5 and 0 give \01\05\00.
                                SidBuilder.Append("\" & Hex(SidBinary(ByteIndex)).PadLeft(2, "0"c))
                            Next

                            ' Matching sidHistory as well finds an account that now carries this
                            ' SID only as history.
                            Searcher.Filter = "(|(objectSid=" & SidBuilder.ToString & ")(sidHistory=" & SidBuilder.ToString & "))"

                            'Log the search for debugging
                            Log.WriteDebugEntry("Searching domain " & NewPrincipal.DomainDnsName & " with LDAP filter: " & Searcher.Filter)

                            'Run the search
                            Using SearchResults As SearchResultCollection = Searcher.FindAll

                                'Where there is more than one result with the same SID (e.g. a foreign
                                'security principal with the same SID as the account object) prefer the
                                'regular object
                                Dim PrincipalSearchResult As SearchResult = Nothing

                                ' Thrown errors jump to the outer Catch, which reports them; the
                                ' principal keeps the name and type set earlier.
                                If SearchResults Is Nothing OrElse SearchResults.Count = 0 Then
                                    'Throw an exception to be handled by the outer try block
                                    Throw New ApplicationException("No object with a SID of " & PrincipalBasicInfo.Sid.Value & " could be found in the domain " & NewPrincipal.DomainDnsName)
                                ElseIf SearchResults.Count > 1 Then

                                    Log.WriteDebugEntry("Found more than one object with this SID, checking for foreign security principals...")

                                    ' The first result that is not a foreign security principal
                                    ' wins and ends the loop. If every result is a foreign
                                    ' security principal, the last one is used.
                                    For Each Result As SearchResult In SearchResults

                                        'Use the first object that is not a foreign security principal, otherwise
                                        'use the last foreign security principal found
                                        Dim IsForeignSecurityPrincipal As Boolean = False

                                        If Result.Properties.Contains("objectClass") Then
                                            For Each ObjectClass In Result.Properties("objectClass")
                                                If String.Equals(ObjectClass, "foreignSecurityPrincipal", StringComparison.OrdinalIgnoreCase) Then
                                                    IsForeignSecurityPrincipal = True
                                                    Exit For
                                                End If
                                            Next
                                        End If

                                        If IsForeignSecurityPrincipal = False Then
                                            Log.WriteDebugEntry("This object is not a foreign security principal so using this object as security principal")
                                            PrincipalSearchResult = Result
                                            Exit For
                                        Else
                                            Log.WriteDebugEntry("This object is a foreign security principal so using this object as security principal unless a regular security principal is found later in the loop")
                                            PrincipalSearchResult = Result
                                        End If

                                    Next

                                    'Throw an exception to be handled by the outer try block
                                    If PrincipalSearchResult Is Nothing Then
                                        Throw New ApplicationException("Multiple objects were found in the domain with the SID " & PrincipalBasicInfo.Sid.Value & " and it was impossible to determine which should be used")
                                    End If

                                Else
                                    ' With exactly one result, that result is used whatever its
                                    ' object class.
                                    PrincipalSearchResult = SearchResults(0)
                                End If

                                'the PrincipalSearchResult variable is always expected to be set at this point
                                'but check again just to be sure
                                If PrincipalSearchResult Is Nothing Then
                                    Throw New ApplicationException("No object with a SID of " & PrincipalBasicInfo.Sid.Value & " could be found in the domain " & NewPrincipal.DomainDnsName)
                                End If

                                'Check the account type to see if the user is a machine account
                                If NewPrincipal.Type = SecurityPrincipalDetails.PrincipalType.User _
                                AndAlso PrincipalSearchResult.Properties.Contains("sAMAccountType") _
                                AndAlso CInt(PrincipalSearchResult.Properties("sAMAccountType").Item(0)) = DomainSearcher.COMPUTER_SAM_TYPE Then
                                    ' A user-typed SID whose sAMAccountType equals
                                    ' DomainSearcher.COMPUTER_SAM_TYPE is reclassified as Computer
                                    ' before the disabled check, so a disabled one becomes
                                    ' DisabledComputer.
                                    NewPrincipal.Type = SecurityPrincipalDetails.PrincipalType.Computer
                                End If

                                'If we are getting account details then get disabled state and other attributes
                                If Settings.GetAccountDetails = True Then

                                    If PrincipalSearchResult.Properties.Contains("displayName") _
                                    AndAlso Not String.IsNullOrWhiteSpace(PrincipalSearchResult.Properties("displayName").Item(0)) Then
                                        ' displayName is preferred and name is the fallback; when
                                        ' both are missing or blank, the display name from
                                        ' translation stays.
                                        NewPrincipal.DisplayName = CStr(PrincipalSearchResult.Properties("displayName").Item(0)).Trim
                                    ElseIf PrincipalSearchResult.Properties.Contains("name") _
                                    AndAlso Not String.IsNullOrWhiteSpace(PrincipalSearchResult.Properties("name").Item(0)) Then
                                        NewPrincipal.DisplayName = CStr(PrincipalSearchResult.Properties("name").Item(0)).Trim
                                    End If

                                    If PrincipalSearchResult.Properties.Contains("description") Then
                                        NewPrincipal.Description = CType(PrincipalSearchResult.Properties("description").Item(0), String)
                                    End If

                                    If NewPrincipal.Type = SecurityPrincipalDetails.PrincipalType.User _
                                    OrElse NewPrincipal.Type = SecurityPrincipalDetails.PrincipalType.Computer Then
                                        If PrincipalSearchResult.Properties.Contains("userAccountControl") Then
                                            Const ADS_UF_ACCOUNTDISABLE = 2
                                            Dim AccountControl As Integer = CInt(PrincipalSearchResult.Properties("userAccountControl").Item(0))
                                            ' A userAccountControl of 0 is treated as unreadable
                                            ' and thrown to the outer Catch. Nothing after this
                                            ' point runs for the principal, though the names set
                                            ' above stay.
                                            If AccountControl = 0 Then Throw New ApplicationException("Unable to get disabled state for " & PrincipalBasicInfo.Name & " from Active Directory. This could be caused by insufficient permissions to query the userAccountControl attribute")
                                            ' Example: 514 And 2 = 2, so a user becomes
                                            ' DisabledUser; 512 And 2 = 0 leaves it enabled.
                                            If (AccountControl And ADS_UF_ACCOUNTDISABLE) = ADS_UF_ACCOUNTDISABLE Then
                                                If NewPrincipal.Type = SecurityPrincipalDetails.PrincipalType.User Then
                                                    NewPrincipal.Type = SecurityPrincipalDetails.PrincipalType.DisabledUser
                                                ElseIf NewPrincipal.Type = SecurityPrincipalDetails.PrincipalType.Computer Then
                                                    NewPrincipal.Type = SecurityPrincipalDetails.PrincipalType.DisabledComputer
                                                End If
                                            End If
                                        End If
                                    End If

                                End If

                                ' Members are fetched through GetAdGroupMembers with no
                                ' DirectoryEntry, so it opens one from this search result; RootDE
                                ' is passed for the primary group search.
                                If NewPrincipal.Type = SecurityPrincipalDetails.PrincipalType.Group Then

                                    'Get group members
                                    If GetGroupMembers = True Then GetAdGroupMembers(NewPrincipal, PrincipalSearchResult, Nothing, CurrentDirectoryPath, NestedGroupSids, RootDE)

                                    'Get the group scope
                                    If PrincipalSearchResult.Properties.Contains("groupType") Then
                                        Const ADS_GROUP_TYPE_BUILTIN_LOCAL_GROUP = &H1
                                        Const ADS_GROUP_TYPE_GLOBAL_GROUP = &H2
                                        Const ADS_GROUP_TYPE_DOMAIN_LOCAL_GROUP = &H4
                                        Const ADS_GROUP_TYPE_UNIVERSAL_GROUP = &H8

                                        Dim GroupScope As Integer = CInt(PrincipalSearchResult.Properties("groupType").Item(0))
                                        ' The And result is used directly as the condition, so any
                                        ' non-zero value counts as set. The bits are tested in the
                                        ' order builtin, global, domain local, universal, and the
                                        ' first one set decides. A groupType with none of the four
                                        ' bits leaves GroupScope unchanged.
                                        If (GroupScope And ADS_GROUP_TYPE_BUILTIN_LOCAL_GROUP) Then
                                            NewPrincipal.GroupScope = PermissionsReporter.GroupScopeOption.Builtin
                                        ElseIf (GroupScope And ADS_GROUP_TYPE_GLOBAL_GROUP) Then
                                            NewPrincipal.GroupScope = PermissionsReporter.GroupScopeOption.Global
                                        ElseIf (GroupScope And ADS_GROUP_TYPE_DOMAIN_LOCAL_GROUP) Then
                                            NewPrincipal.GroupScope = PermissionsReporter.GroupScopeOption.DomainLocal
                                        ElseIf (GroupScope And ADS_GROUP_TYPE_UNIVERSAL_GROUP) Then
                                            NewPrincipal.GroupScope = PermissionsReporter.GroupScopeOption.Universal
                                        End If

                                    End If

                                    'Get the empty state for the group
                                    If GetGroupEmptyState = True Then
                                        Try
                                            Using DE As DirectoryEntry = PrincipalSearchResult.GetDirectoryEntry
                                                NewPrincipal.IsEmptyGroup = DomainSearcher.IsGroupEmpty(DE, False)
                                            End Using
                                        Catch ex As Exception
                                            Log.WriteDebugEntry("Failed to determine number of group members in group" & NewPrincipal.PrincipalName & " due to the following error: " & ex.Message.Trim)
                                            ErrorCallback.Invoke(New ErrorDetails(Now.ToString, "Failed to determine number of group members in group " & NewPrincipal.PrincipalName &
                                                                                  " due to the following error: " & ex.Message.Trim, ErrorDetails.ErrorSeverity.Warning, CurrentDirectoryPath))
                                        End Try
                                    End If

                                End If

                            End Using

                        End Using

                    End Using
                Catch ex As Exception
                    ' Covers every failure of the domain branch, including an unknown domain, an
                    ' empty search and an unreadable userAccountControl.
                    Log.WriteDebugEntry("Failed to get account details from domain account " & NewPrincipal.PrincipalName & " due to the following error: " & ex.Message.Trim)
                    ErrorCallback.Invoke(New ErrorDetails(Now.ToString, "Failed to get account details for domain account " & NewPrincipal.PrincipalName & " due to the following error: " & ex.Message.Trim,
                                                          ErrorDetails.ErrorSeverity.MinorError, CurrentDirectoryPath))
                End Try

            End If
        End If

        Return NewPrincipal

    End Function

    ''' <summary>
    ''' Returns an LDAP DirectoryEntry for the root of the domain named by NetBiosDomainName and
    ''' writes that domain's DNS name to DnsDomainName. Domain controller information comes from
    ''' DomainDetailsCache or from NativeNetwork. On first use the method tests whether the domain
    ''' can be bound by DNS name, falling back to the domain controller's address, and it records
    ''' the outcome in the cached object's Flags so later calls skip the test. It throws
    ''' ApplicationException when no domain information exists. GetPrincipalDetails disposes the
    ''' returned entry with Using.
    ''' </summary>
    Private Function GetDomainRoot(NetBiosDomainName As String, ByRef DnsDomainName As String) As DirectoryEntry

        Dim DomainDetails As NativeNetwork.DomainControllerInfo

        ' The cache is read without the lock; only the add is locked, with a second ContainsKey so
        ' that two threads resolving the same domain add it once.
        If DomainDetailsCache.ContainsKey(NetBiosDomainName) Then
            DomainDetails = DomainDetailsCache(NetBiosDomainName)
        Else
            ' The share's host is passed along with the name. A Nothing result is cached too.
            DomainDetails = NativeNetwork.GetDomainControllerFromNetbiosDomainName(NetBiosDomainName, _ServerHostingShare)
            'This default flag contact type may change during the course of the processing of this report
            If DomainDetails IsNot Nothing Then DomainDetails.Flags = DomainContactType.NotTested
            'Domain information very rarely changes so a classwide cache is used
            'to save numerous calls to Win32 to get information for every object
            'in the scanned permissions tree
            SyncLock _DomainDetailsCacheLock
                If Not DomainDetailsCache.ContainsKey(NetBiosDomainName) Then
                    DomainDetailsCache.Add(NetBiosDomainName, DomainDetails)
                End If
            End SyncLock

        End If

        If DomainDetails IsNot Nothing Then

            Log.WriteDebugEntry("DNS domain details for domain " & NetBiosDomainName & " : DNS Domain Name = " & DomainDetails.DomainName & " , " &
                                "DC Name = " & DomainDetails.DomainControllerName & " , DC IP = " & DomainDetails.DomainControllerAddress)

            'Return the DNS domain name for caller
            DnsDomainName = DomainDetails.DomainName

            ' Binding defaults to the DNS name; the controller address replaces it only when the
            ' flag says so.
            Dim DomainTarget As String = DomainDetails.DomainName

            'Check to see if we can bind to the domain name first
            'before attempting to use DC address instead
            If DomainDetails.Flags = DomainContactType.NotTested Then

                Try

                    ' A Domain directory context needs only the DNS name; alternative credentials
                    ' are added when a user name is configured.
                    Dim Context As New DirectoryContext(DirectoryContextType.Domain, DomainDetails.DomainName)

                    'Use alternative credentials to get the current domain if supplied
                    If Not String.IsNullOrEmpty(Settings.AltCredentialsUsername) Then
                        Context = New DirectoryContext(DirectoryContextType.Domain, DomainDetails.DomainName,
                                                        Settings.AltCredentialsUsername, Settings.AltCredentialsPassword)
                    End If

                    ' Getting the Domain object shows that the name can be bound; the object is
                    ' disposed at once and not used further.
                    Using Domain.GetDomain(Context)
                        DomainDetails.Flags = DomainContactType.ByDomainName
                    End Using

                Catch ex As Exception
                    Log.WriteDebugEntry("Error binding to domain " & DomainDetails.DomainName & " using domain name, attempting contact via DC IP address. Error was: " & ex.Message)
                    ' Any failure switches this domain to binding by controller address for the
                    ' rest of the cache's lifetime. DomainControllerInfo is compared with IsNot
                    ' Nothing and so is a reference type, which means the change is made on the
                    ' cached object itself.
                    DomainDetails.Flags = DomainContactType.ByDomainController
                End Try

            End If

            ' Any double backslash in the controller address, such as a leading one, is removed to
            ' leave the bare host for the LDAP path.
            If DomainDetails.Flags = DomainContactType.ByDomainController Then

                'Contact the domain controller by its address instead of the domain name
                DomainTarget = DomainDetails.DomainControllerAddress.Replace("\\", String.Empty)

            End If

            ' A DNS name such as sales.corp. loses its trailing dot and becomes DC=sales,DC=corp,
            ' which is appended to the chosen target host to form the base path.
            Dim BaseLdapPath As String = "LDAP://" & DomainTarget & "/DC=" & DomainDetails.DomainName.TrimEnd(New Char() {"."c}).Replace(".", ",DC=")
            Log.WriteDebugEntry("Attempting LDAP bind " & BaseLdapPath)

            'Bind the directory entry
            If String.IsNullOrEmpty(Settings.AltCredentialsUsername) Then
                'No need to specify credentials
                Return New DirectoryEntry(BaseLdapPath)
            Else
                'Credentials are required for a remote domain the user is not logged into
                Return New DirectoryEntry(BaseLdapPath, Settings.AltCredentialsUsername, Settings.AltCredentialsPassword, AuthenticationTypes.Secure)
            End If
        Else
            ' Because an unknown domain is cached as Nothing, every later call for that domain
            ' throws here too.
            Throw New ApplicationException("DNS domain name for domain " & NetBiosDomainName & " could not be found")
        End If

    End Function

    ''' <summary>
    ''' Fills PrincipalDetails.GroupMembers with each direct member and, when primary members are
    ''' wanted, PrimaryGroupMembers with the accounts whose primary group is this group, resolving
    ''' each one through LookupSidDetails. With CacheGroupMembership on, both lists are read from
    ''' and written to the Shared caches by group SID. NestedGroupSids records every group already
    ''' expanded for the current rule, which stops cycles. Errors are reported through
    ''' ErrorCallback, and any members added before a failure are kept.
    ''' </summary>
    Private Sub GetAdGroupMembers(PrincipalDetails As SecurityPrincipalDetails, AdObject As SearchResult, AdObjectDE As DirectoryEntry, CurrentDirectoryPath As String, NestedGroupSids As List(Of String), RootDE As DirectoryEntry)

        'The group is taken from AdObjectDE if supplied, otherwise from the AdObject search result.
        'RootDE is used to search for the primary group members

        Dim DE As DirectoryEntry = Nothing
        Try

            ' A cache hit replaces both lists with the cached List objects, so this principal then
            ' shares them with every other principal for the same group.
            If CacheGroupMembership = True _
            AndAlso GroupMemberCache.ContainsKey(PrincipalDetails.Sid) Then
                'If caching is on then get the members from the cache
                PrincipalDetails.GroupMembers = GroupMemberCache(PrincipalDetails.Sid)
                ' Indexed without a ContainsKey test, relying on both caches gaining each key in
                ' the same locked block.
                PrincipalDetails.PrimaryGroupMembers = PrimaryGroupMemberCache(PrincipalDetails.Sid)
            Else
                'If caching is off or the members are not yet in the cache then get the members
                'directly

                Log.WriteDebugEntry("Getting group members from group " & PrincipalDetails.PrincipalName)

                'Prevent duplicate processing of nested groups
                If NestedGroupSids.Contains(PrincipalDetails.Sid) Then
                    ' A skipped group gets no members added here; they were already listed under
                    ' its first occurrence for the current rule.
                    Log.WriteDebugEntry("Skipping this group as its members have already been processed through other nested group membership")
                Else
                    ' The SID is recorded before any member is resolved, so a member group that
                    ' leads back here takes the skip branch. Example: A contains B and B contains
                    ' A; A is recorded, B is expanded, and B's member A is skipped.
                    NestedGroupSids.Add(PrincipalDetails.Sid)

                    ' GetPrincipalDetails passes Nothing for AdObjectDE, so the entry is opened
                    ' from the search result and closed in the Finally.
                    If AdObjectDE Is Nothing Then
                        DE = AdObject.GetDirectoryEntry
                    Else
                        DE = AdObjectDE
                    End If

                    'Note - This list will not include primary group members
                    For Each GroupMemberSid In DomainSearcher.GetGroupMembersSids(DE)

                        Log.WriteDebugEntry("Member SID = " & GroupMemberSid)

                        'This just creates an empty container for details to be populated in the common shared routine
                        Dim GroupMemberDetails As New SecurityPrincipalDetails With {.Sid = GroupMemberSid}

                        'Get the members of nested groups as well if required
                        If GetNestedGroupMembers = True Then
                            Log.WriteDebugEntry("Getting nested group members...")
                            ' Passing True makes each member group fetch its own members in turn,
                            ' one level deeper per call.
                            LookupSidDetails(GroupMemberDetails, CurrentDirectoryPath, True, NestedGroupSids)
                        Else
                            LookupSidDetails(GroupMemberDetails, CurrentDirectoryPath, False, NestedGroupSids)
                        End If

                        PrincipalDetails.GroupMembers.Add(GroupMemberDetails.ShallowCopy)

                    Next

                    'Look for accounts that have this group set as their primary group
                    If GetPrimaryGroupMembers = True Then

                        Log.WriteDebugEntry("Getting primary group members...")

                        ' Searches under RootDE for accounts that have this group as their primary
                        ' group. Each resulting SID is resolved like a direct member but goes to
                        ' PrimaryGroupMembers.
                        For Each PrimaryMember In DomainSearcher.GetGroupPrimaryMembers(RootDE, PrincipalDetails.Sid, True)

                            Dim GroupMemberDetails As New SecurityPrincipalDetails With {.Sid = PrimaryMember}
                            LookupSidDetails(GroupMemberDetails, CurrentDirectoryPath, GetNestedGroupMembers, NestedGroupSids)

                            PrincipalDetails.PrimaryGroupMembers.Add(GroupMemberDetails.ShallowCopy)

                        Next

                    End If
                End If

            End If
        Catch ex As Exception
            Log.WriteDebugEntry("Failed to get group members from group " & PrincipalDetails.PrincipalName & " due to the following error: " & ex.Message.Trim)
            ErrorCallback.Invoke(New ErrorDetails(Now.ToString, "Failed to get group members from group " & PrincipalDetails.PrincipalName & " due to the following error: " & ex.Message.Trim,
                                                  ErrorDetails.ErrorSeverity.Warning, CurrentDirectoryPath))
        Finally

            'Close the DirectoryEntry object if one was used
            If DE IsNot Nothing Then DE.Close()

        End Try

        'Add the group members to the caches
        If CacheGroupMembership = True _
        AndAlso GetGroupMembers = True Then

            ' Runs after the Try, so the lists are cached whether they were filled, skipped
            ' because the group was already visited, or cut short by an exception; after a cache
            ' hit nothing is re-added because the keys already exist. The test reads the
            ' GetGroupMembers property.
            SyncLock _GroupMembershipCacheLock
                If Not GroupMemberCache.ContainsKey(PrincipalDetails.Sid) Then
                    GroupMemberCache.Add(PrincipalDetails.Sid, PrincipalDetails.GroupMembers)
                End If
                If Not PrimaryGroupMemberCache.ContainsKey(PrincipalDetails.Sid) Then
                    PrimaryGroupMemberCache.Add(PrincipalDetails.Sid, PrincipalDetails.PrimaryGroupMembers)
                End If
            End SyncLock

        End If

    End Sub

#End Region

#Region "Filesystem and network operations"

    ''' <summary>
    ''' Returns the first letter from D to Z that is not the first character of any current drive's
    ''' name; A, B and C are never offered. Throws ApplicationException when all 23 are taken.
    ''' </summary>
    Private Function GetNextAvailableDriveLetter() As Char

        Dim Letters() As Char = {"D"c, "E"c, "F"c, "G"c, "H"c, "I"c, "J"c, "K"c, "L"c, "M"c, "N"c, "O"c, "P"c, "Q"c, "R"c, "S"c,
                                 "T"c, "U"c, "V"c, "W"c, "X"c, "Y"c, "Z"c}

        Log.WriteDebugEntry("Searching for available drive letter...")

        'Check which drive letters are in use
        Dim Drives As DriveInfo() = DriveInfo.GetDrives

        For DriveLetter = 0 To Letters.Length - 1

            Dim IsDriveLetterInUse = False

            For Each Drive In Drives

                If Not String.IsNullOrEmpty(Drive.Name) Then
                    If String.Compare(Drive.Name(0).ToString, Letters(DriveLetter).ToString, True) = 0 Then
                        IsDriveLetterInUse = True
                        Log.WriteDebugEntry("Drive letter " & Letters(DriveLetter) & " is in use")
                        Exit For
                    End If
                End If

            Next

            If IsDriveLetterInUse = False Then
                Log.WriteDebugEntry("Available drive letter found: " & Letters(DriveLetter) & ":")
                Return Letters(DriveLetter)
            End If

        Next

        Throw New ApplicationException("No more drive letters are available")

    End Function

    ''' <summary>
    ''' Processes one folder and, by calling itself, every subfolder. It reads the rules through
    ''' GetPermissionsNodes, hands them to the host, marks each rule's filter status, sends matches
    ''' to the table, and creates a loading placeholder for each subfolder before recursing into it.
    ''' Afterwards it trims the folder's children by filter result, hidden sibling matches and
    ''' excluded accounts. FirstIteration must be True only for the top call, which finds the
    ''' share's host and maps credentials, and whose Finally removes them after the whole tree is
    ''' done. Returns RootNode.IsInherited, or True on cancellation or a subfolder enumeration
    ''' error.
    ''' </summary>
    Public Function RecursiveGetPermissions(RootNode As PermissionsTreeNode, CurrentLevel As Integer, RootPath As String, FirstIteration As Boolean) As Boolean

        'This routine normally returns true to indicate that the ACL is inheriting its parent's ACL otherwise returns false

        'CHECKS TO ABORT THIS SEARCH

        If Cancelled = True Then
            ' On cancel the folder is marked as an error folder and given an information node, and
            ' nothing else runs. The True result keeps the parent from counting it as a folder
            ' that does not inherit.
            RootNode.Type = PermissionsTreeNode.PermissionsTreeNodeType.DirectoryError
            Dim NewNode As New PermissionsTreeNode("User cancelled report", String.Empty, PermissionsTreeNode.PermissionsTreeNodeType.ErrorInformation, False)
            RootNode.IsLoading = False
            RootNode.FilterStatus = FilterItem.FilterMatchStatus.Unknown
            AddNodeCallback.Invoke(RootNode, NewNode)
            Return True
        End If

        If ThrottleCpuUsage = True Then System.Threading.Thread.Sleep(80)


        Log.WriteDebugEntry("Inspecting " & RootNode.FullPath)

        If RootNode.SubstitutePathUsed Then Log.WriteDebugEntry("Using substitute path of " & Chr(34) & RootNode.SubstitutePath & Chr(34) & " as original path was too long")

        'FIRST ITERATION TASKS

        '   Some tasks need to be performed only once, like determining the server
        '   hosting the share and setting the credentials for the connection

        Dim DriveMappedFromUncPath As String = Nothing

        ' Only the top call sets _ServerHostingShare and maps credentials. Recursive calls rely on
        ' the instance field and on the mapping that stays open until the top call's Finally runs.
        If FirstIteration = True Then

            Log.WriteDebugEntry("Checking to see if this is a UNC path...")

            'Get the computer name from the path if it is a UNC path, otherwise
            'attempt to get the UNC path from the network drive so that the
            'computer name can be extracted from it
            Dim UncPath As String = String.Empty
            Try

                If RootNode.FullPath.StartsWith("\\") Then

                    Log.WriteDebugEntry("This is a UNC path, attempting to get server name from UNC path to use for SID lookups...")
                    UncPath = RootNode.FullPath

                    ' Example: \\fs01\share\dept gives fs01.
                    _ServerHostingShare = GetServerFromPath(UncPath)

                Else

                    Log.WriteDebugEntry("This is not a UNC path, attempting to get UNC path from network drive...")
                    ' For a drive path such as H:\dept, the drive letter H is looked up as a
                    ' mapped network drive. A local drive yields no UNC path, and
                    ' _ServerHostingShare keeps its current value.
                    UncPath = NativeFileSystem.GetUncPathFromNetworkDrive(RootNode.FullPath(0))
                    If Not String.IsNullOrEmpty(UncPath) Then
                        Log.WriteDebugEntry("UNC path obtained from network drive is: " & UncPath)
                        _ServerHostingShare = GetServerFromPath(UncPath)
                    Else
                        Log.WriteDebugEntry("No UNC path could be obtained from the drive, may be a local drive")
                    End If

                End If

                Log.WriteDebugEntry("Computer to use for SID lookups that cannot be completed on the local machine = " & _ServerHostingShare)

            Catch ex As Exception
                ErrorCallback.Invoke(New ErrorDetails(Now.ToString, "Translation from SIDs to usernames may not work for permissions on this path due to the following error: " _
                                                      & ex.Message.Trim, ErrorDetails.ErrorSeverity.MinorError, RootNode.FullPath))
                Log.WriteDebugEntry("Error getting computer name for SID lookups from path " & RootNode.FullPath & " : " & ex.Message.Trim)
            End Try

            'Set the alternative credentials for the network connection if supplied
            If Not String.IsNullOrEmpty(Settings.AltCredentialsUsername) Then
                Try

                    ' Without a host name the whole UNC path is mapped; with one, the host's IPC$
                    ' share is mapped instead.
                    If String.IsNullOrEmpty(_ServerHostingShare) Then

                        Log.WriteDebugEntry("Could not get computer name from path so using full UNC path for credentials map")

                        If Not String.IsNullOrEmpty(UncPath) Then
                            DriveMappedFromUncPath = UncPath
                        Else
                            Log.WriteDebugEntry("No UNC path could be obtained from the drive, may be a local drive")
                        End If

                    Else

                        DriveMappedFromUncPath = "\\" & _ServerHostingShare & "\IPC$"

                    End If

                    If Not String.IsNullOrEmpty(DriveMappedFromUncPath) Then
                        Log.WriteDebugEntry("Attempting to map credentials for path " & DriveMappedFromUncPath)
                        ' The mapped path is kept in DriveMappedFromUncPath so that the Finally of
                        ' this same top call can remove it.
                        NativeFileSystem.SetCredentialsForUncPath(DriveMappedFromUncPath, Settings.AltCredentialsUsername, Settings.AltCredentialsPassword)
                        Log.WriteDebugEntry("Credentials successfully set")
                    End If

                Catch ex As Exception
                    ErrorCallback.Invoke(New ErrorDetails(Now.ToString, "Error setting credentials for network connection: " & ex.Message.Trim, ErrorDetails.ErrorSeverity.MinorError, RootNode.FullPath))
                    Log.WriteDebugEntry("Error setting credentials: " & ex.Message.Trim)
                End Try
            End If

        End If


        ' This Try has no Catch: errors not handled inside propagate to the caller, and its
        ' Finally serves only to remove the top call's credential mapping.
        Try

            Log.WriteDebugEntry("Attempting to enumerate permissions on " & RootNode.FullPath)

            'Get the permissions nodes for the current directory node
            Dim PermissionNodes As ObjectModel.ObservableCollection(Of PermissionsTreeNode) = Nothing

            'The permissions may fail if we do not have permissions or are not the owner, so just
            'tell the user about the error and move on if so
            Try
                ' Any exception while reading the ACL becomes a single error information node, so
                ' the folder still appears and its subfolders are still walked.
                PermissionNodes = GetPermissionsNodes(RootNode, RootPath)
            Catch ex As Exception
                ' Counted as inheriting, as the summary above says of an error.
                RootNode.IsInherited = True
                PermissionNodes = New ObjectModel.ObservableCollection(Of PermissionsTreeNode)
                PermissionNodes.Add(New PermissionsTreeNode("Error enumerating permissions: " & ex.Message.Trim, String.Empty, PermissionsTreeNode.PermissionsTreeNodeType.ErrorInformation, False))
                ErrorCallback.Invoke(New ErrorDetails(Now.ToString, "Error enumerating permissions: " & ex.Message.Trim, ErrorDetails.ErrorSeverity.MinorError, RootNode.FullPath))
                Log.WriteDebugEntry("Error enumerating permissions for " & RootNode.FullPath & " : " & ex.Message.Trim)
            End Try

            Log.WriteDebugEntry("Finished enumerating permissions. Checking to see if any permissions match the current filter")

            ' The rules reach the host before filtering; nodes that turn out not to match are
            ' removed later through RemoveNodeCallback.
            AddNodesCallback.Invoke(RootNode, PermissionNodes)

            Dim AtLeastOneNodeMatchesFilter As Boolean = False

            'Run the checks here to see if the permissions and their children match the supplied filter
            For Each PermissionNode As PermissionsTreeNode In RootNode.Children
                ' Settings.Filter must hold the root group as its first child. An exception here
                ' propagates to the caller after the Finally runs.
                If NodeMatchesFilter(PermissionNode, Settings.Filter.Children(0)) Then

                    'Add the row's display filtered status here
                    PermissionNode.FilterStatus = FilterItem.FilterMatchStatus.MatchesFilter

                    'A permission that matches the filter should not be added to the
                    'results if its account has been excluded from the report
                    If IsExcludedAccount(PermissionNode) = True Then
                        Log.WriteDebugEntry("This permission is for an account that has been excluded (" & PermissionNode.Principal.PrincipalName & ") so it will not be added to the results")
                    Else
                        ' A matching node is sent to the table and makes the folder itself
                        ' MatchesFilter, which later keeps all of the folder's permission nodes in
                        ' the tree.
                        AddNodeToTableCallback.Invoke(PermissionNode)
                        RootNode.FilterStatus = FilterItem.FilterMatchStatus.MatchesFilter
                        AtLeastOneNodeMatchesFilter = True
                        'If this matches the filter then add its group members to the results as well
                        For Each ChildNode As PermissionsTreeNode In PermissionNode.Children
                            ' Member rows of a matching group are listed as
                            ' ParentGroupMatchesFilter whether or not they would match on their
                            ' own; excluded accounts among them are skipped.
                            ChildNode.FilterStatus = FilterItem.FilterMatchStatus.ParentGroupMatchesFilter
                            If IsExcludedAccount(ChildNode) = True Then
                                Log.WriteDebugEntry("This group member is an account that has been excluded (" & ChildNode.Principal.PrincipalName & ") so it will not be added to the results")
                            Else
                                AddNodeToTableCallback.Invoke(ChildNode)
                            End If
                        Next
                    End If

                Else
                    PermissionNode.FilterStatus = FilterItem.FilterMatchStatus.DoesNotMatchFilter
                End If
            Next

            ' With at least one match, every other child is marked SiblingMatchesFilter, or
            ' DoesNotMatchFilter when sibling matches are hidden, so the folder's whole ACL can be
            ' shown with the matching rule marked.
            If AtLeastOneNodeMatchesFilter = True Then
                'At least one permission matches the filter so mark the other
                'permissions as sibling matches unless sibling matches are hidden
                For Each ChildNode In RootNode.Children
                    If ChildNode.FilterStatus <> FilterItem.FilterMatchStatus.MatchesFilter Then
                        If HideSiblingMatches = True Then
                            ChildNode.FilterStatus = FilterItem.FilterMatchStatus.DoesNotMatchFilter
                        Else
                            ChildNode.FilterStatus = FilterItem.FilterMatchStatus.SiblingMatchesFilter
                        End If
                    End If
                Next
            End If

            'Count the sub directories that do not inherit their permissions
            Dim NumberOfChildrenNotInheriting As Integer = 0

            'LOAD THE ITEMS IN THE DIRECTORY

            If Settings.LimitLevels IsNot Nothing AndAlso
            CurrentLevel > Settings.LimitLevels Then
                ' Example: with LimitLevels 2, a call at level 3 still processes its own rules but
                ' creates no subfolder nodes.
                Log.WriteDebugEntry("Subdirectory level limit reached, will not attempt to get permissions for any subdirectories below this directory (" & RootNode.FullPath & ")")
                ' The jump skips the subfolder loop but not the filter-status pass, the removals
                ' or the inheritance result below.
                GoTo SkipIterationForLevelLimit
            End If

            Log.WriteDebugEntry("Getting sub directories in " & RootNode.FullPath)

            Dim Directories() As String = Nothing
            Try
                ' Enumeration uses the substitute path, so the returned paths are in substitute
                ' form until they are rebuilt below.
                Directories = Directory.GetDirectories(RootNode.SubstitutePath)
            Catch ex As Exception
                RootNode.Type = PermissionsTreeNode.PermissionsTreeNodeType.DirectoryError
                Dim NewNode As New PermissionsTreeNode("Error enumerating sub directories: " & ex.Message.Trim, String.Empty, PermissionsTreeNode.PermissionsTreeNodeType.ErrorInformation, False)
                NewNode.FilterStatus = FilterItem.FilterMatchStatus.MatchesFilter
                RootNode.IsLoading = False
                AddNodeCallback.Invoke(RootNode, NewNode)
                Log.WriteDebugEntry("Error enumerating directories in " & RootNode.FullPath & " : " & ex.Message.Trim)
                ErrorCallback.Invoke(New ErrorDetails(Now.ToString, "Error enumerating sub directories: " & ex.Message.Trim, ErrorDetails.ErrorSeverity.MinorError, RootNode.FullPath))
                ' Returning here skips the status pass, the removals and the node type update,
                ' leaving the folder as an error folder with its permission nodes; the top call's
                ' Finally still runs.
                Return True
            End Try

            For Each SubDirectory As String In Directories

                'This makes a copy of the path that remains untouched
                Dim OriginalDirectoryPath As String = New String(SubDirectory.ToCharArray())
                Dim SubstitutePathUsedForCurrentChild As Boolean = False

                ' For a substituted parent, the child's real path is the parent's real path plus
                ' the child's name: a real parent D:\long\path and child Sub give
                ' D:\long\path\Sub. OriginalDirectoryPath keeps the substitute form for disk
                ' access.
                If RootNode.SubstitutePathUsed Then

                    'Convert the substitute path to the actual directory path
                    SubDirectory = Path.Combine(RootNode.FullPath, Path.GetFileName(SubDirectory))

                End If

                ' Exclusion is tested on the real path, so excluded directory entries must be
                ' written in real-path form.
                If DirectoryIsExcluded(SubDirectory) = True Then
                    Log.WriteDebugEntry("Skipping directory as it was found in excluded directory list: " & SubDirectory)
                    Continue For
                Else
                    Log.WriteDebugEntry("Directory not found in excluded directory list: " & SubDirectory)
                End If

                If Settings.ExcludeSystemDirectories = True Then
                    Log.WriteDebugEntry("Checking to see if directory is a system directory...")
                    Try
                        ' Attributes are read through the substitute form, which can be opened
                        ' when the real path is too long. A failed check is reported and the
                        ' folder is still processed; the reparse point check below works the same
                        ' way.
                        If (New DirectoryInfo(OriginalDirectoryPath).Attributes And FileAttributes.System) = FileAttributes.System Then
                            Log.WriteDebugEntry("Skipping directory as it is a system directory: " & SubDirectory)
                            Continue For
                        End If
                    Catch ex As Exception
                        Log.WriteDebugEntry("Error checking to see if directory is a system directory " & SubDirectory & " : " & ex.Message.Trim)
                        ErrorCallback.Invoke(New ErrorDetails(Now.ToString, "Error checking to see if directory is a system directory: " & ex.Message.Trim,
                                                              ErrorDetails.ErrorSeverity.MinorError, SubDirectory))
                    End Try
                End If

                If Settings.ExcludeReparsePoints = True Then
                    Log.WriteDebugEntry("Checking to see if directory is a reparse point...")
                    Try
                        If (New DirectoryInfo(OriginalDirectoryPath).Attributes And FileAttributes.ReparsePoint) = FileAttributes.ReparsePoint Then
                            Log.WriteDebugEntry("Skipping directory as it is a reparse point: " & SubDirectory)
                            Continue For
                        End If
                    Catch ex As Exception
                        Log.WriteDebugEntry("Error checking to see if directory is a reparse point" & SubDirectory & " : " & ex.Message.Trim)
                        ErrorCallback.Invoke(New ErrorDetails(Now.ToString, "Error checking to see if directory is a reparse point: " & ex.Message.Trim,
                                                              ErrorDetails.ErrorSeverity.MinorError, SubDirectory))
                    End Try
                End If

                'ADD A SINGLE NODE TO INDICATE THAT THE FOLDER IS CURRENTLY LOADING

                '   The loading indicator is cleared when the recursive call for this
                '   node has finished

                Dim PlaceHolderNode As New PermissionsTreeNode(Path.GetFileName(SubDirectory), SubDirectory, PermissionsTreeNode.PermissionsTreeNodeType.DirectoryLoading, False) With {.IsLoading = True, .Parent = RootNode, .FilterStatus = FilterItem.FilterMatchStatus.CheckingFilter}

                ' Children of a substituted folder are substituted as well: FullPath holds the
                ' real path and SubstitutePath the form that can be opened.
                If SubstitutePathUsedForCurrentChild = True OrElse RootNode.SubstitutePathUsed = True Then
                    PlaceHolderNode.SubstitutePathUsed = True
                    PlaceHolderNode.SubstitutePath = OriginalDirectoryPath
                End If

                'BUG FIX: Unless nodes are added to the Treeview directly, they will
                'not be shown in the tree. This is because the nodes do not get
                'drawn until they are added to the treeview directly and this does
                'not occur if their parent node is not expanded
                AddNodeCallback.Invoke(RootNode, PlaceHolderNode)

                'RECURSE INTO THE SUBDIRECTORY

                If RecursiveGetPermissions(PlaceHolderNode, CurrentLevel + 1, RootPath, False) = False Then
                    ' A child returns False when its IsInherited ended False, as set from a
                    ' protected ACL. Cancelled children and children whose subfolders could not be
                    ' listed return True and are not counted.
                    NumberOfChildrenNotInheriting += 1
                End If

                'SET PARENT FILTER MATCH STATUS

                '   If a child matches the current filter then its parent must match the filter as well
                If PlaceHolderNode.FilterStatus = FilterItem.FilterMatchStatus.MatchesFilter OrElse
                PlaceHolderNode.FilterStatus = FilterItem.FilterMatchStatus.ChildMatchesFilter Then
                    ' Filter status flows upward: a matching folder, or one with a matching
                    ' descendant, makes its parent ChildMatchesFilter unless the parent already
                    ' matches on its own rules.
                    If RootNode.FilterStatus <> FilterItem.FilterMatchStatus.MatchesFilter Then
                        RootNode.FilterStatus = FilterItem.FilterMatchStatus.ChildMatchesFilter
                    End If
                End If
            Next

            Log.WriteDebugEntry("Finished loading all permissions and sub directories for " & RootNode.FullPath)

' Every path through the subfolder step, including the level-limit jump, continues here.
SkipIterationForLevelLimit:

            '   All permissions and directories should now have been enumerated and the filter status
            '   should be either does not match filter, matches the filter or child matches filter

            If RootNode.FilterStatus = FilterItem.FilterMatchStatus.CheckingFilter Then
                'If here then neither the directory nor any of its children matched the filter
                'so it should be removed
                Log.WriteDebugEntry("The following directory and all of its subdirectories did not match the current filter: " & RootNode.FullPath)

                ' A folder whose own rules and descendants never matched is marked and removed
                ' from its parent.
                RootNode.FilterStatus = FilterItem.FilterMatchStatus.DoesNotMatchFilter
                RemoveNodeCallback.Invoke(RootNode.Parent, RootNode)

            ElseIf RootNode.FilterStatus = FilterItem.FilterMatchStatus.ChildMatchesFilter Then
                'If here then the directory did not match the filter but a child item did.
                Log.WriteDebugEntry("The following directory did not match the current filter but at least one subdirectory did: " & RootNode.FullPath)

                'Remove the permissions nodes of this directory
                For ChildNodeIndex As Integer = RootNode.Children.Count - 1 To 0 Step -1
                    'If not a permissions node then don't touch it
                    If RootNode.Children.Item(ChildNodeIndex).IsPermissionsNode = True Then
                        ' A folder kept only for its descendants loses its own permission nodes
                        ' but keeps its subfolder nodes. The backward loop keeps the indexes valid
                        ' as nodes are removed.
                        RemoveNodeCallback.Invoke(RootNode, RootNode.Children(ChildNodeIndex))
                    End If
                Next
            ElseIf RootNode.FilterStatus = FilterItem.FilterMatchStatus.MatchesFilter Then
                Log.WriteDebugEntry("The following directory matches the current filter: " & RootNode.FullPath)
            End If

            'POST SUBDIRECTORY SEARCH

            '   If we are supposed to hide sibling matches then remove the permissions nodes
            '   that do not match the filter
            If HideSiblingMatches = True Then
                'Update the non matching child items
                For ChildNodeIndex As Integer = RootNode.Children.Count - 1 To 0 Step -1
                    'If not a permissions node then don't touch it
                    If RootNode.Children.Item(ChildNodeIndex).IsPermissionsNode = True _
                    AndAlso RootNode.Children.Item(ChildNodeIndex).FilterStatus = FilterItem.FilterMatchStatus.DoesNotMatchFilter Then
                        ' Runs for every folder and removes the permission nodes marked
                        ' DoesNotMatchFilter; with HideSiblingMatches on, the sibling pass above
                        ' has already given non-matching siblings that status.
                        RemoveNodeCallback.Invoke(RootNode, RootNode.Children(ChildNodeIndex))
                    End If
                Next
            End If

            'If we are excluding disabled, unresolvable or specific accounts from the report then
            'remove the permissions nodes and group member nodes of these accounts
            If Settings.ExcludeDisabled = True _
            OrElse AtLeastOneAccountExcluded = True _
            OrElse Settings.ExcludeUnresolvable = True Then
                'Start from the bottom of the list as items are removed from the list
                For RowNumber = RootNode.Children.Count - 1 To 0 Step -1
                    ' Excluded accounts are removed both as permission nodes and as member rows
                    ' under the permission nodes that are kept; IsExcludedAccount decides in both
                    ' cases.
                    Dim ChildNode As PermissionsTreeNode = RootNode.Children(RowNumber)
                    If ChildNode.IsPermissionsNode = True Then
                        If IsExcludedAccount(ChildNode) Then
                            RemoveNodeCallback.Invoke(RootNode, ChildNode)
                        Else
                            If ChildNode.Children IsNot Nothing Then
                                For NestedChildNodeRowNumber = ChildNode.Children.Count - 1 To 0 Step -1
                                    Dim NestedChildNode As PermissionsTreeNode = ChildNode.Children(NestedChildNodeRowNumber)
                                    If IsExcludedAccount(NestedChildNode) Then
                                        RemoveNodeCallback.Invoke(ChildNode, NestedChildNode)
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next
            End If

            'Add the number of children not inheriting to the node so that the calling application can display something
            RootNode.NumberOfChildrenNotInheriting = NumberOfChildrenNotInheriting

            'Set the node type now that its permissions and sub directories have been processed
            If RootNode.IsInherited = True Then
                ' The node type follows IsInherited, as set by GetPermissionsNodes from the ACL's
                ' protection.
                RootNode.Type = PermissionsTreeNode.PermissionsTreeNodeType.DirectoryComplete
            Else
                RootNode.Type = PermissionsTreeNode.PermissionsTreeNodeType.DirectoryNotInheriting
            End If

            RootNode.IsLoading = False

            Return RootNode.IsInherited

        Finally
            'Remove credentials for the network connection
            'This should be the last action before the end of the routine
            If FirstIteration = True Then
                ' Runs only in the top call and only when credentials were mapped there, after
                ' every recursive call has returned. A failure to forget the credentials is only
                ' logged.
                If Not String.IsNullOrEmpty(Settings.AltCredentialsUsername) _
                AndAlso Not String.IsNullOrEmpty(DriveMappedFromUncPath) Then
                    Try
                        Log.WriteDebugEntry("Removing saved credentials for network connection to " & DriveMappedFromUncPath)
                        NativeFileSystem.ForgetCredentialsForUncPath(DriveMappedFromUncPath)
                    Catch ex As Exception
                        Log.WriteDebugEntry("Error removing saved credentials: " & ex.Message)
                    End Try
                End If
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns true if the principal of the permissions node is an account that is
    ''' excluded from the report
    ''' </summary>
    ''' <param name="Node"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsExcludedAccount(Node As PermissionsTreeNode) As Boolean

        'If this node is not a permissions node
        If Not Node.IsPermissionsNode Then Return False

        'If the user wishes to exclude disabled accounts then exclude disabled
        'user and computer accounts
        If Settings.ExcludeDisabled = True Then
            ' Disabled users and computers are excluded whenever ExcludeDisabled is on, before the
            ' account list is checked.
            If Node.Principal.Type = SecurityPrincipalDetails.PrincipalType.DisabledComputer _
            OrElse Node.Principal.Type = SecurityPrincipalDetails.PrincipalType.DisabledUser Then
                Return True
            End If
        End If

        'If the user wishes to exclude principals that cannot be resolved from the SID then
        'exclude any principals with this property
        If Settings.ExcludeUnresolvable = True AndAlso Node.Principal.NameCannotBeResolved = True Then Return True

        'Check the list of accounts to be excluded
        If Settings.ExcludedAccounts IsNot Nothing AndAlso
        Not String.IsNullOrWhiteSpace(Node.Principal.PrincipalName) Then

            'Use a case-insensitive comparison because account names can be
            'resolved in different letter case in different places
            If Settings.ExcludedAccounts.Contains(Node.Principal.PrincipalName, StringComparer.OrdinalIgnoreCase) = True Then
                Return True
            Else
                Return False
            End If

        End If

        ' Also reached when ExcludedAccounts is Nothing or the principal name is blank.
        Return False

    End Function

    ''' <summary>
    ''' Evaluates one filter group against a node from left to right, recursing into child groups
    ''' and using MatchFilterItem for leaf items. There is no operator precedence. An item that
    ''' matches returns True at once when the next item is joined by OR. An item that fails ends the
    ''' group with False, unless an OR follows it or it was itself joined by OR to an item that
    ''' matched. Each leaf result is appended as text to Node.FilterStatusDetails. An empty group
    ''' matches.
    ''' </summary>
    Private Shared Function NodeMatchesFilter(Node As PermissionsTreeNode, Filter As FilterItem) As Boolean

        'This node is of the information type and so is not a permissions node
        If Node.Type = PermissionsTreeNode.PermissionsTreeNodeType.ErrorInformation Then Return True

        Dim CurrentLoopMatchesFilter As Boolean = True
        Dim PreviousLoopMatchesFilter As Boolean = True      'Whether the previous filter item matched

        For FilterItemPosition = 0 To Filter.Children.Count - 1

            Dim CurrentFilterItemMatches As Boolean = False

            ' Group results are not written to FilterStatusDetails; only the leaves inside them
            ' are.
            If Filter.Children(FilterItemPosition).IsGroup = True Then
                Log.WriteDebugEntry("Entering filter group " & Chr(34) & Filter.Children(FilterItemPosition).DisplayText & Chr(34))
                CurrentFilterItemMatches = NodeMatchesFilter(Node, Filter.Children(FilterItemPosition))
            Else
                Log.WriteDebugEntry("Checking permissions entry against filter item " & Chr(34) & Filter.Children(FilterItemPosition).DisplayText & Chr(34) &
                                    ". Permission = " & Node.Principal.PrincipalName & " on directory " & Node.FullPath)
                CurrentFilterItemMatches = MatchFilterItem(Node, Filter.Children(FilterItemPosition))
                Log.WriteDebugEntry("Match result for filter item " & Filter.Children(FilterItemPosition).DisplayText & " = " & CurrentFilterItemMatches.ToString)
            End If

            If CurrentFilterItemMatches = True Then

                If Filter.Children(FilterItemPosition).IsGroup = False Then Node.FilterStatusDetails &= "This permission entry matches the filter item " & Chr(34) & Filter.Children(FilterItemPosition).DisplayText & Chr(34) & "." & vbNewLine

                'If the next operator is an OR then this item matching is enough for the current filter/group to match
                If FilterItemPosition <> Filter.Children.Count - 1 AndAlso
                Filter.Children(FilterItemPosition + 1).OperatorToPrevious = FilterItem.FilterCombinationOperator.OrOperator Then
                    Log.WriteDebugEntry("The next fitler item is linked with an OR operator so this item matches the current filter/group")
                    ' Example: for items A, B (OR), C (AND), a match on A returns True here
                    ' without checking B or C.
                    Return True
                Else
                    'Record that this item matched for the next item to use
                    PreviousLoopMatchesFilter = True
                End If

            Else
                If Filter.Children(FilterItemPosition).IsGroup = False Then Node.FilterStatusDetails &= "This permission entry does not match the filter item " & Chr(34) & Filter.Children(FilterItemPosition).DisplayText & Chr(34) & "." & vbNewLine

                'If the next operator is an OR then continue with the next item
                If FilterItemPosition <> Filter.Children.Count - 1 AndAlso
                Filter.Children(FilterItemPosition + 1).OperatorToPrevious = FilterItem.FilterCombinationOperator.OrOperator Then
                    Log.WriteDebugEntry("The next fitler item is linked with an OR operator so continuing filter check")
                    ' Example: A fails and B is joined by OR, so the loop moves on. If B then
                    ' matches and is last, the group matches; if B fails, the OR test below finds
                    ' that A failed and returns False.
                    PreviousLoopMatchesFilter = False
                    Continue For
                Else
                    'If the next item is not linked with an OR then the AND test has failed
                    'unless this item is linked to a matching previous item with an OR
                    If Filter.Children(FilterItemPosition).OperatorToPrevious = FilterItem.FilterCombinationOperator.OrOperator Then
                        If PreviousLoopMatchesFilter = False Then
                            Log.WriteDebugEntry("The operator used to link this filter item to the previous item is an OR operator but the entry did not match the last filter item so this entry does not match the current filter/group")
                            CurrentLoopMatchesFilter = False
                            Exit For
                        Else
                            Log.WriteDebugEntry("The operator used to link this filter item to the previous item is an OR operator and entry did match the previous item so continuing with filter check")
                            Continue For
                        End If
                    Else
                        ' A failing item whose own link is not OR ends the group with False.
                        CurrentLoopMatchesFilter = False
                        Exit For
                    End If
                End If
            End If

        Next

        Return CurrentLoopMatchesFilter

    End Function

    ''' <summary>
    ''' Works out which node value the filter item targets and compares it through
    ''' NodeValueMatchesFilter. Most targets apply only to permission nodes and return True for
    ''' folder and information nodes, so those nodes never fail a rule filter. Principal name and
    ''' SID targets with group expansion produce a list of principals that matches when any one
    ''' entry matches. A full-permissions-list target is re-evaluated as principal-name tests on
    ''' every rule of the node's folder.
    ''' </summary>
    Private Shared Function MatchFilterItem(Node As PermissionsTreeNode, Filter As FilterItem) As Boolean

        'Get the value of the node property that the filter item tests. Nodes that are
        'not permissions nodes match the filter item unless stated otherwise

        Dim PermissionsValue As Object = Nothing

        If Filter.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.AllowOrDeny Then
            If Node.IsPermissionsNode = True Then
                PermissionsValue = Node.AllowOrDeny
            Else
                Return True
            End If
        ElseIf Filter.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.DirectoryInherits Then
            'For a permissions node use the inheritance of its directory
            If Node.IsPermissionsNode = True Then
                ' Permission nodes use their folder's inheritance here, not the rule's own
                ' IsInherited flag, which the Inherited target reads.
                PermissionsValue = Node.Parent.IsInherited
            Else
                PermissionsValue = Node.IsInherited
            End If
        Else
            If Filter.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.DirectoryFullPermissionsList Then
                'Check the principal names of all permissions of the directory
                'Permissions of type DirectoryFullPermissionList fail to match for a non permissions node
                If Node.IsPermissionsNode = True Then
                    If Filter.PropertyOperator.Type = FilterPropertyOperator.PropertyOperatorType.Contains Then
                        ' Contains matches when any rule of the folder has a principal equal to
                        ' the value; Does Not Contain matches only when none does. The options are
                        ' carried over, so group expansion applies to each rule too. Other
                        ' operators, and non-permission nodes, fall through to the final False.
                        For Each PermissionNode As PermissionsTreeNode In Node.Parent.Children
                            If MatchFilterItem(PermissionNode, _
                            New FilterItem With {.TargetProperty = New FilterTargetProperty(FilterTargetProperty.TargetPropertyType.PrincipalName), _
                            .PropertyOperator = New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.IsOperator), _
                            .Value = New FilterValue() With {.Options = Filter.Value.Options, _
                            .RawValue = Filter.Value.RawValue}}) Then
                                Return True
                            End If
                        Next
                        Return False
                    ElseIf Filter.PropertyOperator.Type = FilterPropertyOperator.PropertyOperatorType.DoesNotContain Then
                        For Each PermissionNode As PermissionsTreeNode In Node.Parent.Children
                            If MatchFilterItem(PermissionNode, _
                            New FilterItem With {.TargetProperty = New FilterTargetProperty(FilterTargetProperty.TargetPropertyType.PrincipalName), _
                            .PropertyOperator = New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.IsOperator), _
                            .Value = New FilterValue() With {.Options = Filter.Value.Options, _
                            .RawValue = Filter.Value.RawValue}}) Then
                                Return False
                            End If
                        Next
                        Return True
                    End If
                End If
            ElseIf Filter.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.NameCannotBeResolved Then
                If Node.IsPermissionsNode = True Then
                    PermissionsValue = Node.Principal.NameCannotBeResolved
                Else
                    Return True
                End If
            ElseIf Filter.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.AccountDisabled Then
                If Node.IsPermissionsNode = True Then
                    ' The disabled state is read from the node type, which GetPermissionsNodes
                    ' copied from the principal.
                    PermissionsValue = (Node.Type = PermissionsTreeNode.PermissionsTreeNodeType.DisabledComputer _
                                        OrElse Node.Type = PermissionsTreeNode.PermissionsTreeNodeType.DisabledUser)
                Else
                    Return True
                End If
            ElseIf Filter.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.Inherited Then
                If Node.IsPermissionsNode = True Then
                    PermissionsValue = Node.IsInherited
                Else
                    Return True
                End If
            ElseIf Filter.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.DomainSid Then
                If Node.IsPermissionsNode = True Then
                    ' Example: S-1-5-21-1-2-3-1105 gives S-1-5-21-1-2-3; a builtin or well-known
                    ' SID has no account domain and gives an empty string.
                    Dim Sid = New SecurityIdentifier(Node.Principal.Sid)
                    If Sid.AccountDomainSid Is Nothing Then
                        PermissionsValue = String.Empty
                    Else
                        PermissionsValue = Sid.AccountDomainSid.Value
                    End If
                Else
                    Return True
                End If
            ElseIf Filter.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.PermissionAdvanced Then
                If Node.IsPermissionsNode = True Then
                    PermissionsValue = Node.Permissions
                Else
                    Return True
                End If
            ElseIf Filter.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.PermissionSimple Then
                If Node.IsPermissionsNode = True Then
                    ' NodeValueMatchesFilter treats this value as a List(Of SimplePermission) for
                    ' the Contains operators.
                    PermissionsValue = Node.SimplePermission
                Else
                    Return True
                End If

            ElseIf Filter.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.PermissionsMatchParent Then

                Dim ParentNode As PermissionsTreeNode = Nothing
                Dim NodeToMatch As PermissionsTreeNode = Nothing

                Log.WriteDebugEntry("Getting parent folder")

                'If the current node is a permissions entry then compare its directory
                'with the parent directory, otherwise compare the node itself with its parent

                If Node.IsPermissionsNode Then
                    ' For a rule node, its folder is compared with that folder's parent; for a
                    ' folder node, the folder itself is compared with its parent.
                    ParentNode = Node.Parent.Parent
                    NodeToMatch = Node.Parent
                Else
                    NodeToMatch = Node
                    ParentNode = Node.Parent
                End If

                If ParentNode Is Nothing = False Then
                    'If the parent has a different number of permissions in its ACL
                    'then it cannot be the same
                    If ParentNode.PermissionsCount <> NodeToMatch.PermissionsCount Then
                        ' A different PermissionsCount rules out a match without comparing any
                        ' entries.
                        PermissionsValue = False
                    Else
                        'Check that every permission appears in both nodes
                        Dim AllElementsInChildContainedInParent As Boolean = True

                        ' Containment is tested both ways through Children.Contains, which depends
                        ' on how PermissionsTreeNode defines equality. Non-permission children,
                        ' such as subfolders, are ignored.
                        For Each ParentChild In ParentNode.Children
                            If ParentChild.IsPermissionsNode = True Then
                                If NodeToMatch.Children.Contains(ParentChild) = False Then
                                    AllElementsInChildContainedInParent = False
                                    Exit For
                                End If
                            End If
                        Next

                        'Only check the reverse direction if the first check passed
                        If AllElementsInChildContainedInParent = True Then
                            For Each ChildNodeChild In NodeToMatch.Children
                                If ChildNodeChild.IsPermissionsNode = True Then
                                    If ParentNode.Children.Contains(ChildNodeChild) = False Then
                                        AllElementsInChildContainedInParent = False
                                        Exit For
                                    End If
                                End If
                            Next
                        End If

                        PermissionsValue = AllElementsInChildContainedInParent

                    End If
                Else
                    'If here then the directory is a root folder and so has no
                    'parent to compare against
                    Return True
                End If

            ElseIf Filter.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.ApplyTo Then
                If Node.IsPermissionsNode = True Then
                    PermissionsValue = Node.ApplyTo
                Else
                    Return True
                End If
            ElseIf Filter.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.PrincipalSid Then
                If Node.IsPermissionsNode = False Then Return True
                ' Plain expansion checks the principal plus its direct and primary members, but
                ' not the members of member groups.
                If (Filter.Value.Options And FilterValue.ValueOption.ExpandGroupMembership) = FilterValue.ValueOption.ExpandGroupMembership Then
                    'Check the principal itself along with its direct and primary group members
                    Dim GroupList As New List(Of SecurityPrincipalDetails)
                    GroupList.AddRange(Node.Principal.GroupMembers)
                    GroupList.AddRange(Node.Principal.PrimaryGroupMembers)
                    GroupList.Add(Node.Principal)
                    PermissionsValue = GroupList

                ElseIf (Filter.Value.Options And FilterValue.ValueOption.ExpandNestedGroupMembership) = FilterValue.ValueOption.ExpandNestedGroupMembership Then
                    'Check the principal along with all members of nested groups
                    Dim GroupList As New List(Of SecurityPrincipalDetails)
                    ' GetFlatMemberList already includes the principal itself, so only the primary
                    ' members are added here.
                    GroupList.AddRange(GetFlatMemberList(Node.Principal))
                    GroupList.AddRange(Node.Principal.PrimaryGroupMembers)
                    PermissionsValue = GroupList
                Else
                    PermissionsValue = Node.Principal.Sid
                End If
            ElseIf Filter.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.PrincipalType Then
                If Node.IsPermissionsNode = True Then
                    ' Disabled computers and users count as computer and user. Any other node type
                    ' leaves the value Nothing, which fails the item.
                    If Node.Type = PermissionsTreeNode.PermissionsTreeNodeType.Computer _
                    OrElse Node.Type = PermissionsTreeNode.PermissionsTreeNodeType.DisabledComputer Then
                        PermissionsValue = "computer"
                    ElseIf Node.Type = PermissionsTreeNode.PermissionsTreeNodeType.User _
                    OrElse Node.Type = PermissionsTreeNode.PermissionsTreeNodeType.DisabledUser Then
                        PermissionsValue = "user"
                    ElseIf Node.Type = PermissionsTreeNode.PermissionsTreeNodeType.Group Then
                        PermissionsValue = "group"
                    ElseIf Node.Type = PermissionsTreeNode.PermissionsTreeNodeType.Other Then
                        PermissionsValue = "other"
                    ElseIf Node.Type = PermissionsTreeNode.PermissionsTreeNodeType.Unknown Then
                        PermissionsValue = "unknown"
                    End If
                Else
                    Return True
                End If
            ElseIf Filter.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.PrincipalName Then
                If Node.IsPermissionsNode = True Then
                    If (Filter.Value.Options And FilterValue.ValueOption.ExpandGroupMembership) = FilterValue.ValueOption.ExpandGroupMembership Then
                        'Check the principal itself along with its direct and primary group members
                        Dim GroupList As New List(Of SecurityPrincipalDetails)
                        GroupList.AddRange(Node.Principal.GroupMembers)
                        GroupList.AddRange(Node.Principal.PrimaryGroupMembers)
                        GroupList.Add(Node.Principal)
                        PermissionsValue = GroupList

                    ElseIf (Filter.Value.Options And FilterValue.ValueOption.ExpandNestedGroupMembership) = FilterValue.ValueOption.ExpandNestedGroupMembership Then
                        'Check the principal along with all members of nested groups
                        Dim GroupList As New List(Of SecurityPrincipalDetails)
                        GroupList.AddRange(GetFlatMemberList(Node.Principal))
                        GroupList.AddRange(Node.Principal.PrimaryGroupMembers)
                        PermissionsValue = GroupList
                    Else
                        ' Example: filter value user1 against SALES\User1 compares User1; a filter
                        ' value containing a backslash compares the full name.
                        PermissionsValue = Node.Principal.PrincipalName
                        'Only compare the account part if the filter value has no domain
                        If Not CStr(Filter.Value.RawValue).Contains("\") Then
                            If Node.Principal.PrincipalName.Contains("\") Then
                                PermissionsValue = Node.Principal.PrincipalName.Split("\"c)(1)
                            End If
                        End If
                    End If
                Else
                    Return True
                End If
            ElseIf Filter.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.GroupEmpty Then
                If Node.IsPermissionsNode = True Then
                    PermissionsValue = Node.Principal.IsEmptyGroup
                Else
                    Return True
                End If
            ElseIf Filter.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.GroupScope Then
                If Node.IsPermissionsNode = True Then
                    PermissionsValue = Node.Principal.GroupScope
                Else
                    Return True
                End If
            ElseIf Filter.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.DomainDnsName Then
                If Node.IsPermissionsNode = True Then
                    PermissionsValue = Node.Principal.DomainDnsName
                Else
                    Return True
                End If
            ElseIf Filter.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.DomainNetbiosName Then
                If Node.IsPermissionsNode = True Then
                    PermissionsValue = Node.Principal.DomainNetbiosName
                Else
                    Return True
                End If
            End If
        End If

        ' A Nothing value, such as an unmapped principal type, fails the item.
        If PermissionsValue IsNot Nothing Then

            ' When expansion options are set, the value is expected to be a principal list built
            ' above, and the first entry that matches returns True.
            If (Filter.Value.Options And FilterValue.ValueOption.ExpandGroupMembership) = FilterValue.ValueOption.ExpandGroupMembership _
            OrElse (Filter.Value.Options And FilterValue.ValueOption.ExpandNestedGroupMembership) = FilterValue.ValueOption.ExpandNestedGroupMembership Then
                'Match if any principal in the list matches the filter
                For Each Value As SecurityPrincipalDetails In CType(PermissionsValue, List(Of SecurityPrincipalDetails))
                    Dim ValueToMatch As String = Value.PrincipalName
                    If Filter.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.PrincipalName Then
                        'Extract only the user part of the value to test for match
                        If Not CStr(Filter.Value.RawValue).Contains("\") Then
                            If Value.PrincipalName.Contains("\") Then
                                ValueToMatch = Value.PrincipalName.Split("\"c)(1)
                            End If
                        End If
                    ElseIf Filter.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.PrincipalSid Then
                        ' SID filters compare each member's SID string, and name filters its name,
                        ' shortened as above when the filter has no domain.
                        ValueToMatch = Value.Sid
                    End If
                    ' Each entry's own SID object is passed, so the Everyone check looks at the
                    ' member rather than at the rule's principal.
                    If NodeValueMatchesFilter(Filter, ValueToMatch, Value.SidObject) = True Then Return True
                Next
            Else
                Return NodeValueMatchesFilter(Filter, PermissionsValue, Node.Principal.SidObject)
            End If
        End If

        'If we get here then either there was no permission value and so the item can't match
        'the filter or the value didn't match the filter
        Return False

    End Function

    ''' <summary>
    ''' Builds a depth-first list of a principal and every principal reachable through GroupMembers,
    ''' root first. Primary members of nested groups are not included, and a member that appears
    ''' under two groups appears twice.
    ''' </summary>
    Private Shared Function GetFlatMemberList(RootPrincipal As SecurityPrincipalDetails) As List(Of SecurityPrincipalDetails)
        Dim Result As New List(Of SecurityPrincipalDetails)()
        Result.Add(RootPrincipal)
        If RootPrincipal.GroupMembers IsNot Nothing Then
            For Each Member In RootPrincipal.GroupMembers
                Result.AddRange(GetFlatMemberList(Member))
            Next
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Applies the filter's operator to one value. Is and Is Not compare booleans, case-insensitive
    ''' strings, or apply-to and group-scope enum values. Begins With, Ends With and the Contains
    ''' operators compare strings case-insensitively in the current culture, and Contains also
    ''' covers simple permission lists and advanced permission bit masks. Any operator and
    ''' value-type pairing not handled returns False.
    ''' </summary>
    Private Shared Function NodeValueMatchesFilter(Filter As FilterItem, NodeValue As Object, Sid As SecurityIdentifier) As Boolean

        If Filter.PropertyOperator.Type = FilterPropertyOperator.PropertyOperatorType.IsOperator Then

            If Filter.TargetProperty.ExpectedValueType = FilterTargetProperty.TargetPropertyValueType.BooleanType Then
                Return CBool(NodeValue) = CBool(Filter.Value.RawValue)
            ElseIf Filter.TargetProperty.ExpectedValueType = FilterTargetProperty.TargetPropertyValueType.StringType Then
                'First check for everyone group exception to match
                If (Filter.Value.Options And FilterValue.ValueOption.ExpandGroupMembership) = FilterValue.ValueOption.ExpandGroupMembership _
                OrElse (Filter.Value.Options And FilterValue.ValueOption.ExpandNestedGroupMembership) = FilterValue.ValueOption.ExpandNestedGroupMembership Then
                    If Filter.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.PrincipalName _
                    OrElse Filter.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.PrincipalSid Then
                        ' With expansion on, Everyone and Authenticated Users match a principal
                        ' filter regardless of the value, and the Is Not branch below returns True
                        ' for them as well.
                        If EveryoneSidMatchesPrincipalFilter Then
                            If Sid.IsWellKnown(WellKnownSidType.WorldSid) OrElse
                            Sid.IsWellKnown(WellKnownSidType.AuthenticatedUserSid) Then
                                Return True
                            End If
                        End If
                    End If
                End If
                Return String.Compare(NodeValue, Filter.Value.RawValue, True) = 0
            ElseIf Filter.TargetProperty.ExpectedValueType = FilterTargetProperty.TargetPropertyValueType.ApplyToType Then
                Return CType(Filter.Value.RawValue, PermissionsReporter.ApplyToOption) = CType(NodeValue, PermissionsReporter.ApplyToOption)
            ElseIf Filter.TargetProperty.ExpectedValueType = FilterTargetProperty.TargetPropertyValueType.GroupScopeType Then
                Return CType(Filter.Value.RawValue, PermissionsReporter.GroupScopeOption) = CType(NodeValue, PermissionsReporter.GroupScopeOption)
            End If

        ElseIf Filter.PropertyOperator.Type = FilterPropertyOperator.PropertyOperatorType.IsNotOperator Then

            If Filter.TargetProperty.ExpectedValueType = FilterTargetProperty.TargetPropertyValueType.BooleanType Then
                Return Not CBool(NodeValue) = CBool(Filter.Value.RawValue)
            ElseIf Filter.TargetProperty.ExpectedValueType = FilterTargetProperty.TargetPropertyValueType.StringType Then
                'First check for everyone group exception to match
                If (Filter.Value.Options And FilterValue.ValueOption.ExpandGroupMembership) = FilterValue.ValueOption.ExpandGroupMembership _
                OrElse (Filter.Value.Options And FilterValue.ValueOption.ExpandNestedGroupMembership) = FilterValue.ValueOption.ExpandNestedGroupMembership Then
                    If Filter.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.PrincipalName _
                    OrElse Filter.TargetProperty.Type = FilterTargetProperty.TargetPropertyType.PrincipalSid Then
                        If EveryoneSidMatchesPrincipalFilter Then
                            If Sid.IsWellKnown(WellKnownSidType.WorldSid) OrElse
                            Sid.IsWellKnown(WellKnownSidType.AuthenticatedUserSid) Then
                                Return True
                            End If
                        End If
                    End If
                End If
                Return String.Compare(NodeValue, Filter.Value.RawValue, True) <> 0
            ElseIf Filter.TargetProperty.ExpectedValueType = FilterTargetProperty.TargetPropertyValueType.ApplyToType Then
                Return Not CType(Filter.Value.RawValue, PermissionsReporter.ApplyToOption) = CType(NodeValue, PermissionsReporter.ApplyToOption)
            ElseIf Filter.TargetProperty.ExpectedValueType = FilterTargetProperty.TargetPropertyValueType.GroupScopeType Then
                Return Not CType(Filter.Value.RawValue, PermissionsReporter.GroupScopeOption) = CType(NodeValue, PermissionsReporter.GroupScopeOption)
            End If

        ElseIf Filter.PropertyOperator.Type = FilterPropertyOperator.PropertyOperatorType.BeginsWith Then

            Return CStr(NodeValue).StartsWith(Filter.Value.RawValue, StringComparison.CurrentCultureIgnoreCase)

        ElseIf Filter.PropertyOperator.Type = FilterPropertyOperator.PropertyOperatorType.EndsWith Then

            Return CStr(NodeValue).EndsWith(Filter.Value.RawValue, StringComparison.CurrentCultureIgnoreCase)

        ElseIf Filter.PropertyOperator.Type = FilterPropertyOperator.PropertyOperatorType.DoesNotBeginWith Then

            Return Not CStr(NodeValue).StartsWith(Filter.Value.RawValue, StringComparison.CurrentCultureIgnoreCase)

        ElseIf Filter.PropertyOperator.Type = FilterPropertyOperator.PropertyOperatorType.DoesNotEndWith Then

            Return Not CStr(NodeValue).EndsWith(Filter.Value.RawValue, StringComparison.CurrentCultureIgnoreCase)

        ElseIf Filter.PropertyOperator.Type = FilterPropertyOperator.PropertyOperatorType.Contains Then

            If Filter.TargetProperty.ExpectedValueType = FilterTargetProperty.TargetPropertyValueType.SimplePermissionType Then
                Return CType(NodeValue, List(Of PermissionsReporter.SimplePermission)).Contains(CType(Filter.Value.RawValue, PermissionsReporter.SimplePermission))
            ElseIf Filter.TargetProperty.ExpectedValueType = FilterTargetProperty.TargetPropertyValueType.AdvancedPermissionType Then
                ' Matches when every bit of the chosen advanced permission is present. Example:
                ' ReadAndExecute (0x200A9) contains ReadData (0x1) and ExecuteFile (0x20), but not
                ' WriteData (0x2).
                Return ((CType(NodeValue, FileSystemRights) And CType(Filter.Value.RawValue, AdvancedPermission).RawValue) = CType(Filter.Value.RawValue, AdvancedPermission).RawValue)
            Else
                Return CStr(NodeValue).IndexOf(Filter.Value.RawValue, 0, StringComparison.CurrentCultureIgnoreCase) > -1
            End If

        ElseIf Filter.PropertyOperator.Type = FilterPropertyOperator.PropertyOperatorType.DoesNotContain Then

            If Filter.TargetProperty.ExpectedValueType = FilterTargetProperty.TargetPropertyValueType.SimplePermissionType Then
                Return Not CType(NodeValue, List(Of PermissionsReporter.SimplePermission)).Contains(CType(Filter.Value.RawValue, PermissionsReporter.SimplePermission))
            ElseIf Filter.TargetProperty.ExpectedValueType = FilterTargetProperty.TargetPropertyValueType.AdvancedPermissionType Then
                Return Not ((CType(NodeValue, FileSystemRights) And CType(Filter.Value.RawValue, AdvancedPermission).RawValue) = CType(Filter.Value.RawValue, AdvancedPermission).RawValue)
            Else
                Return CStr(NodeValue).IndexOf(Filter.Value.RawValue, 0, StringComparison.CurrentCultureIgnoreCase) <= -1
            End If

        End If

        Return False

    End Function

    ''' <summary>
    ''' Returns the text between the leading double backslash and the next backslash: \\fs01\share
    ''' gives fs01. A path such as \\fs01, with no further backslash, throws, and a null or empty
    ''' path returns Nothing. The search starts at index 2, so the path is taken to begin with two
    ''' backslashes.
    ''' </summary>
    Private Shared Function GetServerFromPath(FullPath As String) As String
        If String.IsNullOrEmpty(FullPath) Then
            Return Nothing
        Else
            Dim PathServerNameEndPos As Integer = -1

            PathServerNameEndPos = FullPath.IndexOf("\", 2)

            If PathServerNameEndPos > -1 Then
                Return FullPath.Substring(2, PathServerNameEndPos - 2)
            Else
                Throw New ApplicationException("Could not determine server address due to invalid UNC path")
            End If
        End If
    End Function

#End Region

#End Region

#Region "Shared Functions"

    ''' <summary>
    ''' Maps exact values only; a combined value, or any value outside the six named ones, gives
    ''' "Special".
    ''' </summary>
    Public Shared Function GetSimplePermissionsDescriptionFromEnum(Permissions As PermissionsReporter.SimplePermission) As String
        If Permissions = SimplePermission.FullControl Then
            Return "Full Control"
        ElseIf Permissions = SimplePermission.Modify Then
            Return "Modify"
        ElseIf Permissions = SimplePermission.ReadAndExecute Then
            Return "Read and Execute"
        ElseIf Permissions = SimplePermission.Read Then
            Return "Read"
        ElseIf Permissions = SimplePermission.Write Then
            Return "Write"
        ElseIf Permissions = SimplePermission.ListDirectory Then
            Return "List Folder Contents"
        Else
            Return "Special"
        End If
    End Function

    ''' <summary>
    ''' Builds the text for a list produced by GetSimplePermission. Full Control stands alone, and
    ''' Modify may be followed by Special. Otherwise Read and Execute replaces Read and List Folder
    ''' Contents, and then Write and Special are appended. Example: Read, ListDirectory and Write
    ''' give "Read, List Folder Contents, Write"; an empty list gives "Special".
    ''' </summary>
    Public Shared Function GetSimplePermissionsDescriptionFromList(Permissions As List(Of PermissionsReporter.SimplePermission)) As String
        Dim SimplePermissionsDescription As String = String.Empty
        If Permissions.Contains(SimplePermission.FullControl) Then
            Return "Full Control"
        ElseIf Permissions.Contains(SimplePermission.Modify) Then
            SimplePermissionsDescription = "Modify"
            If Permissions.Contains(SimplePermission.Special) Then
                If Not String.IsNullOrEmpty(SimplePermissionsDescription) Then SimplePermissionsDescription &= ", "
                SimplePermissionsDescription &= "Special"
            End If
            Return SimplePermissionsDescription
        Else
            If Permissions.Contains(SimplePermission.ReadAndExecute) Then
                SimplePermissionsDescription = "Read and Execute"
            Else
                If Permissions.Contains(SimplePermission.Read) Then
                    SimplePermissionsDescription = "Read"
                End If
                If Permissions.Contains(SimplePermission.ListDirectory) Then
                    If Not String.IsNullOrEmpty(SimplePermissionsDescription) Then SimplePermissionsDescription &= ", "
                    SimplePermissionsDescription &= "List Folder Contents"
                End If
            End If
            If Permissions.Contains(SimplePermission.Write) Then
                If Not String.IsNullOrEmpty(SimplePermissionsDescription) Then SimplePermissionsDescription &= ", "
                SimplePermissionsDescription &= "Write"
            End If
            If Permissions.Contains(SimplePermission.Special) Then
                If Not String.IsNullOrEmpty(SimplePermissionsDescription) Then SimplePermissionsDescription &= ", "
                SimplePermissionsDescription &= "Special"
            End If
            If String.IsNullOrEmpty(SimplePermissionsDescription) Then
                Return "Special"
            Else
                Return SimplePermissionsDescription
            End If
        End If
    End Function

    ''' <summary>
    ''' Reduces a rights mask to the simple permissions of the basic permissions view. It tests the
    ''' largest sets first and removes each recognised set's bits, so that whatever is left can flag
    ''' Special. ApplyTo matters only for Read and Execute, which counts as List Folder Contents for
    ''' the folder-and-subfolders scope. An empty result becomes a single Special.
    ''' </summary>
    Public Shared Function GetSimplePermission(FullPermissions As FileSystemRights, ApplyTo As ApplyToOption) As List(Of PermissionsReporter.SimplePermission)
        Dim BasicPermissions As New List(Of PermissionsReporter.SimplePermission)
        ' Full control implies every other simple permission, so all are listed and nothing is
        ' left to test.
        If (FullPermissions And FileSystemRights.FullControl) = FileSystemRights.FullControl Then
            BasicPermissions.Add(SimplePermission.FullControl)
            BasicPermissions.Add(SimplePermission.Modify)
            BasicPermissions.Add(SimplePermission.ReadAndExecute)
            BasicPermissions.Add(SimplePermission.ListDirectory)
            BasicPermissions.Add(SimplePermission.Read)
            BasicPermissions.Add(SimplePermission.Write)
            Return BasicPermissions
        ElseIf (FullPermissions And FileSystemRights.Modify) = FileSystemRights.Modify Then
            BasicPermissions.Add(SimplePermission.Modify)
            BasicPermissions.Add(SimplePermission.ReadAndExecute)
            BasicPermissions.Add(SimplePermission.ListDirectory)
            BasicPermissions.Add(SimplePermission.Read)
            BasicPermissions.Add(SimplePermission.Write)
            ' Example: Modify plus Synchronize is 0x1301BF; removing Modify (0x301BF) leaves
            ' 0x100000, Synchronize alone, so no Special is added.
            FullPermissions = FullPermissions Xor FileSystemRights.Modify
            'Any remaining rights other than synchronize are special permissions
            If Not (FullPermissions = FileSystemRights.Synchronize) _
            AndAlso Not (FullPermissions = 0) Then
                BasicPermissions.Add(SimplePermission.Special)
            End If
            Return BasicPermissions
        Else
            ' Write is removed before Read and Execute is tested, so the two sets are judged
            ' independently.
            If (FullPermissions And FileSystemRights.Write) = FileSystemRights.Write Then
                BasicPermissions.Add(SimplePermission.Write)
                FullPermissions = FullPermissions Xor FileSystemRights.Write
            End If

            If (FullPermissions And FileSystemRights.ReadAndExecute) = FileSystemRights.ReadAndExecute Then
                'Read and execute is shown as list folder contents when it only applies to folders
                If ApplyTo = ApplyToOption.ThisFolderAndSubFolders Then
                    ' Scope 3 gives List Folder Contents alone, and scope 7 gives Read and Execute
                    ' together with Read and List Folder Contents. Any other scope returns Special
                    ' at once, dropping the remaining tests.
                    BasicPermissions.Add(SimplePermission.ListDirectory)
                ElseIf ApplyTo = ApplyToOption.ThisFolderSubFoldersAndFiles Then
                    BasicPermissions.Add(SimplePermission.ReadAndExecute)
                    BasicPermissions.Add(SimplePermission.Read)
                    BasicPermissions.Add(SimplePermission.ListDirectory)
                Else
                    BasicPermissions.Add(SimplePermission.Special)
                    Return BasicPermissions
                End If
                ' Removing Read and Execute also removes the Read bits it contains, so Read is not
                ' added a second time below. Example: ReadAndExecute plus Synchronize with scope 7
                ' leaves only Synchronize.
                FullPermissions = FullPermissions Xor FileSystemRights.ReadAndExecute
            End If

            If (FullPermissions And FileSystemRights.Read) = FileSystemRights.Read Then
                BasicPermissions.Add(SimplePermission.Read)
                FullPermissions = FullPermissions Xor FileSystemRights.Read
            End If

            ' Zero or a bare Synchronize means everything was recognised; anything else adds
            ' Special.
            Select Case FullPermissions
                'If all standard rights have been dealt with then return the basic permissions
                Case 0, FileSystemRights.Synchronize
                Case Else
                    'If further rights remain then flag them as special permissions
                    BasicPermissions.Add(SimplePermission.Special)
                    Return BasicPermissions
            End Select

            ' A mask with no recognised set, for example Synchronize alone, ends up as Special.
            If BasicPermissions.Count = 0 Then BasicPermissions.Add(SimplePermission.Special)
            Return BasicPermissions

        End If

    End Function

    ''' <summary>
    ''' Matches exact single rights only, so a combined mask such as ReadData Or WriteData returns
    ''' "Unrecognised Permission". ExecuteFile and Traverse, ReadData and ListDirectory, WriteData
    ''' and CreateFiles, and AppendData and CreateDirectories are the same FileSystemRights values,
    ''' so each of those Case lines names one value twice.
    ''' </summary>
    Public Shared Function GetAdvancedPermissionsDescription(Permissions As FileSystemRights) As String

        Select Case Permissions
            Case FileSystemRights.FullControl
                Return "Full Control"
            Case FileSystemRights.ExecuteFile, FileSystemRights.Traverse
                Return "Traverse Folder / Execute File"
            Case FileSystemRights.ReadData, FileSystemRights.ListDirectory
                Return "List Folder / Read Data"
            Case FileSystemRights.ReadAttributes
                Return "Read Attributes"
            Case FileSystemRights.ReadExtendedAttributes
                Return "Read Extended Attributes"
            Case FileSystemRights.WriteData, FileSystemRights.CreateFiles
                Return "Create Files / Write Data"
            Case FileSystemRights.AppendData, FileSystemRights.CreateDirectories
                Return "Create Folders / Append Data"
            Case FileSystemRights.WriteAttributes
                Return "Write Attributes"
            Case FileSystemRights.WriteExtendedAttributes
                Return "Write Extended Attributes"
            Case FileSystemRights.DeleteSubdirectoriesAndFiles
                Return "Delete Subfolders and Files"
            Case FileSystemRights.Delete
                Return "Delete"
            Case FileSystemRights.ReadPermissions
                Return "Read Permissions"
            Case FileSystemRights.ChangePermissions
                Return "Change Permissions"
            Case FileSystemRights.TakeOwnership
                Return "Take Ownership"
            Case Else
                Return "Unrecognised Permission"
        End Select

    End Function

    ''' <summary>
    ''' Maps exact values only; ApplyToOption.Unknown (0) or any value outside the seven named
    ''' scopes gives "Unknown".
    ''' </summary>
    Public Shared Function GetApplyToDescription(Options As ApplyToOption) As String

        Select Case Options
            Case ApplyToOption.ThisFolderSubFoldersAndFiles
                Return "This folder, subfolders and files"
            Case ApplyToOption.ThisFolderAndSubFolders
                Return "This folder and subfolders"
            Case ApplyToOption.ThisFolderAndFiles
                Return "This folder and files"
            Case ApplyToOption.FilesOnly
                Return "Files only"
            Case ApplyToOption.SubFoldersOnly
                Return "Subfolders only"
            Case ApplyToOption.ThisFolderOnly
                Return "This folder only"
            Case ApplyToOption.SubFoldersAndFilesOnly
                Return "Subfolders and files only"
            Case Else
                Return "Unknown"
        End Select

    End Function

    ''' <summary>
    ''' Builds the seven editor rows of the basic permissions view in a fixed order: Full Control,
    ''' Modify, Read and Execute, List Folder Contents, Read, Write, Special. Rows for permissions
    ''' in the mask get the allow/deny argument, and rows built without it stand for permissions not
    ''' in the mask. Under Full Control every row except Special carries the argument; under Modify
    ''' every row except Full Control does; otherwise each row follows GetSimplePermission's list.
    ''' </summary>
    Public Shared Function GetSimplePermissionsList(FullPermissions As FileSystemRights, AllowOrDeny As Boolean, ApplyTo As ApplyToOption) As List(Of PermissionsEditorItem)

        Dim PermissionList As New List(Of PermissionsEditorItem)

        Dim BasicPermissions = GetSimplePermission(FullPermissions, ApplyTo)
        If BasicPermissions.Contains(SimplePermission.FullControl) Then
            PermissionList.Add(New PermissionsEditorItem(GetSimplePermissionsDescriptionFromEnum(SimplePermission.FullControl), FileSystemRights.FullControl, AllowOrDeny))
            PermissionList.Add(New PermissionsEditorItem(GetSimplePermissionsDescriptionFromEnum(SimplePermission.Modify), FileSystemRights.Modify, AllowOrDeny))
            PermissionList.Add(New PermissionsEditorItem(GetSimplePermissionsDescriptionFromEnum(SimplePermission.ReadAndExecute), FileSystemRights.ReadAndExecute, AllowOrDeny))
            ' List Folder Contents is represented by the ReadData right in every branch.
            PermissionList.Add(New PermissionsEditorItem(GetSimplePermissionsDescriptionFromEnum(SimplePermission.ListDirectory), FileSystemRights.ReadData, AllowOrDeny))
            PermissionList.Add(New PermissionsEditorItem(GetSimplePermissionsDescriptionFromEnum(SimplePermission.Read), FileSystemRights.Read, AllowOrDeny))
            PermissionList.Add(New PermissionsEditorItem(GetSimplePermissionsDescriptionFromEnum(SimplePermission.Write), FileSystemRights.Write, AllowOrDeny))
            PermissionList.Add(New PermissionsEditorItem With {
                .DisplayName = GetSimplePermissionsDescriptionFromEnum(SimplePermission.Special),
                .SimpleType = SimplePermission.Special
            })
        ElseIf BasicPermissions.Contains(SimplePermission.Modify) Then
            PermissionList.Add(New PermissionsEditorItem(GetSimplePermissionsDescriptionFromEnum(SimplePermission.FullControl), FileSystemRights.FullControl))
            PermissionList.Add(New PermissionsEditorItem(GetSimplePermissionsDescriptionFromEnum(SimplePermission.Modify), FileSystemRights.Modify, AllowOrDeny))
            PermissionList.Add(New PermissionsEditorItem(GetSimplePermissionsDescriptionFromEnum(SimplePermission.ReadAndExecute), FileSystemRights.ReadAndExecute, AllowOrDeny))
            PermissionList.Add(New PermissionsEditorItem(GetSimplePermissionsDescriptionFromEnum(SimplePermission.ListDirectory), FileSystemRights.ReadData, AllowOrDeny))
            PermissionList.Add(New PermissionsEditorItem(GetSimplePermissionsDescriptionFromEnum(SimplePermission.Read), FileSystemRights.Read, AllowOrDeny))
            PermissionList.Add(New PermissionsEditorItem(GetSimplePermissionsDescriptionFromEnum(SimplePermission.Write), FileSystemRights.Write, AllowOrDeny))
            If BasicPermissions.Contains(SimplePermission.Special) Then
                PermissionList.Add(New PermissionsEditorItem With {
                    .DisplayName = GetSimplePermissionsDescriptionFromEnum(SimplePermission.Special),
                    .Allow = AllowOrDeny,
                    .Deny = Not AllowOrDeny,
                    .SimpleType = SimplePermission.Special
                })
            Else
                PermissionList.Add(New PermissionsEditorItem With {
                                   .DisplayName = GetSimplePermissionsDescriptionFromEnum(SimplePermission.Special),
                                   .SimpleType = SimplePermission.Special
                                   })
            End If
        Else
            PermissionList.Add(New PermissionsEditorItem(GetSimplePermissionsDescriptionFromEnum(SimplePermission.FullControl), FileSystemRights.FullControl))
            PermissionList.Add(New PermissionsEditorItem(GetSimplePermissionsDescriptionFromEnum(SimplePermission.Modify), FileSystemRights.Modify))
            If BasicPermissions.Contains(SimplePermission.ReadAndExecute) Then
                PermissionList.Add(New PermissionsEditorItem(GetSimplePermissionsDescriptionFromEnum(SimplePermission.ReadAndExecute), FileSystemRights.ReadAndExecute, AllowOrDeny))
            Else
                PermissionList.Add(New PermissionsEditorItem(GetSimplePermissionsDescriptionFromEnum(SimplePermission.ReadAndExecute), FileSystemRights.ReadAndExecute))
            End If
            If BasicPermissions.Contains(SimplePermission.ListDirectory) Then
                PermissionList.Add(New PermissionsEditorItem(GetSimplePermissionsDescriptionFromEnum(SimplePermission.ListDirectory), FileSystemRights.ReadData, AllowOrDeny))
            Else
                PermissionList.Add(New PermissionsEditorItem(GetSimplePermissionsDescriptionFromEnum(SimplePermission.ListDirectory), FileSystemRights.ReadData))
            End If
            If BasicPermissions.Contains(SimplePermission.Read) Then
                PermissionList.Add(New PermissionsEditorItem(GetSimplePermissionsDescriptionFromEnum(SimplePermission.Read), FileSystemRights.Read, AllowOrDeny))
            Else
                PermissionList.Add(New PermissionsEditorItem(GetSimplePermissionsDescriptionFromEnum(SimplePermission.Read), FileSystemRights.Read))
            End If
            If BasicPermissions.Contains(SimplePermission.Write) Then
                PermissionList.Add(New PermissionsEditorItem(GetSimplePermissionsDescriptionFromEnum(SimplePermission.Write), FileSystemRights.Write, AllowOrDeny))
            Else
                PermissionList.Add(New PermissionsEditorItem(GetSimplePermissionsDescriptionFromEnum(SimplePermission.Write), FileSystemRights.Write))
            End If
            If BasicPermissions.Contains(SimplePermission.Special) Then
                PermissionList.Add(New PermissionsEditorItem With {
                    .DisplayName = GetSimplePermissionsDescriptionFromEnum(SimplePermission.Special),
                    .Allow = AllowOrDeny,
                    .Deny = Not AllowOrDeny,
                    .SimpleType = SimplePermission.Special
                })
            Else
                PermissionList.Add(New PermissionsEditorItem With {
                                   .DisplayName = GetSimplePermissionsDescriptionFromEnum(SimplePermission.Special),
                                   .SimpleType = SimplePermission.Special
                                   })
            End If
        End If


        Return PermissionList

    End Function

    ''' <summary>
    ''' Returns fourteen editor rows in a fixed order, one per advanced right; each row passes
    ''' AllowOrDeny only when every bit of its right is in the mask.
    ''' </summary>
    Public Shared Function GetAssignedAdvancedPermissions(FullPermissions As FileSystemRights, AllowOrDeny As Boolean) As List(Of PermissionsEditorItem)

        'Go through all available permissions. If the
        'entry is present in the permission selection then
        'add it checked, otherwise add it unchecked
        Return New List(Of PermissionsEditorItem) From {
        CreatePermissionsListEntry(FullPermissions, FileSystemRights.FullControl, AllowOrDeny),
        CreatePermissionsListEntry(FullPermissions, FileSystemRights.ExecuteFile, AllowOrDeny),
        CreatePermissionsListEntry(FullPermissions, FileSystemRights.ReadData, AllowOrDeny),
        CreatePermissionsListEntry(FullPermissions, FileSystemRights.ReadAttributes, AllowOrDeny),
        CreatePermissionsListEntry(FullPermissions, FileSystemRights.ReadExtendedAttributes, AllowOrDeny),
        CreatePermissionsListEntry(FullPermissions, FileSystemRights.WriteData, AllowOrDeny),
        CreatePermissionsListEntry(FullPermissions, FileSystemRights.AppendData, AllowOrDeny),
        CreatePermissionsListEntry(FullPermissions, FileSystemRights.WriteAttributes, AllowOrDeny),
        CreatePermissionsListEntry(FullPermissions, FileSystemRights.WriteExtendedAttributes, AllowOrDeny),
        CreatePermissionsListEntry(FullPermissions, FileSystemRights.DeleteSubdirectoriesAndFiles, AllowOrDeny),
        CreatePermissionsListEntry(FullPermissions, FileSystemRights.Delete, AllowOrDeny),
        CreatePermissionsListEntry(FullPermissions, FileSystemRights.ReadPermissions, AllowOrDeny),
        CreatePermissionsListEntry(FullPermissions, FileSystemRights.ChangePermissions, AllowOrDeny),
        CreatePermissionsListEntry(FullPermissions, FileSystemRights.TakeOwnership, AllowOrDeny)}

    End Function

    ''' <summary>
    ''' Lists the same fourteen rights, in the same order, as GetAssignedAdvancedPermissions.
    ''' AdvancedPermission values are what the Contains operators in NodeValueMatchesFilter test bit
    ''' by bit against a rule's mask.
    ''' </summary>
    Public Shared Function GetAdvancedPermissions() As List(Of AdvancedPermission)

        'Return all available advanced permissions
        Return New List(Of AdvancedPermission) From {
        New AdvancedPermission(FileSystemRights.FullControl),
        New AdvancedPermission(FileSystemRights.ExecuteFile),
        New AdvancedPermission(FileSystemRights.ReadData),
        New AdvancedPermission(FileSystemRights.ReadAttributes),
        New AdvancedPermission(FileSystemRights.ReadExtendedAttributes),
        New AdvancedPermission(FileSystemRights.WriteData),
        New AdvancedPermission(FileSystemRights.AppendData),
        New AdvancedPermission(FileSystemRights.WriteAttributes),
        New AdvancedPermission(FileSystemRights.WriteExtendedAttributes),
        New AdvancedPermission(FileSystemRights.DeleteSubdirectoriesAndFiles),
        New AdvancedPermission(FileSystemRights.Delete),
        New AdvancedPermission(FileSystemRights.ReadPermissions),
        New AdvancedPermission(FileSystemRights.ChangePermissions),
        New AdvancedPermission(FileSystemRights.TakeOwnership)}

    End Function

    ''' <summary>
    ''' The all-bits test matters for FullControl: a mask holding only ReadData fails the
    ''' FullControl row because it lacks the other bits, while a FullControl mask passes every row.
    ''' </summary>
    Private Shared Function CreatePermissionsListEntry(ByVal FullPermissions As FileSystemRights, ByVal TargetPermission As FileSystemRights, ByVal AllowOrDeny As Boolean) As PermissionsEditorItem
        'If the permission being tested is present then add it as checked
        If ((FullPermissions) And TargetPermission) = TargetPermission Then
            Return New PermissionsEditorItem(GetAdvancedPermissionsDescription(TargetPermission), TargetPermission, AllowOrDeny)
        Else
            Return New PermissionsEditorItem(GetAdvancedPermissionsDescription(TargetPermission), TargetPermission)
        End If

    End Function

#End Region

    ''' <summary>
    ''' Bit 1 is this folder, 2 is subfolders and 4 is files, and every named scope is the sum of
    ''' its parts: ThisFolderAndFiles = 1 + 4 = 5. This is what lets GetPermissionsNodes merge
    ''' duplicate rules with Or.
    ''' </summary>
    <Flags>
    Public Enum ApplyToOption
        Unknown
        ThisFolderOnly = 1
        SubFoldersOnly = 2
        FilesOnly = 4
        ThisFolderSubFoldersAndFiles = 7
        ThisFolderAndSubFolders = 3
        ThisFolderAndFiles = 5
        SubFoldersAndFilesOnly = 6
    End Enum

    ''' <summary>
    ''' States for DomainDetails.Flags in GetDomainRoot: not yet tried, binding by DNS name worked,
    ''' or use the domain controller's address.
    ''' </summary>
    Friend Enum DomainContactType
        NotTested = 0
        ByDomainName = 1
        ByDomainController = 2
    End Enum

    ''' <summary>
    ''' Generic access bits in the top four bits of an access mask. GENERIC_READ is the sign bit, so
    ''' it is negative as an Integer.
    ''' </summary>
    <Flags>
    Public Enum GenericRights
        GENERIC_READ = &H80000000
        GENERIC_WRITE = &H40000000
        GENERIC_EXECUTE = &H20000000
        GENERIC_ALL = &H10000000
    End Enum

    ''' <summary>
    ''' Unknown (0) is the default scope. GetPrincipalDetails sets Builtin from the SID prefix, or
    ''' any scope from the groupType bits.
    ''' </summary>
    Public Enum GroupScopeOption
        Unknown
        Builtin
        DomainLocal
        [Global]
        Universal
    End Enum

    ''' <summary>
    ''' Numbered sequentially rather than as flags, so its values differ from the ApplyToOption
    ''' members of the same names: ThisFolderSubFoldersAndFiles is 2 here and 7 there, and a plain
    ''' cast between the two changes the meaning.
    ''' </summary>
    Public Enum LegacyApplyToOption
        Unknown = 0
        ThisFolderOnly = 1
        ThisFolderSubFoldersAndFiles
        ThisFolderAndSubFolders
        ThisFolderAndFiles
        SubFoldersAndFilesOnly
        SubFoldersOnly
        FilesOnly
    End Enum

    ''' <summary>
    ''' The four values listed in the remarks of MapGenericRightsToFileSystemRights. That method
    ''' builds the same masks from FileSystemRights members rather than from these constants.
    ''' </summary>
    Public Enum MappedGenericRights
        FILE_GENERIC_EXECUTE = &H1200A0
        FILE_GENERIC_READ = &H120089
        FILE_GENERIC_WRITE = &H120116
        FILE_GENERIC_ALL = &H1F01FF
    End Enum

    ''' <summary>
    ''' FullControl equals FILE_GENERIC_ALL. This class compares these values only for equality and
    ''' list membership, never by bit tests, and GetSimplePermission returns them as separate list
    ''' entries.
    ''' </summary>
    <Flags>
    Public Enum SimplePermission
        FullControl = &H1F01FF
        Modify = &H301BF
        ReadAndExecute = &H200A9
        ListDirectory = &H1
        Read = &H20089
        Write = &H116
        Special = &H3B9AC9FF
    End Enum

End Class
