' Wraps System.DirectoryServices queries against Active Directory as shared functions that keep no
' mutable state of their own: converting logon and password attributes to local dates, mapping
' between sAMAccountName, user principal name and NETBIOS account names, searching a domain and
' its well-known security principals, reading group membership directly, by primary group ID and
' through a global catalog, and building escaped SID and GUID filter values. Methods either work
' on a SearchResult or DirectoryEntry the caller supplies, or open their own DirectoryEntry and
' DirectorySearcher and dispose of them before returning. Overloads that take a domain name bind
' to that domain's root entry and hand it to the DirectoryEntry overloads. Several methods rethrow
' any failure as an ApplicationException that carries the inner message, and the only state passed
' between calls is the caller-owned Cache given to GetPrimaryGroup.
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Security.Principal
Public Class DomainSearcher

    Public Const COMPUTER_SAM_TYPE As Integer = 805306369
    Public Const USER_SAM_TYPE As Integer = 805306368
    Public Const ACCOUNT_NEVER_EXPIRES As Long = 9223372036854775807
    ''' <summary>
    ''' Compared with each access rule's ObjectType in UserCanChangePassword, so only rules scoped
    ''' to this object type count there.
    ''' </summary>
    Private Shared CHANGE_PASSWORD_GUID As Guid = New Guid("ab721a53-1e2f-11d0-9819-00aa0040529b")

    ''' <summary>
    ''' Returns the latest of lastLogon, lastLogonTimeStamp and, under one condition, pwdLastSet,
    ''' all converted to local time by GetDateFromADInterval. A missing or zero attribute comes back
    ''' as Date's default value, so it can never be picked as the latest.
    ''' </summary>
    Public Shared Function GetComputerLastLogonTime(ByVal ComputerSearchResult As SearchResult) As Date

        Dim ComputerLastLogon As Date = GetDateFromADInterval(ComputerSearchResult, "lastLogon")
        Dim ComputerLastSet As Date = GetDateFromADInterval(ComputerSearchResult, "pwdLastSet")
        Dim ComputerLastLogonTimeStamp As Date = GetDateFromADInterval(ComputerSearchResult, "lastLogonTimeStamp")
        ' The raw whenCreated text has any ".0Z" suffix removed before parsing, and the parsed
        ' value is then shifted to local time so that it lines up with the other three dates.
        Dim CreateDate As Date = DateTime.Parse(CStr(ComputerSearchResult.Properties("whenCreated")(0)).Replace(".0Z", [String].Empty)).ToLocalTime

        ' pwdLastSet is only considered when it differs from the creation time. Both dates are
        ' compared in their default string form, so values that look the same at the precision of
        ' that form count as equal.
        If CStr(ComputerLastSet) <> CStr(CreateDate) Then
            ' DateDiff(Second, a, b) is positive only when b is at least one whole second later
            ' than a. For example, a lastLogon of 09:00:00 and a pwdLastSet of 09:00:05 give 5, so
            ' pwdLastSet replaces it.
            If DateDiff(DateInterval.Second, ComputerLastLogon, ComputerLastSet) > 0 Then ComputerLastLogon = ComputerLastSet
        End If
        ' lastLogonTimeStamp is compared after the pwdLastSet step, so it wins whenever it is
        ' later than the result of that step.
        If DateDiff(DateInterval.Second, ComputerLastLogon, ComputerLastLogonTimeStamp) > 0 Then ComputerLastLogon = ComputerLastLogonTimeStamp

        Return ComputerLastLogon

    End Function

    ''' <summary>
    ''' Same rule as for computers but without pwdLastSet: the later of lastLogon and
    ''' lastLogonTimeStamp. If both are missing, Date's default value is returned.
    ''' </summary>
    Public Shared Function GetUserLastLogonTime(ByVal UserSearchResult As SearchResult) As Date

        Dim UserLastLogon As Date = GetDateFromADInterval(UserSearchResult, "lastLogon")
        Dim UserLastLogonTimeStamp As Date = GetDateFromADInterval(UserSearchResult, "lastLogonTimeStamp")

        If DateDiff(DateInterval.Second, UserLastLogon, UserLastLogonTimeStamp) > 0 Then UserLastLogon = UserLastLogonTimeStamp

        Return UserLastLogon

    End Function


    ''' <summary>
    ''' Resolves the NETBIOS domain name to its DNS name through the native network helper, then
    ''' runs the sAMAccountName lookup against that DNS domain.
    ''' </summary>
    Public Shared Function GetUserPrincipalNameFromNetbiosName(ByVal NetbiosDomainName As String, ByVal Username As String) As String

        Dim DnsDomainName As String = WindowsApi.NativeNetwork.GetDnsDomainNameFromNetbiosDomainName(NetbiosDomainName)

        Return GetUserPrincipalNameFromSamAccountName(Username, DnsDomainName)

    End Function

    ''' <summary>
    ''' Binds to the root of the named DNS domain and looks for exactly one object whose
    ''' sAMAccountName equals Username. Special characters are escaped by Paths before the value
    ''' goes into the filter.
    ''' </summary>
    Public Shared Function GetUserPrincipalNameFromSamAccountName(ByVal Username As String, ByVal DnsDomainName As String) As String

        Using DirectoryEntry As New DirectoryEntry("LDAP://" & DnsDomainName)
            Using DirectorySearcher As New DirectorySearcher(DirectoryEntry)

                ' A nonzero PageSize makes FindAll page through results rather than stop at the
                ' server's size limit. The same value is used for every search in this class.
                DirectorySearcher.PageSize = 1000
                DirectorySearcher.Filter = "sAMAccountName=" & Paths.ReplaceLdapFilterValueSpecialChars(Username)
                DirectorySearcher.PropertiesToLoad.Add("userPrincipalName")

                Using SearchResults As SearchResultCollection = DirectorySearcher.FindAll

                    ' No match and more than one match both throw. A single match that has no
                    ' userPrincipalName returns an empty string rather than Nothing.
                    If SearchResults.Count = 0 Then
                        Throw New ApplicationException("No account with a username of " & Username & " could be found in the " & DnsDomainName & " domain")
                    ElseIf SearchResults.Count = 1 Then
                        If SearchResults(0).Properties.Contains("userPrincipalName") Then
                            Return CStr(SearchResults.Item(0).Properties("userPrincipalName")(0))
                        Else
                            Return String.Empty
                        End If
                    Else
                        Throw New ApplicationException("Multiple accounts with a username of " & Username & " were found in the " & DnsDomainName & " domain")
                    End If

                End Using

            End Using
        End Using

    End Function

    ''' <summary>
    ''' Turns a user principal name into DOMAIN\sAMAccountName. The domain part comes from the
    ''' native DNS-to-NETBIOS lookup, and the account part comes from a directory search on the
    ''' exact userPrincipalName.
    ''' </summary>
    Public Shared Function GetNetbiosAccountNameFromUserPrincipalName(ByVal UserPrincipalName As String) As String

        ' Rejects strings without an @ and strings of two characters or fewer. Passing this check
        ' does not guarantee that text follows the @.
        If UserPrincipalName.Contains("@") = False OrElse UserPrincipalName.Length <= 2 Then
            Throw New ArgumentException("User principal name is in an invalid format", "UserPrincipalName")
        End If

        ' Takes the text after the first @ and up to any second @ as the DNS domain to bind to and
        ' to resolve.
        Dim DnsDomainName As String = UserPrincipalName.Split("@"c)(1)
        Dim NetbiosAccountName As String
        ' The NETBIOS name is resolved before the search runs, so a failed lookup throws before
        ' any directory query happens.
        Dim NetbiosDomainName As String = WindowsApi.NativeNetwork.GetNetbiosDomainNameFromDnsDomainname(DnsDomainName)

        Using DirectoryEntry As New DirectoryEntry("LDAP://" & DnsDomainName)
            Using DirectorySearcher As New DirectorySearcher(DirectoryEntry)

                DirectorySearcher.PageSize = 1000
                DirectorySearcher.Filter = "userPrincipalName=" & Paths.ReplaceLdapFilterValueSpecialChars(UserPrincipalName)
                DirectorySearcher.PropertiesToLoad.Add("sAMAccountName")

                Using SearchResults As SearchResultCollection = DirectorySearcher.FindAll

                    If SearchResults.Count = 0 Then
                        Throw New ApplicationException("No account with a user principal name of " & UserPrincipalName & " could be found in the " & DnsDomainName & " domain")
                    ElseIf SearchResults.Count = 1 Then
                        If SearchResults(0).Properties.Contains("sAMAccountName") Then
                            ' The result is built as NetbiosDomainName, a backslash, then the
                            ' first sAMAccountName value. A single match without sAMAccountName
                            ' gives an empty string.
                            NetbiosAccountName = NetbiosDomainName & "\" & CStr(SearchResults.Item(0).Properties("sAMAccountName")(0))
                        Else
                            NetbiosAccountName = String.Empty
                        End If
                    Else
                        Throw New ApplicationException("Multiple accounts with a user principal name of " & UserPrincipalName & " were found in the " & DnsDomainName & " domain")
                    End If

                End Using

            End Using
        End Using

        Return NetbiosAccountName

    End Function

    ''' <summary>
    ''' Searches one domain with a caller-supplied LDAP filter and turns each hit into a
    ''' PrincipalInfo. When the filter includes the well-known-principal clause from Paths, the
    ''' search is repeated under the forest's well-known security principals container. Results keep
    ''' the directory's order, with domain hits first and then well-known hits.
    ''' </summary>
    Public Shared Function FindObjects(ByVal DomainToSearch As String, ByVal Filter As String, ByVal Username As String, ByVal Password As String) As List(Of PrincipalInfo)

        Dim Results As New List(Of PrincipalInfo)

        ' The domain is located through DomainInfo.GetDomainContext with the same credentials, and
        ' its root DirectoryEntry becomes the search base.
        Using Domain As DirectoryServices.ActiveDirectory.Domain = DirectoryServices.ActiveDirectory.Domain.GetDomain(DomainInfo.GetDomainContext(DomainToSearch, Username, Password))
            Using DomainEntry As DirectoryEntry = Domain.GetDirectoryEntry()

                ' Explicit credentials and Secure authentication are applied only when Username is
                ' not blank. Otherwise the entry keeps whatever binding Domain.GetDirectoryEntry
                ' gave it.
                If String.IsNullOrWhiteSpace(Username) = False Then
                    DomainEntry.Username = Username
                    DomainEntry.Password = Password
                    DomainEntry.AuthenticationType = DirectoryServices.AuthenticationTypes.Secure
                End If

                Using Searcher As DirectorySearcher = New DirectorySearcher(DomainEntry)

                    Searcher.PageSize = 1000
                    With Searcher.PropertiesToLoad
                        ' Only these seven attributes are loaded. Every field filled below comes
                        ' from this list, so a new field needs its attribute added here first.
                        .AddRange(New String() {"userPrincipalName", "sAMAccountName", "displayName", "cn", "objectSid", "distinguishedName", "objectClass"})
                    End With

                    Searcher.Filter = Filter

                    Using AllResults As SearchResultCollection = Searcher.FindAll()

                        For Each Result As SearchResult In AllResults

                            ' The domain's own foreign security principals (accounts of other
                            ' domains, named by SID) answer the well-known filter too; the
                            ' well-known principals are searched for below.
                            If Result.Properties("objectClass").Contains("foreignSecurityPrincipal") Then Continue For

                            Dim Principal As New PrincipalInfo

                            ' Every principal is tagged with the domain name passed in. The
                            ' NETBIOS lookup is repeated for each result, and if it fails the
                            ' NetbiosDomainName field is simply left at its default.
                            Principal.DnsDomainName = DomainToSearch

                            Try
                                Principal.NetbiosDomainName = WindowsApi.NativeNetwork.GetNetbiosDomainNameFromDnsDomainname(DomainToSearch)
                            Catch ex As Exception

                            End Try

                            ' PrincipalName prefers sAMAccountName and falls back to cn. It stays
                            ' unset if neither attribute is present.
                            If Result.Properties.Contains("sAMAccountName") = True Then
                                Principal.PrincipalName = CStr(Result.Properties("sAMAccountName")(0))
                            ElseIf Result.Properties.Contains("cn") = True Then
                                Principal.PrincipalName = CStr(Result.Properties("cn")(0))
                            End If

                            If Result.Properties.Contains("userPrincipalName") = True Then Principal.UserPrincipalName = CStr(Result.Properties("userPrincipalName")(0)).Trim

                            If Result.Properties.Contains("distinguishedName") = True Then Principal.DistinguishedName = CStr(Result.Properties("distinguishedName")(0)).Trim

                            If Result.Properties.Contains("displayName") = True Then Principal.DisplayName = CStr(Result.Properties("displayName")(0)).Trim

                            ' DisplayName falls back to cn when displayName is missing or only
                            ' whitespace. An empty displayName therefore never wins over a cn.
                            If String.IsNullOrWhiteSpace(Principal.DisplayName) = True AndAlso Result.Properties.Contains("cn") = True Then
                                Principal.DisplayName = CStr(Result.Properties("cn")(0)).Trim
                            End If

                            If Result.Properties.Contains("objectClass") = True Then

                                ' computer is tested first because computer objects also list user
                                ' in objectClass. The user branch also needs person. An object
                                ' matching none of the four classes keeps Type at its default.
                                If Result.Properties("objectClass").Contains("computer") = True Then
                                    Principal.Type = DomainInfo.AdObjectType.Computer
                                ElseIf Result.Properties("objectClass").Contains("user") = True AndAlso Result.Properties("objectClass").Contains("person") = True AndAlso Result.Properties("objectClass").Contains("computer") = False Then
                                    Principal.Type = DomainInfo.AdObjectType.User
                                ElseIf Result.Properties("objectClass").Contains("group") = True Then
                                    Principal.Type = DomainInfo.AdObjectType.Group
                                ElseIf Result.Properties("objectClass").Contains("contact") = True Then
                                    Principal.Type = DomainInfo.AdObjectType.Contact
                                End If

                            End If

                            ' A SID that cannot be parsed leaves Principal.Sid unset instead of
                            ' dropping the result.
                            If Result.Properties.Contains("objectSid") = True Then
                                Try
                                    Principal.Sid = New SecurityIdentifier(DirectCast(Result.Properties("objectSid")(0), Byte()), 0)
                                Catch ex As Exception

                                End Try
                            End If

                            Results.Add(Principal)

                        Next

                    End Using

                End Using

                ' Well-known security principals (Everyone, Authenticated Users...) live in the
                ' forest's configuration partition, not in the domain. They are named as Windows
                ' names their SID, e.g. NT AUTHORITY\Authenticated Users, not with the domain's name.
                If Filter.Contains(Paths.GetLdapFilterFromObjectType(DomainInfo.AdObjectType.WellKnown)) Then
                    ' As above, credentials only when a username is given.
                    Dim User As String = If(String.IsNullOrWhiteSpace(Username), Nothing, Username)
                    Dim Pass As String = If(User Is Nothing, Nothing, Password)
                    ' RootDSE must be bound first, because the well-known container's path is
                    ' built from its configurationNamingContext. The Using list creates the
                    ' entries in order and disposes of them in reverse.
                    Using RootDse As New DirectoryEntry("LDAP://" & DomainToSearch & "/RootDSE", User, Pass, AuthenticationTypes.Secure),
                        WellKnownEntry As New DirectoryEntry("LDAP://" & DomainToSearch & "/CN=WellKnown Security Principals," & CStr(RootDse.Properties("configurationNamingContext").Value),
                                                             User, Pass, AuthenticationTypes.Secure),
                        Searcher As New DirectorySearcher(WellKnownEntry, Filter, New String() {"cn", "objectSid", "distinguishedName"}),
                        AllResults As SearchResultCollection = Searcher.FindAll()

                        For Each Result As SearchResult In AllResults
                            ' cn, distinguishedName and objectSid are read without a Contains
                            ' check, so each well-known result is expected to carry all three.
                            Dim Principal As New PrincipalInfo With {.DnsDomainName = DomainToSearch,
                                                                     .Type = DomainInfo.AdObjectType.WellKnown,
                                                                     .PrincipalName = CStr(Result.Properties("cn")(0)),
                                                                     .DisplayName = CStr(Result.Properties("cn")(0)),
                                                                     .DistinguishedName = CStr(Result.Properties("distinguishedName")(0)),
                                                                     .Sid = New SecurityIdentifier(DirectCast(Result.Properties("objectSid")(0), Byte()), 0)}
                            Try
                                ' If the lookup fails, the principal keeps its directory name and no domain.
                                Dim Account As WindowsApi.NativeSecurity.SecurityPrincipalInfo = WindowsApi.NativeSecurity.TranslateSidToPrincipal(Principal.Sid)
                                ' A successful SID translation replaces the directory cn with the
                                ' Windows account name and sets the domain part that Windows
                                ' reports.
                                Principal.NetbiosDomainName = Account.Domain
                                Principal.PrincipalName = Account.Name
                                Principal.DisplayName = Account.Name
                            Catch ex As Exception

                            End Try
                            Results.Add(Principal)
                        Next

                    End Using
                End If

            End Using
        End Using

        Return Results

    End Function

    ''' <summary>
    ''' Runs FindObjects with no credentials. A blank Username leaves the domain entry's default
    ''' binding in place, and the RootDSE bind uses Nothing credentials.
    ''' </summary>
    Public Shared Function FindObjects(ByVal DomainToSearch As String, ByVal Filter As String) As List(Of PrincipalInfo)

        Return FindObjects(DomainToSearch, Filter, Nothing, Nothing)

    End Function

    ''' <summary>
    ''' Reads the DACL of the account's own entry and checks the rules whose ObjectType is
    ''' CHANGE_PASSWORD_GUID and whose identity is one of two fixed SIDs or the account's own SID.
    ''' </summary>
    Public Shared Function UserCanChangePassword(ByVal AdObject As SearchResult) As Boolean

        Using DE As DirectoryEntry = AdObject.GetDirectoryEntry

            Dim HasAccessToChangePassword As Boolean = False
            Dim AccountSid As New SecurityIdentifier(DirectCast(DE.Properties("objectSid").Value, Byte()), 0)
            ' Explicit and inherited rules are both returned, with identities as
            ' SecurityIdentifier (AccountSid.GetType()). This is why the identity values can be
            ' compared with SID strings.
            Dim DacLs As System.Security.AccessControl.AuthorizationRuleCollection = DE.ObjectSecurity.GetAccessRules(True, True, AccountSid.GetType())

            For Each Rule As ActiveDirectoryAccessRule In DacLs

                ' Rules for any other identity, or for any other object type, are ignored
                ' entirely.
                If Rule.ObjectType = CHANGE_PASSWORD_GUID AndAlso (Rule.IdentityReference.Value = "S-1-1-0" Or Rule.IdentityReference.Value = "S-1-5-10" Or Rule.IdentityReference.Value = AccountSid.ToString) Then

                    ' The first matching non-Allow rule returns False at once, whatever Allow
                    ' rules come before or after it. Otherwise one matching Allow rule is enough.
                    Select Case Rule.AccessControlType

                        Case System.Security.AccessControl.AccessControlType.Allow
                            HasAccessToChangePassword = True
                        Case Else
                            Return False

                    End Select

                End If

            Next

            ' With no matching rule at all, the flag is still False, so the result is False.
            Return HasAccessToChangePassword

        End Using


    End Function

    ''' <summary>
    ''' Tests if a group is used as a users primary group or contains members
    ''' </summary>
    ''' <param name="Group">DirectoryEntry of the group to check</param>
    ''' <param name="IsLocal">If BuiltIn/Local we should be able to remove the group if empty</param>
    Public Shared Function IsGroupEmpty(ByVal Group As DirectoryEntry, ByVal IsLocal As Boolean) As Boolean

        ' Members is invoked through ADSI and returns an enumerable of member objects. The loop
        ' below only checks whether it yields at least one item.
        Dim Members As Object = Group.Invoke("Members", Nothing)

        ' The first member found proves the group is not empty, so the function returns without
        ' looking further.
        For Each M As Object In Members

            Return False

        Next

        ' A local group with no members counts as empty. A domain group is only empty if, in
        ' addition, no account uses it as its primary group.
        If IsLocal = True Then

            Return True

        Else

            Dim GroupSid As New SecurityIdentifier(DirectCast(Group.Properties("objectSid").Value, Byte()), 0)
            ' The domain is taken from the group's own path by Paths, and the group's SID string
            ' is passed so its last part can serve as the primaryGroupID to look for.
            Dim GroupUsedAsPrimaryGroup As Boolean = DomainSearcher.IsGroupUsedAsPrimaryGroup(Paths.GetDomainFromDistinguishedName(Group.Path), GroupSid.Value)
            Return Not GroupUsedAsPrimaryGroup

        End If

    End Function

    ''' <summary>
    ''' Binds to the named domain with the current security context and delegates to the
    ''' DirectoryEntry overload, which returns SIDs or DNs depending on ReturnAsSids.
    ''' </summary>
    Public Shared Function GetGroupPrimaryMembers(ByVal DomainToSearch As String, ByVal GroupSid As String, ByVal ReturnAsSids As Boolean) As List(Of String)

        Using DomainObject = DirectoryServices.ActiveDirectory.Domain.GetDomain(New DirectoryServices.ActiveDirectory.DirectoryContext(DirectoryServices.ActiveDirectory.DirectoryContextType.Domain, DomainToSearch)),
              DomainEntry As DirectoryEntry = DomainObject.GetDirectoryEntry()
            Return GetGroupPrimaryMembers(DomainEntry, GroupSid, ReturnAsSids)
        End Using

    End Function

    ''' <summary>
    ''' Tests if a group is in use as a primary group
    ''' </summary>
    Public Shared Function IsGroupUsedAsPrimaryGroup(ByVal DomainToSearch As String, ByVal GroupSid As String) As Boolean

        ' Binds to the named domain with the current security context, then runs the
        ' primaryGroupID search from its root.
        Using DomainObject = DirectoryServices.ActiveDirectory.Domain.GetDomain(New DirectoryServices.ActiveDirectory.DirectoryContext(DirectoryServices.ActiveDirectory.DirectoryContextType.Domain, DomainToSearch)),
              DomainEntry As DirectoryEntry = DomainObject.GetDirectoryEntry()
            Return IsGroupUsedAsPrimaryGroup(DomainEntry, GroupSid)
        End Using

    End Function

    ''' <summary>
    ''' Reads the group's objectSid from a search result and delegates to the string overload. A
    ''' missing SID, like any other error, is wrapped again with the same message prefix.
    ''' </summary>
    Public Shared Function IsGroupUsedAsPrimaryGroup(ByVal DomainToSearch As DirectoryEntry, ByVal Group As SearchResult) As Boolean

        Try
            If Group.Properties.Contains("objectSid") = False Then Throw New ApplicationException("No SID found on specified primary group")
            Return IsGroupUsedAsPrimaryGroup(DomainToSearch, New SecurityIdentifier(DirectCast(Group.Properties("objectSid")(0), Byte()), 0).Value)
        Catch ex As Exception
            Throw New ApplicationException("Error locating accounts that use this group as their primary group: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' The last dash-separated part of the SID string is the relative ID that accounts store in
    ''' primaryGroupID. For example, "S-1-5-21-1-2-3-1105" gives the filter primaryGroupID=1105.
    ''' </summary>
    Public Shared Function IsGroupUsedAsPrimaryGroup(ByVal DomainToSearch As DirectoryEntry, ByVal GroupSid As String) As Boolean

        Try
            Dim GroupSidSplit() As String = GroupSid.Split("-"c)
            ' A string without a dash splits into one element and is rejected. That exception is
            ' itself caught below and wrapped, so its message appears after the outer prefix.
            If GroupSidSplit.Length < 2 Then Throw New ApplicationException("Error checking to see if any objects are using this group as their primary group: Group SID was not in expected format")
            Dim PrimaryGroupId As String = GroupSidSplit(GroupSidSplit.Length - 1)
            Using ds As New DirectorySearcher(DomainToSearch)
                ds.Filter = "primaryGroupID=" & PrimaryGroupId
                ds.PageSize = 1000
                ds.PropertiesToLoad.Add("distinguishedName")
                Using AllResults As SearchResultCollection = ds.FindAll
                    ' Only whether at least one match exists matters. The single distinguishedName
                    ' attribute is loaded just to keep results small.
                    Return AllResults.Count > 0
                End Using
            End Using
        Catch ex As Exception
            Throw New ApplicationException("Error locating accounts that use this group as their primary group: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Same primaryGroupID search as IsGroupUsedAsPrimaryGroup, but it collects each match as a SID
    ''' string or a DN. The list is empty when no account uses the group.
    ''' </summary>
    Public Shared Function GetGroupPrimaryMembers(ByVal DomainToSearch As DirectoryEntry, ByVal GroupSid As String, ByVal ReturnAsSids As Boolean) As List(Of String)

        Try
            Dim GroupSidSplit() As String = GroupSid.Split("-"c)
            If GroupSidSplit.Length < 2 Then Throw New ApplicationException("Error checking to see if any objects are using this group as their primary group: Group SID was not in expected format")
            Dim PrimaryGroupId As String = GroupSidSplit(GroupSidSplit.Length - 1)
            Dim PrimaryMembers As List(Of String) = New List(Of String)
            Using ds As New DirectorySearcher(DomainToSearch)
                ds.Filter = "primaryGroupID=" & PrimaryGroupId
                ds.PageSize = 1000
                With ds.PropertiesToLoad
                    .AddRange(New String() {"distinguishedName", "objectSid"})
                End With
                Using AllResults As SearchResultCollection = ds.FindAll
                    For Each Result As SearchResult In AllResults
                        ' objectSid and distinguishedName are read without a Contains check, so
                        ' every match is expected to carry the attribute chosen by ReturnAsSids.
                        If ReturnAsSids = True Then
                            PrimaryMembers.Add(New SecurityIdentifier(DirectCast(Result.Properties("objectSid")(0), Byte()), 0).Value)
                        Else
                            PrimaryMembers.Add(CStr(Result.Properties("distinguishedName")(0)))
                        End If
                    Next
                End Using
            End Using
            Return PrimaryMembers
        Catch ex As Exception
            Throw New ApplicationException("Error locating accounts that use this group as their primary group: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Takes the SID from the group's search result and returns the distinguished names of accounts
    ''' whose primaryGroupID equals its last part. It only returns DNs.
    ''' </summary>
    Public Shared Function GetGroupPrimaryMembers(ByVal DomainToSearch As DirectoryEntry, ByVal Group As SearchResult) As List(Of String)

        Try
            If Group.Properties.Contains("objectSid") = False Then Throw New ApplicationException("The group's SID could not be found so it is not possible to determine who is using this group as a primary group")
            Dim GroupSid As String = New SecurityIdentifier(DirectCast(Group.Properties("objectSid")(0), Byte()), 0).ToString
            Dim GroupSidSplit() As String = GroupSid.Split("-"c)
            If GroupSidSplit.Length < 2 Then Throw New ApplicationException("Error checking to see if any objects are using this group as their primary group: Group SID was not in expected format")
            Dim PrimaryGroupId As String = GroupSidSplit(GroupSidSplit.Length - 1)
            Dim PrimaryMembers As List(Of String) = New List(Of String)

            Using ds As New DirectorySearcher(DomainToSearch)
                ds.Filter = "primaryGroupID=" & PrimaryGroupId
                ds.PageSize = 1000
                ds.PropertiesToLoad.Add("distinguishedName")
                Using AllResults As SearchResultCollection = ds.FindAll
                    For Each Result As SearchResult In AllResults
                        PrimaryMembers.Add(CStr(Result.Properties("distinguishedName")(0)))
                    Next
                End Using
            End Using
            Return PrimaryMembers
        Catch ex As Exception
            Throw New ApplicationException("Error locating accounts that use this group as their primary group: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Gets a list of distinguished names for the groups this user is a direct member of in the domain that the account exists in. Does not consider recursive membership
    ''' </summary>
    ''' <param name="Account">The AD account to check to get group membership for</param>
    Public Shared Function GetLocalDomainDirectGroupMembership(ByVal Account As SearchResult) As List(Of String)

        Try
            Dim GroupMembership As New List(Of String)

            ' memberOf lists only the groups that hold the account directly, as the search or bind
            ' supplied them. If the attribute was not loaded or is absent, the loop adds nothing
            ' and an empty list is returned.
            For Each Grp As Object In Account.Properties("memberOf")
                GroupMembership.Add(CStr(Grp))
            Next

            Return GroupMembership
        Catch ex As Exception
            Throw New ApplicationException("Error getting direct group membership: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Gets a list of distinguished names for the groups this user is a direct member of in the domain that the account exists in. Does not consider recursive membership
    ''' </summary>
    ''' <param name="Account">The AD account to check to get group membership for</param>
    Public Shared Function GetLocalDomainDirectGroupMembership(ByVal Account As DirectoryEntry) As List(Of String)

        Try
            Dim GroupMembership As New List(Of String)

            ' Same as the SearchResult overload, but the values come from the entry's property
            ' cache.
            For Each Grp As Object In Account.Properties("memberOf")
                GroupMembership.Add(CStr(Grp))
            Next

            Return GroupMembership
        Catch ex As Exception
            Throw New ApplicationException("Error getting direct group membership: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Gets a list of distinguished names for the groups this user is a direct member of as well as the universal groups SID is a member of
    ''' </summary>
    ''' <param name="AdObject">The AD account to check to get group membership for</param>
    ''' <param name="GlobalCatalogServerWithPort">DNS/IP of a global catalog server with port in the form servername:port</param>
    Public Shared Function GetLocalDomainAndForestGroupMembership(ByVal AdObject As DirectoryEntry, ByVal GlobalCatalogServerWithPort As String, ByVal Username As String, ByVal Password As String) As List(Of String)

        ' The domain's direct memberships come first. Global catalog values are then appended only
        ' when they are not already in the list (an ordinal string match), so the result has no
        ' duplicates and keeps domain groups ahead of forest ones.
        Dim GroupMembership As New List(Of String)
        GroupMembership.AddRange(GetLocalDomainDirectGroupMembership(AdObject))
        LogWriter.LogEvent("Object is a member of " & GroupMembership.Count & " groups in this domain")

        LogWriter.LogEvent("Getting universal group membership list from global catalog")

        Try
            Dim GcPath As String = String.Empty

            If AdObject.Properties.Contains("distinguishedName") = True Then
                ' Slashes inside the DN are escaped as \/ because a slash separates the server
                ' part from the DN in an LDAP ADsPath. The DN is bound on the global catalog
                ' server given by the caller.
                GcPath = "LDAP://" & GlobalCatalogServerWithPort & "/" & CStr(AdObject.Properties("distinguishedName").Value).Replace("/", "\/")
            Else
                Throw New ApplicationException("No distinguished name could be found on object " & AdObject.Path)
            End If

            LogWriter.LogEvent("Binding to " & GcPath)

            Using DirEntry As New DirectoryEntry(GcPath)
                If String.IsNullOrEmpty(Username) = False Then
                    DirEntry.Username = Username
                    DirEntry.Password = Password
                End If
                DirEntry.AuthenticationType = AuthenticationTypes.Secure
                ' Reading memberOf here binds to the catalog entry with Secure authentication. The
                ' caller's credentials are used only when Username is not empty.
                For Each GrpDn As String In DirEntry.Properties("memberOf")
                    If GroupMembership.Contains(GrpDn) = False Then
                        LogWriter.LogEvent("Found universal group membership of group " & GrpDn)
                        GroupMembership.Add(GrpDn)
                    Else
                        LogWriter.LogEvent("Found universal group membership of group " & GrpDn & " but ignoring as this group is already in our list of group membership")
                    End If
                Next
            End Using
        Catch ex As Exception
            ' Any failure in the catalog step, including a missing distinguishedName, is only
            ' logged. The domain-only list built above is still returned.
            LogWriter.LogEvent("Error getting universal group membership from GC: " & ex.Message)
        End Try

        LogWriter.LogEvent("Object is a member of " & GroupMembership.Count & " groups in this domain and universal groups")

        Return GroupMembership

    End Function

    ''' <summary>
    ''' Gets a list of distinguished names for the groups this user is a direct member of as well as the universal groups SID is a member of
    ''' </summary>
    ''' <param name="AdObject">The AD account to check to get group membership for</param>
    ''' <param name="GlobalCatalogServerWithPort">DNS/IP of a global catalog server with port in the form servername:port</param>
    Public Shared Function GetLocalDomainAndForestGroupMembership(ByVal AdObject As SearchResult, ByVal GlobalCatalogServerWithPort As String, ByVal Username As String, ByVal Password As String) As List(Of String)

        Dim GroupMembership As New List(Of String)
        GroupMembership.AddRange(GetLocalDomainDirectGroupMembership(AdObject))
        LogWriter.LogEvent("Object is a member of " & GroupMembership.Count & " groups in this domain")

        LogWriter.LogEvent("Getting universal group membership list from global catalog")

        Try
            Dim GcPath As String = String.Empty

            If AdObject.Properties.Contains("distinguishedName") = True Then
                ' Same path construction as the DirectoryEntry overload. A SearchResult exposes
                ' the DN as the first value of its property collection.
                GcPath = "LDAP://" & GlobalCatalogServerWithPort & "/" & CStr(AdObject.Properties("distinguishedName")(0)).Replace("/", "\/")
            Else
                Throw New ApplicationException("No distinguished name could be found on object " & AdObject.Path)
            End If

            LogWriter.LogEvent("Binding to " & GcPath)

            Using DirEntry As New DirectoryEntry(GcPath)
                If String.IsNullOrEmpty(Username) = False Then
                    DirEntry.Username = Username
                    DirEntry.Password = Password
                End If
                DirEntry.AuthenticationType = AuthenticationTypes.Secure
                For Each GrpDn As String In DirEntry.Properties("memberOf")
                    If GroupMembership.Contains(GrpDn) = False Then
                        LogWriter.LogEvent("Found universal group membership of group " & GrpDn)
                        GroupMembership.Add(GrpDn)
                    Else
                        LogWriter.LogEvent("Found universal group membership of group " & GrpDn & " but ignoring as this group is already in our list of group membership")
                    End If
                Next
            End Using
        Catch ex As Exception
            LogWriter.LogEvent("Error getting universal group membership from GC: " & ex.Message)
        End Try

        LogWriter.LogEvent("Object is a member of " & GroupMembership.Count & " groups in this domain and universal groups")

        Return GroupMembership

    End Function

    ''' <summary>
    ''' Returns the first manager value, or the first managedBy value if there is no manager. When
    ''' neither is present it returns Nothing, not an empty string.
    ''' </summary>
    Public Shared Function GetManagerDistinguishedName(ByVal AdSearchResult As SearchResult) As String

        Dim Manager As String = String.Empty

        If AdSearchResult.Properties.Contains("manager") Then

            Manager = CStr(AdSearchResult.Properties("manager")(0))

        ElseIf AdSearchResult.Properties.Contains("managedBy") Then

            Manager = CStr(AdSearchResult.Properties("managedBy")(0))

        Else

            Return Nothing

        End If

        Return Manager

    End Function

    ''' <summary>
    ''' Returns a list of distinguished names of objects that are managed by the specified user
    ''' </summary>
    ''' <param name="DistinguishedName">The DN of the manager account</param>
    ''' <param name="DomainToSearch">A DirectoryEntry at the top of the domain in which to search for objects</param>
    Public Shared Function GetManagedObjects(ByVal DistinguishedName As String, ByVal DomainToSearch As DirectoryEntry) As List(Of String)

        Dim Results As New List(Of String)

        Try

            Using ds As New DirectorySearcher(DomainToSearch)
                ds.PageSize = 1000
                ds.PropertiesToLoad.Add("distinguishedName")
                Dim DnValue As String = Paths.ReplaceLdapFilterValueSpecialChars(DistinguishedName)
                ' One OR filter matches objects naming the DN in either manager or managedBy. The
                ' escaped DN goes into both clauses, so an object with both attributes is listed
                ' only once.
                ds.Filter = "(|(manager=" & DnValue & ")(managedBy=" & DnValue & "))"
                Using AllResults As SearchResultCollection = ds.FindAll
                    For Each SR As SearchResult In AllResults
                        ' Matches without a distinguishedName are skipped rather than added as
                        ' blanks.
                        If SR.Properties.Contains("distinguishedName") Then
                            Results.Add(CStr(SR.Properties("distinguishedName")(0)))
                        End If
                    Next
                End Using
            End Using

            Return Results
        Catch ex As Exception
            Throw New ApplicationException("Error searching domain for objects managed by " & DistinguishedName & " : " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' An object counts as protected only when Deny rules for one fixed SID together remove both
    ''' Delete and DeleteTree. The two rights may come from separate rules.
    ''' </summary>
    Public Shared Function IsProtectedFromDeletion(ByVal AdObject As SearchResult) As Boolean

        Using DE As DirectoryEntry = AdObject.GetDirectoryEntry

            Dim HasDenyDeleteAce As Boolean = False
            Dim HasDenyDeleteTreeAce As Boolean = False
            ' Explicit and inherited rules are read with SecurityIdentifier identities, so
            ' IdentityReference.Value is a SID string.
            Dim DacLs As System.Security.AccessControl.AuthorizationRuleCollection = DE.ObjectSecurity.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))

            For Each Rule As System.DirectoryServices.ActiveDirectoryAccessRule In DacLs
                If Rule.AccessControlType = System.Security.AccessControl.AccessControlType.Deny AndAlso Rule.IdentityReference.Value = "S-1-1-0" Then
                    ' Rights are flag bits, so a single rule that denies several rights sets each
                    ' matching flag.
                    If (Rule.ActiveDirectoryRights And ActiveDirectoryRights.Delete) <> 0 Then
                        HasDenyDeleteAce = True
                    End If
                    If (Rule.ActiveDirectoryRights And ActiveDirectoryRights.DeleteTree) <> 0 Then
                        HasDenyDeleteTreeAce = True
                    End If
                End If
            Next

            Return HasDenyDeleteTreeAce AndAlso HasDenyDeleteAce

        End Using
    End Function

    ''' <summary>
    ''' Returns the distinguished names of the group's direct members, as enumerated through ADSI.
    ''' </summary>
    Public Shared Function GetGroupMembers(ByVal [Group] As DirectoryEntry) As List(Of String)
        Return GetGroupMembers([Group], False)
    End Function

    ''' <summary>
    ''' Returns the SID strings of the group's direct members. Members without an objectSid are left
    ''' out.
    ''' </summary>
    Public Shared Function GetGroupMembersSids(ByVal [Group] As DirectoryEntry) As List(Of String)
        Return GetGroupMembers([Group], True)
    End Function

    Private Shared Function GetGroupMembers(ByVal [Group] As DirectoryEntry, ByVal ReturnAsSids As Boolean) As List(Of String)

        Dim Members As Object = [Group].Invoke("Members", Nothing)
        Dim MembersList As New List(Of String)

        For Each M As Object In Members
            ' Each ADSI member object is wrapped in a DirectoryEntry so its properties can be
            ' read, and that entry is disposed of after each member.
            Using Member As DirectoryEntry = New DirectoryEntry(M)
                If ReturnAsSids = True Then
                    If Member.Properties.Contains("objectSid") = True AndAlso Member.Properties("objectSid").Value IsNot Nothing Then
                        MembersList.Add(New SecurityIdentifier(DirectCast(Member.Properties("objectSid").Value, Byte()), 0).Value)
                    End If
                Else
                    ' In DN mode every member adds one entry, even when its distinguishedName
                    ' value is Nothing.
                    MembersList.Add(CStr(Member.Properties("distinguishedName").Value))
                End If
            End Using
        Next

        Return MembersList

    End Function


    ''' <summary>
    ''' Reads the member attribute of a group in ranges so that large groups are returned in full.
    ''' Each member DN is then bound, optionally on a named domain or DC and with optional
    ''' credentials, to return either its SID or its distinguished name.
    ''' </summary>
    Public Shared Function GetGroupMembersRanged(ByVal GroupDE As DirectoryEntry, ByVal DomainOrDC As String, ByVal ReturnAsSids As Boolean, ByVal Username As String, ByVal Password As String) As List(Of String)

        Dim GroupMembers As New List(Of String)

        Using ds As New DirectorySearcher(GroupDE, "objectClass=*")

            ds.PageSize = 1000
            ' A base-scope search on the group entry returns only the group itself, and
            ' CacheResults is off so each range request goes to the server again.
            ds.CacheResults = False
            ds.SearchScope = SearchScope.Base
            Dim isFinal As Boolean = False
            Dim rangeLow As Integer = 0
            Dim rangeHigh As Integer = 999
            Dim isLast As Boolean = False

            ' Ranges requested in order: 0-999, then 1000-1998, then 1999-2997, and so on, because
            ' rangeHigh grows by 999 after each chunk. When a reply does not carry the exact range
            ' name that was asked for, the next request is open-ended from rangeLow.
            While isFinal = False

                Dim propPlusRange As String = String.Empty

                If isLast Then
                    propPlusRange = "member;Range=" & rangeLow & "-*"
                Else
                    propPlusRange = "member;Range=" & rangeLow & "-" & rangeHigh
                End If

                ' The loaded property list is replaced on each pass, so only the current range
                ' name is requested.
                ds.PropertiesToLoad.Clear()
                ds.PropertiesToLoad.Add(propPlusRange)

                Dim res As SearchResult = ds.FindOne

                ' The attribute is looked up under the exact name that was requested. A miss is
                ' taken as the sign that the end of the member list has been passed.
                If res.Properties.Contains(propPlusRange) Then

                    For Each o As String In res.Properties(propPlusRange)
                        Dim DomainStr As String = String.Empty
                        If String.IsNullOrEmpty(DomainOrDC) = False Then
                            DomainStr = DomainOrDC & "/"
                        End If
                        Using de As New DirectoryEntry("LDAP://" & DomainStr & o.Replace("/", "\/"))
                            If String.IsNullOrEmpty(Username) = False Then
                                de.Username = Username
                                de.Password = Password
                            End If
                            de.AuthenticationType = AuthenticationTypes.Secure
                            ' SID mode silently skips members whose objectSid is missing or
                            ' Nothing. DN mode adds the bound entry's distinguishedName as it is.
                            If ReturnAsSids = True Then
                                If de.Properties.Contains("objectSid") = True AndAlso de.Properties("objectSid").Value IsNot Nothing Then
                                    GroupMembers.Add(New SecurityIdentifier(DirectCast(de.Properties("objectSid").Value, Byte()), 0).Value)
                                End If
                            Else
                                GroupMembers.Add(CStr(de.Properties("distinguishedName").Value))
                            End If
                        End Using
                    Next

                    rangeLow = rangeHigh + 1
                    rangeHigh = rangeHigh + 999

                    ' After an open-ended range has returned values, nothing is left to read, so
                    ' the loop stops.
                    If isLast Then isFinal = True

                Else

                    ' The first miss switches to an open-ended request. A miss on that open-ended
                    ' request ends the loop without adding anything.
                    If isLast Then
                        isFinal = True
                    Else
                        isLast = True
                    End If

                End If

            End While

        End Using

        Return GroupMembers

    End Function

    ''' <summary>
    ''' Gets all group members with no special handling for use with Active Directory Lightweight Directory instances
    ''' </summary>
    ''' <param name="GroupDE">A directory entry for the group to get members for. Can be in any domain or forest if the user context used is trusted by the domain in which the group exists</param>
    ''' <returns>All group members</returns>
    Public Shared Function GetGroupMembersRangedBasic(ByVal GroupDE As DirectoryEntry) As List(Of String)

        ' Uses the same range loop as GetGroupMembersRanged but adds the raw member values as
        ' returned, without binding to each member.
        Dim GroupMembers As New List(Of String)

        Using ds As New DirectorySearcher(GroupDE, "objectClass=*")

            ds.PageSize = 1000
            ds.CacheResults = False
            ds.SearchScope = SearchScope.Base
            Dim isFinal As Boolean = False
            Dim rangeLow As Integer = 0
            Dim rangeHigh As Integer = 999
            Dim isLast As Boolean = False

            While isFinal = False

                Dim propPlusRange As String = String.Empty

                If isLast Then
                    propPlusRange = "member;Range=" & rangeLow & "-*"
                Else
                    propPlusRange = "member;Range=" & rangeLow & "-" & rangeHigh
                End If

                ds.PropertiesToLoad.Clear()
                ds.PropertiesToLoad.Add(propPlusRange)

                Dim res As SearchResult = ds.FindOne

                If res.Properties.Contains(propPlusRange) Then

                    For Each o As String In res.Properties(propPlusRange)
                        ' Values are added exactly as stored in the member attribute, with no DN
                        ' escaping and no SID lookup.
                        GroupMembers.Add(o)
                    Next

                    rangeLow = rangeHigh + 1
                    rangeHigh = rangeHigh + 999

                    If isLast Then isFinal = True

                Else

                    If isLast Then
                        isFinal = True
                    Else
                        isLast = True
                    End If

                End If

            End While

        End Using

        Return GroupMembers

    End Function

    ''' <summary>
    ''' Converts an integer-valued interval attribute from a search result into a local DateTime. A
    ''' missing attribute and a value of zero both give Date's default value (Nothing).
    ''' </summary>
    Public Shared Function GetDateFromADInterval(ByVal Account As SearchResult, ByVal AttributeName As String) As DateTime

        Dim LastChangedInterval As Long
        Dim LastChangedDate As DateTime

        If Account.Properties.Contains(AttributeName) Then
            ' Search results deliver such attributes as a 64-bit number, so CLng reads the raw
            ' FILETIME count of 100-nanosecond ticks since 1601 UTC.
            LastChangedInterval = CLng(Account.Properties(AttributeName)(0))
            If LastChangedInterval = 0 Then Return Nothing
            ' FromFileTime converts the tick count to a local DateTime, and the result is then
            ' passed through the current time zone's ToLocalTime.
            LastChangedDate = TimeZone.CurrentTimeZone.ToLocalTime(System.DateTime.FromFileTime(LastChangedInterval))
        Else
            LastChangedDate = Nothing
        End If

        Return LastChangedDate

    End Function

    ''' <summary>
    ''' Joins the two 32-bit halves of an ADSI large integer. The low half is masked to 32 bits so
    ''' its sign cannot spill into the upper bits. Example: HighPart 1 and LowPart -1 give
    ''' 0x1FFFFFFFF, which is 8589934591.
    ''' </summary>
    Public Shared Function GetInt64FromIADSLargeInteger(ByVal RawValue As Native.IADsLargeInteger) As Int64
        Return CLng(RawValue.HighPart) << 32 Or (RawValue.LowPart And &HFFFFFFFFL)
    End Function

    ''' <summary>
    ''' Builds the same 64-bit value from bytes: LowPart fills bytes 0-3 and HighPart fills bytes
    ''' 4-7, and on a little-endian machine BitConverter then reads them back as HighPart * 2^32
    ''' plus the unsigned LowPart.
    ''' </summary>
    Public Shared Function GetTicksFromIADSLargeInteger(ByVal RawValue As Native.IADsLargeInteger) As Int64

        Dim myLowPart As Byte() = BitConverter.GetBytes(RawValue.LowPart)
        Dim myHighPart As Byte() = BitConverter.GetBytes(RawValue.HighPart)
        Dim FinalByteArray As Byte() = New Byte(7) {}

        Array.Copy(myLowPart, 0, FinalByteArray, 0, 4)
        Array.Copy(myHighPart, 0, FinalByteArray, 4, 4)

        Return BitConverter.ToInt64(FinalByteArray, 0)
    End Function

    ''' <summary>
    ''' DirectoryEntry overload of GetDateFromADInterval. Here the property value is a COM large
    ''' integer, which is combined into ticks before the same FILETIME-to-local conversion.
    ''' </summary>
    Public Shared Function GetDateFromADInterval(ByVal Account As DirectoryEntry, ByVal AttributeName As String) As DateTime

        Dim LastChangedInterval As Long
        Dim LastChangedDate As DateTime

        If Account.Properties.Contains(AttributeName) AndAlso Account.Properties(AttributeName).Value IsNot Nothing Then
            ' The cast assumes the attribute holds an ADSI large integer. Any other value type
            ' throws InvalidCastException.
            Dim iADsLargeInt As Native.IADsLargeInteger = DirectCast(Account.Properties(AttributeName).Value, Native.IADsLargeInteger)
            LastChangedInterval = DomainSearcher.GetTicksFromIADSLargeInteger(iADsLargeInt)
            If LastChangedInterval = 0 Then Return Nothing
            LastChangedDate = TimeZone.CurrentTimeZone.ToLocalTime(DateTime.FromFileTime(LastChangedInterval))
        Else
            LastChangedDate = Nothing
        End If

        Return LastChangedDate

    End Function

    ''' <summary>
    ''' Gets the distinguished name of the primary group of a user
    ''' </summary>
    ''' <param name="DomainToSearch">A DirectoryEntry object that will set the context for searching for the primary group</param>
    ''' <param name="Account">A search result of a user to get the primary group for</param>
    ''' <returns>A string containing the name of the primary group for the account specified</returns>
    Public Shared Function GetPrimaryGroup(ByVal DomainToSearch As DirectoryEntry, ByVal Account As SearchResult) As String

        ' Runs the cached overload with no cache, so every call queries the directory.
        Return GetPrimaryGroup(DomainToSearch, Account, Nothing)

    End Function

    ''' <summary>
    ''' Gets the distinguished name of the primary group of a user
    ''' </summary>
    ''' <param name="DomainToSearch">A DirectoryEntry object that will set the context for searching for the primary group</param>
    ''' <param name="Account">A search result of a user to get the primary group for</param>
    ''' <param name="Cache">An optional cache of previously obtained primary groups that the search result should be checked against first before attempting to do a full query of AD for a primary group - useful if processing lots of users from the same domain and potentially the same primary group</param>
    ''' <returns>A string containing the name of the primary group for the account specified</returns>
    Public Shared Function GetPrimaryGroup(ByVal DomainToSearch As DirectoryEntry, ByVal Account As SearchResult, ByVal Cache As Dictionary(Of Integer, String)) As String

        ' The group's SID is the domain SID plus "-" plus the account's primaryGroupID. That SID
        ' is searched for in binary escaped form, and the group's distinguished name is returned.
        ' Any failure is rethrown with the "Error getting primary group:" prefix.
        Try

            ' An account without primaryGroupID returns an empty string before any search or cache
            ' lookup.
            If Account.Properties.Contains("primaryGroupID") = False Then Return String.Empty

            'Get the primary group ID
            Dim PrimaryGroupID As Integer = CInt(Account.Properties("primaryGroupID")(0))

            ' The cache is keyed by primaryGroupID alone, so one cache must only be shared across
            ' accounts from the same domain.
            If Cache IsNot Nothing AndAlso Cache.ContainsKey(PrimaryGroupID) Then
                Return Cache.Item(PrimaryGroupID)
            Else

                Using Searcher As New DirectorySearcher(DomainToSearch)

                    Searcher.PageSize = 1000
                    Searcher.PropertiesToLoad.Add("distinguishedName")

                    'Primary group ID is the last part of the SID
                    Dim PrimaryGroupSID As New SecurityIdentifier(New SecurityIdentifier(DirectCast(DomainToSearch.Properties("objectSid").Value, Byte()), 0).ToString & "-" & PrimaryGroupID)

                    'Create an LDAP filter
                    Dim StrBuilder As New System.Text.StringBuilder
                    ' DomainToSearch must expose objectSid, as a domain root entry does. For
                    ' example, domain SID "S-1-5-21-1-2-3" with ID 1105 gives
                    ' "S-1-5-21-1-2-3-1105", whose binary form is written out next.
                    Dim SidByteArray(PrimaryGroupSID.BinaryLength - 1) As Byte
                    PrimaryGroupSID.GetBinaryForm(SidByteArray, 0)

                    For i As Integer = 0 To SidByteArray.Length - 1
                        ' Hex writes bytes in uppercase without a leading zero, so PadLeft makes
                        ' every byte two digits. For example, byte 5 becomes "\05" and byte 171
                        ' becomes "\AB".
                        StrBuilder.Append("\" & Hex(SidByteArray(i)).PadLeft(2, "0"c))
                    Next

                    Searcher.Filter = "(objectSid=" & StrBuilder.ToString & ")"

                    ' FindOne returns Nothing when no object has the SID. That case throws below,
                    ' while a match without a distinguishedName returns an empty string.
                    Dim SearchResult As SearchResult = Searcher.FindOne()

                    If SearchResult IsNot Nothing Then

                        If SearchResult.Properties.Contains("distinguishedName") Then
                            Dim GroupDN As String = CStr(SearchResult.Properties("distinguishedName")(0))
                            ' Only found DNs go into the cache. Empty results and failures are
                            ' never cached, so they are looked up again on the next call.
                            If Cache IsNot Nothing AndAlso Cache.ContainsKey(PrimaryGroupID) = False Then
                                Cache.Add(PrimaryGroupID, GroupDN)
                            End If
                            Return GroupDN
                        Else
                            Return String.Empty
                        End If

                    Else

                        Throw New ApplicationException("Failed to locate primary group - no results returned for the LDAP query " & Searcher.Filter)

                    End If

                End Using

            End If

        Catch ex As Exception

            Throw New ApplicationException("Error getting primary group: " & ex.Message.Trim)

        End Try

    End Function


    ''' <summary>
    ''' Gets the primary group ID of the specified group, for use in a primaryGroupID LDAP filter
    ''' </summary>
    ''' <param name="GroupDN">the LDAP DN of the group</param>
    ''' <param name="DomainToSearch">The domain to search for the group</param>
    ''' <returns>The last part of the group's SID</returns>
    Public Shared Function GetPrimaryGroupLdapQuery(ByVal GroupDN As String, ByVal DomainToSearch As DirectoryEntry) As String

        Using DirectorySearcher As New DirectorySearcher(DomainToSearch)

            ' Looks the group up by exact distinguishedName, escaped by Paths, and by objectClass
            ' group. This gives the number that accounts store in primaryGroupID for the group.
            DirectorySearcher.Filter = "(&(objectClass=group)(distinguishedName=" & Paths.ReplaceLdapFilterValueSpecialChars(GroupDN) & "))"
            DirectorySearcher.PropertiesToLoad.Add("objectSid")

            Using SearchResults As SearchResultCollection = DirectorySearcher.FindAll

                ' No match and more than one match both throw. The returned value is the last part
                ' of the SID string, for example "1105" from "S-1-5-21-1-2-3-1105".
                If SearchResults Is Nothing OrElse SearchResults.Count = 0 Then
                    Throw New ApplicationException("The primary group specified could not be found in the domain")
                ElseIf SearchResults.Count > 1 Then
                    Throw New ApplicationException("More than one group with the specified distinguished name was found whilst attempting to build the primary group LDAP filter")
                Else
                    If SearchResults(0).Properties.Contains("objectSid") = False Then Throw New ApplicationException("No SID could be found on the group specified for the primary group filter")
                    Dim groupSid As New SecurityIdentifier(DirectCast(SearchResults(0).Properties("objectSid")(0), Byte()), 0)
                    Dim SidArray() As String = groupSid.Value.Split("-"c)
                    Return SidArray(SidArray.Length - 1)
                End If

            End Using

        End Using

    End Function

    ''' <summary>
    ''' Turns a SID in string form into its binary bytes, each written as a backslash and two hex
    ''' digits for use as an LDAP filter value. A malformed string makes the SecurityIdentifier
    ''' constructor throw.
    ''' </summary>
    Public Shared Function GetSidLdapQuery(ByVal Sid As String) As String

        Dim SecurityId As New SecurityIdentifier(Sid)
        Dim StrBuilder As New System.Text.StringBuilder
        Dim SidByteArray(SecurityId.BinaryLength - 1) As Byte
        SecurityId.GetBinaryForm(SidByteArray, 0)

        For i As Integer = 0 To SidByteArray.Length - 1
            StrBuilder.Append("\" & Hex(SidByteArray(i)).PadLeft(2, "0"c))
        Next

        ' Only the escaped value is returned, so the caller supplies the attribute name and
        ' parentheses, for example "(objectSid=" & value & ")".
        Return StrBuilder.ToString

    End Function

    ''' <summary>
    ''' Escapes a GUID for an LDAP filter in the byte order of Guid.ToByteArray, in which the first
    ''' three groups are little-endian. For example, "00112233-4455-6677-8899-aabbccddeeff" becomes
    ''' \33\22\11\00\55\44\77\66\88\99\AA\BB\CC\DD\EE\FF.
    ''' </summary>
    Public Shared Function GetGuidLdapQuery(ByVal Guid As String) As String

        Dim DirectoryGuid As New Guid(Guid)
        Dim strBuilder As New System.Text.StringBuilder
        Dim GuidByteArray() As Byte = DirectoryGuid.ToByteArray
        ' Each byte is written as a backslash and two uppercase hex digits, padded as in
        ' GetSidLdapQuery. A string the Guid constructor cannot parse throws before this loop.
        For i As Integer = 0 To GuidByteArray.Length - 1
            strBuilder.Append("\" & Hex(GuidByteArray(i)).PadLeft(2, "0"c))
        Next
        Return strBuilder.ToString

    End Function

End Class
