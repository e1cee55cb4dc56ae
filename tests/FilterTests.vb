Imports Prinovan.NtfsPermissions
Imports Prinovan.NtfsPermissions.FilterTargetProperty
Imports Prinovan.NtfsPermissions.FilterPropertyOperator
Imports Xunit

''' <summary>
''' Filter matching as the walk runs it: the entries are built here and handed to the walk in
''' place of the ACL that Mono cannot read, and the table callback shows which ones matched.
''' </summary>
<Collection("Engine")>
Public Class FilterTests
    Implements IDisposable

    ''' <summary>
    ''' A unique root path. A sibling folder named with a "-one" suffix is created beside it, not
    ''' inside it.
    ''' </summary>
    Private ReadOnly RootPath As String = Path.Combine(Path.GetTempPath(), "filter-" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(RootPath, "same"))
        Directory.CreateDirectory(Path.Combine(RootPath, "diff"))
        ' The "-one" folder has no subfolders, so a walk over it reads exactly one set of entries.
        Directory.CreateDirectory(Path.Combine(RootPath & "-one"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(RootPath, True)
        ' The sibling folder lies outside RootPath, so it is deleted separately. It is empty, so
        ' no recursion is needed.
        Directory.Delete(RootPath & "-one")
        ' A membership test turns this shared flag off. Setting it back to True keeps later Engine
        ' tests unaffected.
        PermissionsReporter.EveryoneSidMatchesPrincipalFilter = True
    End Sub

    Private Shared Function Account(Name As String, Sid As String, Optional Type As SecurityPrincipalDetails.PrincipalType = SecurityPrincipalDetails.PrincipalType.User) As SecurityPrincipalDetails
        ' Only CORP accounts get domain names; the rest get empty ones, so domain filters pass
        ' them over.
        Return New SecurityPrincipalDetails With {.PrincipalName = Name, .DisplayName = Name, .Sid = Sid, .Type = Type, .NameCannotBeResolved = False,
            .DomainNetbiosName = If(Name.StartsWith("CORP\"), "CORP", ""), .DomainDnsName = If(Name.StartsWith("CORP\"), "corp.example.com", "")}
    End Function

    Private Shared Function Entry(Principal As SecurityPrincipalDetails, Optional Allow As Boolean = True, Optional Rights As FileSystemRights = FileSystemRights.ReadAndExecute Or FileSystemRights.Synchronize,
                                  Optional ApplyTo As PermissionsReporter.ApplyToOption = PermissionsReporter.ApplyToOption.ThisFolderSubFoldersAndFiles, Optional Inherited As Boolean = False) As PermissionsTreeNode
        ' The node type follows the principal's type, and CheckingFilter marks the entry as not
        ' yet judged, like the walk's own entries.
        Return New PermissionsTreeNode(Principal.PrincipalName, String.Empty, Principal.Type, True) With {
            .Principal = Principal, .AllowOrDeny = Allow, .Permissions = Rights, .ApplyTo = ApplyTo, .IsInherited = Inherited,
            .FilterStatus = FilterItem.FilterMatchStatus.CheckingFilter}
    End Function

    ''' <summary>The entries of one folder: a user, a group with members, a disabled user, Everyone, an
    ''' unresolvable SID and an empty built-in group.</summary>
    Private Shared Function Entries() As PermissionsTreeNode()
        ' The group has Global scope and holds a user directly plus a nested group with another
        ' user. This gives the membership tests one direct and one nested level.
        Dim Sales = Account("CORP\Sales", "S-1-5-21-1-2-3-2001", SecurityPrincipalDetails.PrincipalType.Group)
        Sales.GroupScope = PermissionsReporter.GroupScopeOption.Global
        Sales.GroupMembers.Add(Account("CORP\alice", "S-1-5-21-1-2-3-1003"))
        Dim Team = Account("CORP\Team", "S-1-5-21-1-2-3-2002", SecurityPrincipalDetails.PrincipalType.Group)
        Team.GroupMembers.Add(Account("CORP\bob", "S-1-5-21-1-2-3-1004"))
        Sales.GroupMembers.Add(Team)
        ' Its name is its SID and its type is Unknown. The DomainSid filter matches it on
        ' "S-1-5-21-9-9-9", its SID without the last part.
        Dim Unresolved = Account("S-1-5-21-9-9-9-1100", "S-1-5-21-9-9-9-1100", SecurityPrincipalDetails.PrincipalType.Unknown)
        Unresolved.NameCannotBeResolved = True
        Dim Empty = Account("BUILTIN\Empty", "S-1-5-32-590", SecurityPrincipalDetails.PrincipalType.Group)
        Empty.IsEmptyGroup = True
        Empty.GroupScope = PermissionsReporter.GroupScopeOption.Builtin
        ' The table keeps this order, so expected results list matches in it. The rights are:
        ' inherited user with the default rights, group Modify on this folder only, disabled
        ' account denied Write, Everyone ReadData, and the default rights for the last two.
        Return {Entry(Account("CORP\jsmith", "S-1-5-21-1-2-3-1001"), Inherited:=True),
                Entry(Sales, Rights:=FileSystemRights.Modify Or FileSystemRights.Synchronize, ApplyTo:=PermissionsReporter.ApplyToOption.ThisFolderOnly),
                Entry(Account("CORP\old", "S-1-5-21-1-2-3-1002", SecurityPrincipalDetails.PrincipalType.DisabledUser), Allow:=False, Rights:=FileSystemRights.Write),
                Entry(Account("Everyone", "S-1-1-0", SecurityPrincipalDetails.PrincipalType.Group), Rights:=FileSystemRights.ReadData),
                Entry(Unresolved), Entry(Empty)}
    End Function

    Private Shared Function Item(Target As TargetPropertyType, Op As PropertyOperatorType, Value As Object,
                                Optional Options As FilterValue.ValueOption = FilterValue.ValueOption.None,
                                Optional [Or] As Boolean = False) As FilterItem
        ' An item not marked Or joins the previous one with AND, which
        ' FilterItemsCombineLeftToRight relies on.
        Return New FilterItem With {.TargetProperty = New FilterTargetProperty(Target), .PropertyOperator = New FilterPropertyOperator(Op),
            .Value = New FilterValue With {.RawValue = Value, .Options = Options},
            .OperatorToPrevious = If([Or], FilterItem.FilterCombinationOperator.OrOperator, FilterItem.FilterCombinationOperator.None)}
    End Function

    ''' <summary>The names of the entries of one folder that the walk put in the table.</summary>
    Private Function Matching(ParamArray Items As FilterItem()) As String()
        ' Every folder gets a fresh Entries() set in place of its ACL, so runs never share node
        ' objects.
        Dim Run As New WalkRun(RootPath & "-one", WalkRun.NewSettings(Items), Function(Folder, Nodes) Entries())
        Return Run.Table.Select(Function(n) n.DisplayText).ToArray
    End Function

    <Fact>
    Public Sub PrincipalFiltersMatchNameSidTypeAndDomain()
        ' Name matching ignores case and accepts a bare account name; a different domain prefix
        ' fails.
        Assert.Equal({"CORP\jsmith"}, Matching(Item(TargetPropertyType.PrincipalName, PropertyOperatorType.IsOperator, "JSMITH")))
        Assert.Empty(Matching(Item(TargetPropertyType.PrincipalName, PropertyOperatorType.IsOperator, "OTHER\jsmith")))
        Assert.Equal({"CORP\Sales"}, Matching(Item(TargetPropertyType.PrincipalSid, PropertyOperatorType.IsOperator, "S-1-5-21-1-2-3-2001")))
        ' "user" matches enabled and disabled users but not groups or the Unknown account.
        Assert.Equal({"CORP\jsmith", "CORP\old"}, Matching(Item(TargetPropertyType.PrincipalType, PropertyOperatorType.IsOperator, "user")))
        ' Only the three CORP accounts carry a NetBIOS domain. The CORP groups' members are not
        ' separate entries, so they are not listed.
        Assert.Equal({"CORP\jsmith", "CORP\Sales", "CORP\old"}, Matching(Item(TargetPropertyType.DomainNetbiosName, PropertyOperatorType.IsOperator, "corp")))
        ' EndsWith on the DNS domain also ignores case.
        Assert.Equal({"CORP\jsmith", "CORP\Sales", "CORP\old"}, Matching(Item(TargetPropertyType.DomainDnsName, PropertyOperatorType.EndsWith, "EXAMPLE.COM")))
        Assert.Equal({"S-1-5-21-9-9-9-1100"}, Matching(Item(TargetPropertyType.DomainSid, PropertyOperatorType.IsOperator, "S-1-5-21-9-9-9")))
    End Sub

    <Fact>
    Public Sub AccessFiltersMatchAllowDenyInheritanceRightsApplyToAndGroupState()
        ' False means deny, and only the disabled account's entry is denied.
        Assert.Equal({"CORP\old"}, Matching(Item(TargetPropertyType.AllowOrDeny, PropertyOperatorType.IsOperator, False, FilterValue.ValueOption.IsAllowOrDeny)))
        Assert.Equal({"CORP\jsmith"}, Matching(Item(TargetPropertyType.Inherited, PropertyOperatorType.IsOperator, True)))
        ' Only the group's Modify rights contain simple Modify; read-and-execute entries do not.
        Assert.Equal({"CORP\Sales"}, Matching(Item(TargetPropertyType.PermissionSimple, PropertyOperatorType.Contains, PermissionsReporter.SimplePermission.Modify)))
        ' WriteData is part of both Modify and Write, so both of those entries match.
        Assert.Equal({"CORP\Sales", "CORP\old"}, Matching(Item(TargetPropertyType.PermissionAdvanced, PropertyOperatorType.Contains, New AdvancedPermission(FileSystemRights.WriteData))))
        Assert.Equal({"CORP\Sales"}, Matching(Item(TargetPropertyType.ApplyTo, PropertyOperatorType.IsOperator, PermissionsReporter.ApplyToOption.ThisFolderOnly, FilterValue.ValueOption.IsApplyTo)))
        Assert.Equal({"CORP\Sales"}, Matching(Item(TargetPropertyType.GroupScope, PropertyOperatorType.IsOperator, PermissionsReporter.GroupScopeOption.Global)))
        ' Matches on the IsEmptyGroup flag, which only the built-in group has.
        Assert.Equal({"BUILTIN\Empty"}, Matching(Item(TargetPropertyType.GroupEmpty, PropertyOperatorType.IsOperator, True)))
        Assert.Equal({"S-1-5-21-9-9-9-1100"}, Matching(Item(TargetPropertyType.NameCannotBeResolved, PropertyOperatorType.IsOperator, True)))
        Assert.Equal({"CORP\old"}, Matching(Item(TargetPropertyType.AccountDisabled, PropertyOperatorType.IsOperator, True)))
    End Sub

    <Fact>
    Public Sub MembershipExpansionMatchesGroupsHoldingTheAccount()
        ' Without expansion a member's name matches nothing, because no entry names that account
        ' directly.
        Assert.Empty(Matching(Item(TargetPropertyType.PrincipalName, PropertyOperatorType.IsOperator, "alice")))
        ' With expansion the group holding the account matches. Everyone also matches while
        ' EveryoneSidMatchesPrincipalFilter is on.
        Assert.Equal({"CORP\Sales", "Everyone"}, Matching(Item(TargetPropertyType.PrincipalName, PropertyOperatorType.IsOperator, "alice", FilterValue.ValueOption.ExpandGroupMembership)))
        ' With the flag off, Everyone drops out of the following results.
        PermissionsReporter.EveryoneSidMatchesPrincipalFilter = False
        Assert.Equal({"CORP\Sales"}, Matching(Item(TargetPropertyType.PrincipalSid, PropertyOperatorType.IsOperator, "S-1-5-21-1-2-3-1003", FilterValue.ValueOption.ExpandGroupMembership)))
        ' The second user belongs to the group only through the nested group, so one level of
        ' expansion is not enough.
        Assert.Empty(Matching(Item(TargetPropertyType.PrincipalName, PropertyOperatorType.IsOperator, "bob", FilterValue.ValueOption.ExpandGroupMembership)))
        Assert.Equal({"CORP\Sales"}, Matching(Item(TargetPropertyType.PrincipalName, PropertyOperatorType.IsOperator, "bob", FilterValue.ValueOption.ExpandNestedGroupMembership)))
    End Sub

    <Fact>
    Public Sub FilterItemsCombineLeftToRight()
        ' "A OR B AND C": A misses every entry and B matches only jsmith, so C decides.
        Dim A = Function() Item(TargetPropertyType.PrincipalName, PropertyOperatorType.IsOperator, "nobody")
        ' B has Or set, so it is joined to A with OR, and the next item joins with AND.
        Dim B = Function() Item(TargetPropertyType.Inherited, PropertyOperatorType.IsOperator, True, [Or]:=True)
        ' For the inherited user, A is false, OR B is true, and AND an allowed entry is true. For
        ' every other entry B is false, so the result stays false.
        Assert.Equal({"CORP\jsmith"}, Matching(A(), B(), Item(TargetPropertyType.AllowOrDeny, PropertyOperatorType.IsOperator, True)))
        ' B's only match is an allowed entry, so asking for deny leaves nothing.
        Assert.Empty(Matching(A(), B(), Item(TargetPropertyType.AllowOrDeny, PropertyOperatorType.IsOperator, False)))
        ' A match followed by OR ends the group as matched.
        Assert.Equal({"CORP\old"}, Matching(Item(TargetPropertyType.AccountDisabled, PropertyOperatorType.IsOperator, True),
                                            Item(TargetPropertyType.PrincipalName, PropertyOperatorType.IsOperator, "nobody", [Or]:=True)))
    End Sub

    ''' <summary>Runs the tree: the root and "same" hold the same two entries, "diff" holds other ones.</summary>
    Private Function TreeRun(Settings As ReportSettings) As WalkRun
        Return New WalkRun(RootPath, Settings,
                           Function(Folder, Nodes)
                               ' Only "same" is marked as inheriting, for the DirectoryInherits
                               ' filter.
                               Folder.IsInherited = Folder.DisplayText = "same"
                               Dim All = Entries()
                               ' The root and "same" get the user and group entries; "diff" gets
                               ' the user and the denied disabled account.
                               Return If(Folder.DisplayText = "diff", {All(0), All(2)}, {All(0), All(1)})
                           End Function)
    End Function

    <Fact>
    Public Sub FolderFiltersKeepMatchingFoldersAndPruneTheRest()
        ' Only "diff" differs from its parent, so "same" is pruned. The table's four rows are the
        ' root's two entries and "diff"'s two.
        Dim Run = TreeRun(WalkRun.NewSettings(Item(TargetPropertyType.PermissionsMatchParent, PropertyOperatorType.IsOperator, False)))
        Assert.Equal({"diff"}, WalkRun.SubFolders(Run.Root))
        Assert.Equal(4, Run.Table.Count)

        ' Only "diff" holds "old". The root stays only as its ancestor, marked ChildMatchesFilter
        ' and with no permissions, and the table holds just "diff"'s entries.
        Run = TreeRun(WalkRun.NewSettings(Item(TargetPropertyType.DirectoryFullPermissionsList, PropertyOperatorType.Contains, "old")))
        Assert.Equal({"diff"}, WalkRun.SubFolders(Run.Root))
        Assert.Equal(FilterItem.FilterMatchStatus.ChildMatchesFilter, Run.Root.FilterStatus)
        Assert.Equal(0, Run.Root.PermissionsCount)
        Assert.Equal({"CORP\jsmith", "CORP\old"}, Run.Table.Select(Function(n) n.DisplayText))

        ' Only "same" inherits. It is kept and finishes as DirectoryComplete.
        Run = TreeRun(WalkRun.NewSettings(Item(TargetPropertyType.DirectoryInherits, PropertyOperatorType.IsOperator, True)))
        Assert.Equal({"same"}, WalkRun.SubFolders(Run.Root))
        Assert.Equal(PermissionsTreeNode.PermissionsTreeNodeType.DirectoryComplete, WalkRun.Child(Run.Root, "same").Type)

        ' With no match anywhere, even the root is removed from Roots through the callback with a
        ' Nothing parent.
        Dim NoMatch = TreeRun(WalkRun.NewSettings(Item(TargetPropertyType.PrincipalName, PropertyOperatorType.IsOperator, "nobody")))
        Assert.Empty(NoMatch.Roots)
    End Sub

    <Fact>
    Public Sub SiblingsAndExcludedAccountsAreHiddenAsSet()
        Dim Settings = WalkRun.NewSettings(Item(TargetPropertyType.PrincipalName, PropertyOperatorType.IsOperator, "jsmith"))
        Dim Run = TreeRun(Settings)
        ' An entry beside a match is kept but marked SiblingMatchesFilter.
        Assert.Equal(FilterItem.FilterMatchStatus.SiblingMatchesFilter, WalkRun.Child(Run.Root, "CORP\Sales").FilterStatus)

        ' HideSiblingMatches is shared static state. The Finally block resets it so a failure
        ' cannot leak into other Engine tests.
        PermissionsReporter.HideSiblingMatches = True
        Try
            Run = TreeRun(Settings)
        Finally
            PermissionsReporter.HideSiblingMatches = False
        End Try
        Assert.Equal({"CORP\jsmith"}, Run.Root.Children.Where(Function(c) c.IsPermissionsNode).Select(Function(c) c.DisplayText))

        Settings = WalkRun.NewSettings()
        ' The excluded name differs in case from the group's name yet removes it. The disabled and
        ' unresolvable exclusions drop two more entries.
        Settings.ExcludedAccounts.Add("corp\SALES")
        Settings.ExcludeDisabled = True
        Settings.ExcludeUnresolvable = True
        Run = New WalkRun(RootPath & "-one", Settings, Function(Folder, Nodes) Entries())
        Dim Kept = {"CORP\jsmith", "Everyone", "BUILTIN\Empty"}
        ' Three of the six entries remain, in entry order, both in the table and in the tree.
        Assert.Equal(Kept, Run.Table.Select(Function(n) n.DisplayText))
        Assert.Equal(Kept, Run.Root.Children.Select(Function(n) n.DisplayText))
    End Sub

End Class
