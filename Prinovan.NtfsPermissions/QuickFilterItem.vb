Option Explicit On
Option Strict On
Option Infer Off

''' <summary>
''' One entry in the quick filter list. It holds only a filter type; the display text is derived
''' from that type and is never stored.
''' </summary>
Public Class QuickFilterItem
    Public Enum QuickFilterType
        ''' <summary>
        ''' Only include domain accounts (excludes built in accounts)
        ''' </summary>
        ExcludeBuiltIn = 1
        ''' <summary>
        ''' Only include items where specified account/group not used
        ''' </summary>
        ExcludeSpecifiedPrincipal = 2
        ''' <summary>
        ''' Only include items where specified account/group used with explicit permissions
        ''' </summary>
        SpecifiedPrincipalExplicitAllowed = 3
        ''' <summary>
        ''' Only include items where specified account/group used with explicit and inherited ('Include Group Membership') permissions
        ''' </summary>
        SpecifiedPrincipalIncludeGroupMembershipAllowed = 4
        ''' <summary>
        ''' Only include items with users/groups that have been deleted
        ''' </summary>
        UnknownPrincipal = 5
        ''' <summary>
        ''' Only include items from the specific domain
        ''' </summary>
        SpecifiedDomain = 6
        ''' <summary>
        ''' Excludes items with permissions identical to parent directory
        ''' </summary>
        ExcludeWhenPermissionsMatchParent = 7
        ''' <summary>
        ''' Only include directories that are not inheriting permissions
        ''' </summary>
        DirectoryNotInheriting = 8
        ''' <summary>
        ''' Only include items where specified account/group used with explicit deny permission
        ''' </summary>
        SpecifiedPrincipalExplicitDenied = 9
        ''' <summary>
        ''' Only include items where specified account/group used with explicit and inherited ('Include Group Membership') deny permissions
        ''' </summary>
        SpecifiedPrincipalIncludeGroupMembershipDenied = 10
        ''' <summary>
        ''' Only include directories with inherited permissions
        ''' </summary>
        ExcludeInheritedPermissions = 11
        ''' <summary>
        ''' Only include directories where specified account does not have either allow or deny permission (even via group membership).
        ''' </summary>
        DirectoriesWithoutSpecifiedPermission = 12
    End Enum
    ''' <summary>
    ''' Defaults to 0, which is not a defined member, so an item whose Type was never set reports
    ''' "Unrecognised Quick Filter".
    ''' </summary>
    Private _Type As QuickFilterType

    ''' <summary>
    ''' Every defined member has its own case here, so a new enum member needs a case added or it
    ''' falls through to the unrecognised text. Case Else is also reached by integers cast to the
    ''' enum that match no member.
    ''' </summary>
    ReadOnly Property DisplayText As String
        Get
            ' function used only to provide a default display text options
            Select Case Type
                Case QuickFilterType.ExcludeSpecifiedPrincipal
                    Return "Exclude specified account"
                Case QuickFilterType.SpecifiedPrincipalExplicitAllowed
                    Return "Specified account/group is granted permission"
                Case QuickFilterType.SpecifiedPrincipalIncludeGroupMembershipAllowed
                    Return "Specified account/group is granted permission explicitly or via group membership"
                Case QuickFilterType.UnknownPrincipal
                    Return "Account does not exist or name cannot be resolved"
                Case QuickFilterType.ExcludeBuiltIn
                    Return "Only domain accounts (i.e not built in)"
                Case QuickFilterType.SpecifiedDomain
                    Return "Only accounts from specified domain"
                Case QuickFilterType.ExcludeWhenPermissionsMatchParent
                    Return "Exclude directories with permissions identical to parent directory"
                Case QuickFilterType.DirectoryNotInheriting
                    Return "Only directories that are not inheriting permissions"
                Case QuickFilterType.SpecifiedPrincipalExplicitDenied
                    Return "Specified account/group is denied permission"
                Case QuickFilterType.SpecifiedPrincipalIncludeGroupMembershipDenied
                    Return "Specified account/group is denied permission explicitly or via group membership"
                Case QuickFilterType.ExcludeInheritedPermissions
                    Return "Exclude inherited permissions"
                Case QuickFilterType.DirectoriesWithoutSpecifiedPermission
                    Return "Only directories where specified account/group is not used in permissions"
                Case Else
                    Return "Unrecognised Quick Filter"
            End Select

        End Get
    End Property

    Property Type As QuickFilterType
        Set(value As QuickFilterType)
            _Type = value

        End Set
        Get
            Return _Type
        End Get
    End Property

    ''' <summary>
    ''' Builds new instances on every call, so a caller can change an item without affecting later
    ''' lists. List order is display order. ExcludeBuiltIn, ExcludeSpecifiedPrincipal and the two
    ''' IncludeGroupMembership types are not offered here, although DisplayText covers them.
    ''' </summary>
    Public Shared Function GetAvailableQuickFilters() As List(Of QuickFilterItem)
        Return New List(Of QuickFilterItem) From {
            New QuickFilterItem With {.Type = QuickFilterItem.QuickFilterType.DirectoryNotInheriting},
            New QuickFilterItem With {.Type = QuickFilterItem.QuickFilterType.ExcludeWhenPermissionsMatchParent},
            New QuickFilterItem With {.Type = QuickFilterItem.QuickFilterType.ExcludeInheritedPermissions},
            New QuickFilterItem With {.Type = QuickFilterItem.QuickFilterType.SpecifiedPrincipalExplicitAllowed},
            New QuickFilterItem With {.Type = QuickFilterItem.QuickFilterType.SpecifiedPrincipalExplicitDenied},
            New QuickFilterItem With {.Type = QuickFilterItem.QuickFilterType.DirectoriesWithoutSpecifiedPermission},
            New QuickFilterItem With {.Type = QuickFilterItem.QuickFilterType.UnknownPrincipal},
            New QuickFilterItem With {.Type = QuickFilterItem.QuickFilterType.SpecifiedDomain}
            }
    End Function
End Class
