Imports Prinovan.NtfsPermissions
Imports System.Windows
Imports Microsoft.Win32
Imports System.Windows.Input

Public Class ConfigureFilterWindow


#Region "Properties"

    ''' <summary>
    ''' The title to dispolay at the top of this window
    ''' </summary>
    ''' <returns></returns>
    Public Property MainTitle As String

    ''' <summary>
    ''' The subtitle to display at the top of this window (optional)
    ''' </summary>
    ''' <returns></returns>
    Public Property SubTitle As String

    ''' <summary>
    ''' The filter to be configured
    ''' </summary>
    ''' <returns></returns>
    Public Property Filter As FilterItem

    Dim _CurrentFilter As FilterItem
    Dim _QuickFilters As List(Of QuickFilterItem)

#End Region

#Region "Methods"

#Region "Load Window"

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' The title labels keep their XAML defaults when these properties are empty. The subtitle
        ' stays collapsed unless one is given.
        If Not String.IsNullOrEmpty(MainTitle) Then
            MainTitleLbl.Text = MainTitle
        End If
        If Not String.IsNullOrEmpty(SubTitle) Then
            SubTitleLbl.Text = SubTitle
            SubTitleLbl.Visibility = Visibility.Visible
        End If

        ' The quick filter list is built once per window instance and reused if Loaded fires
        ' again.
        If _QuickFilters Is Nothing Then
            _QuickFilters = QuickFilterItem.GetAvailableQuickFilters()
        End If
        QuickFilterListBox.ItemsSource = _QuickFilters

        ' Filter must be set before the window is shown, because it becomes the tree being edited.
        LoadFilterToWindow(Filter)

    End Sub

    ''' <summary>
    ''' Loads the specified filter into the window for editing by the user
    ''' </summary>
    ''' <param name="FilterToLoad">The filter item tree to load</param>
    Private Sub LoadFilterToWindow(FilterToLoad As FilterItem)
        ' The tree is edited in place. When FilterToLoad is the caller's Filter, every change
        ' applies to that object as it is made.
        _CurrentFilter = FilterToLoad

        FilterTree.ItemsSource = Nothing
        ' Clearing ItemsSource first makes the TreeView rebuild its items even when the same
        ' Children collection is assigned again. Children(0) is the root item that all conditions
        ' and groups sit under, so the filter must have at least one child.
        FilterTree.ItemsSource = _CurrentFilter.Children
        _CurrentFilter.Children(0).IsExpanded = True
        _CurrentFilter.Children(0).IsSelected = True

    End Sub

#End Region

#Region "Cancel Button"

    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        'DialogResult will automatically close the window
        DialogResult = False

    End Sub

#End Region

#Region "Add Item Buttons"

    ''' <summary>
    ''' Opens the filter item editing window to add a new (empty) filter group to the current level
    ''' </summary>
    Private Sub AddGroupBtn_Click(sender As Object, e As RoutedEventArgs) Handles AddGroupBtn.Click
        ' A group is only added when an item comes before it at this level, because the group
        ' dialog is prefilled from that item.
        Dim PreviousItem As FilterItem = GetPreviousItem()

        If PreviousItem Is Nothing Then
            'Exception 1 - No Group Existing at Current Level
            MessageBox.Show("Please add at least one filter item to the current level before attempting to add a group",
                            "Group Cannot Be Added Here", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        Dim GroupWindow As New ConfigureFilterGroupDialog
        GroupWindow.PreviousItem = PreviousItem
        If GroupWindow.ShowDialog = True Then
            AddNewItemToTree(GroupWindow.FilterGroup)
        End If

    End Sub

    ''' <summary>
    ''' Returns the item a new entry will follow: the last child of the selected group or root, or
    ''' else the selected condition itself. Returns Nothing when nothing is selected or the selected
    ''' group is empty.
    ''' </summary>
    Private Function GetPreviousItem() As FilterItem
        Dim PreviousItem As FilterItem = Nothing

        'GET PREVIOUS ITEM (if it exists) TO PREFILL THE DIALOG BOX TO SELECT THE CONDITIONAL OPERATOR/CONDITION
        If FilterTree.SelectedItem IsNot Nothing Then
            Dim SelectedItem As FilterItem = FilterTree.SelectedItem
            If SelectedItem.IsGroup OrElse SelectedItem.IsRoot Then
                'find previous as last item in selected group
                If SelectedItem.Children.Count > 0 Then
                    PreviousItem = SelectedItem.Children(SelectedItem.Children.Count - 1)
                End If
            Else
                'find previous as currently selected item
                PreviousItem = SelectedItem
            End If
        End If

        Return PreviousItem
    End Function

    ''' <summary>
    ''' Opens the filter item editing window to add a new (blank) filter item to the current level
    ''' </summary>
    Private Sub AddItemBtn_Click(sender As Object, e As RoutedEventArgs) Handles AddItemBtn.Click

        ' Prefills the condition dialog from the item the new one will follow. Unlike a group, a
        ' condition may be added with no previous item.
        Dim ItemWindow As New ConfigureFilterItemDialog
        ItemWindow.PreviousItem = GetPreviousItem()

        'SHOW WINDOW AND ADD NEW FILTER IF SUCCESSFUL
        If ItemWindow.ShowDialog = True Then
            AddNewItemToTree(ItemWindow.ConfiguredFilterItem)
        End If


    End Sub

    ''' <summary>
    ''' Adds the specified item to the filter tree at the current level
    ''' </summary>
    ''' <param name="NewItem"></param>
    Private Sub AddNewItemToTree(NewItem As FilterItem)
        Dim CurrentGroup As FilterItem = Nothing
        If FilterTree.SelectedItem Is Nothing Then
            'No item selected (including when filter is currently empty) - add item to root filteritem (containing all other items)
            _CurrentFilter.Children(0).IsSelected = True
        End If

        CurrentGroup = FilterTree.SelectedItem
        If (CurrentGroup.IsGroup = False) AndAlso (CurrentGroup.IsRoot = False) Then
            CurrentGroup = CurrentGroup.Parent
        End If

        'ADD NEW PERMISSION FILTER ITEM AND FIX INDEXES, THEN SELECT NEW ITEM (IF GROUP)
        NewItem.Parent = CurrentGroup
        ' A selected group or root receives the item at its end. A selected condition gets the new
        ' item inserted directly after it in its own parent.
        If DirectCast(FilterTree.SelectedItem, FilterItem).IsGroup OrElse DirectCast(FilterTree.SelectedItem, FilterItem).IsRoot Then
            'ADD NEW ITEM TO CURRENT GROUP
            CurrentGroup.Children.Add(NewItem)
            CurrentGroup.IsExpanded = True
        Else
            'ADD NEW ITEM AFTER CURRENT ITEM
            CurrentGroup.Children.Insert(DirectCast(FilterTree.SelectedItem, FilterItem).Index + 1, NewItem)
        End If

        FilterItem.FixIndexes(CurrentGroup)

        ' New groups are selected so the next item added lands inside them. New conditions leave
        ' the selection where it was.
        If NewItem.IsGroup Then
            NewItem.IsSelected = True
            NewItem.IsExpanded = True
        End If

    End Sub

    ''' <summary>
    ''' Only warns when no quick filter is selected. Shared by the add button and the list's
    ''' double-click.
    ''' </summary>
    Private Sub AddQuickFilter()
        If QuickFilterListBox.SelectedItem Is Nothing Then
            'NO QUICK FILTER SELECTED
            MessageBox.Show("Please select a quick filter item first", "No Quick Filter Item Selected",
                            MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        ' Each quick filter builds one or two ready-made conditions and adds them at the current
        ' position through AddNewItemToTree, the same way a manually added item is added.
        Dim SelectedQuickFilterType As QuickFilterItem.QuickFilterType = DirectCast(QuickFilterListBox.SelectedItem, QuickFilterItem).Type
        Select Case SelectedQuickFilterType
            Case QuickFilterItem.QuickFilterType.UnknownPrincipal
                ' Matches entries whose SID could not be turned into an account name.
                AddNewItemToTree(New FilterItem With {.TargetProperty = New FilterTargetProperty(FilterTargetProperty.TargetPropertyType.NameCannotBeResolved),
                                                      .PropertyOperator = New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.IsOperator),
                                                      .Value = New FilterValue With {.RawValue = True}})

            Case QuickFilterItem.QuickFilterType.SpecifiedPrincipalExplicitAllowed
                'GET ACCOUNT NAME
                Dim PrincipalWindow As New EnterPrincipalDialog
                PrincipalWindow.PromptLbl.Text = "Account name is: "
                If PrincipalWindow.ShowDialog Then
                    AddNewItemToTree(New FilterItem With {.TargetProperty = New FilterTargetProperty(FilterTargetProperty.TargetPropertyType.PrincipalName),
                                         .PropertyOperator = New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.IsOperator),
                                         .Value = DirectCast(PrincipalWindow.Tag, FilterValue)})

                    ' Added as further conditions joined to the account condition with AND, so
                    ' all must match: an explicit (not inherited) entry that allows.
                    AddNewItemToTree(New FilterItem With {.TargetProperty = New FilterTargetProperty(FilterTargetProperty.TargetPropertyType.Inherited),
                                                      .PropertyOperator = New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.IsOperator),
                                                      .Value = New FilterValue With {.RawValue = False},
                                                      .OperatorToPrevious = FilterItem.FilterCombinationOperator.AndOperator})
                    AddNewItemToTree(AllowOrDenyItem(True))
                End If

            Case QuickFilterItem.QuickFilterType.SpecifiedDomain
                'GET DOMAIN
                Dim StringWindow As New EnterStringDialog
                StringWindow.PromptLbl.Text = "Domain name is:"
                If StringWindow.ShowDialog Then
                    Dim NetbiosNameItem As New FilterItem With {.PropertyOperator = New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.IsOperator),
                           .Value = DirectCast(StringWindow.Tag, FilterValue),
                           .TargetProperty = New FilterTargetProperty(FilterTargetProperty.TargetPropertyType.DomainNetbiosName)}

                    Dim DnsNameItem As New FilterItem With {.PropertyOperator = New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.IsOperator),
                           .Value = DirectCast(StringWindow.Tag, FilterValue),
                           .TargetProperty = New FilterTargetProperty(FilterTargetProperty.TargetPropertyType.DomainDnsName),
                           .OperatorToPrevious = FilterItem.FilterCombinationOperator.OrOperator}

                    AddNewItemToTree(NetbiosNameItem)
                    ' Both conditions use the one value from the dialog and are joined with OR, so
                    ' either the NetBIOS or the DNS domain name may match.
                    AddNewItemToTree(DnsNameItem)
                End If

            Case QuickFilterItem.QuickFilterType.SpecifiedPrincipalExplicitDenied
                Dim PrincipalWindow As New EnterPrincipalDialog
                PrincipalWindow.PromptLbl.Text = "Account name is: "
                PrincipalWindow.ExpandGroupsRadio.IsEnabled = False
                PrincipalWindow.ExpandNestedGroupsRadio.IsEnabled = False

                If PrincipalWindow.ShowDialog Then
                    AddNewItemToTree(New FilterItem With {.TargetProperty = New FilterTargetProperty(FilterTargetProperty.TargetPropertyType.PrincipalName),
                                         .PropertyOperator = New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.IsOperator),
                                         .Value = DirectCast(PrincipalWindow.Tag, FilterValue)})

                    AddNewItemToTree(New FilterItem With {.TargetProperty = New FilterTargetProperty(FilterTargetProperty.TargetPropertyType.Inherited),
                                                      .PropertyOperator = New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.IsOperator),
                                                      .Value = New FilterValue With {.RawValue = False},
                                                      .OperatorToPrevious = FilterItem.FilterCombinationOperator.AndOperator})
                    AddNewItemToTree(AllowOrDenyItem(False))
                End If

            Case QuickFilterItem.QuickFilterType.SpecifiedPrincipalIncludeGroupMembershipAllowed
                Dim PrincipalWindow As New EnterPrincipalDialog
                PrincipalWindow.PromptLbl.Text = "Account name is: "
                PrincipalWindow.ExplicitRadio.IsEnabled = False
                ' The dialog opens with group expansion already chosen and the explicit option
                ' unavailable.
                PrincipalWindow.ExpandGroupsRadio.IsChecked = True

                If PrincipalWindow.ShowDialog Then
                    AddNewItemToTree(New FilterItem With {.TargetProperty = New FilterTargetProperty(FilterTargetProperty.TargetPropertyType.PrincipalName),
                                         .PropertyOperator = New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.IsOperator),
                                         .Value = DirectCast(PrincipalWindow.Tag, FilterValue)})

                    AddNewItemToTree(New FilterItem With {.TargetProperty = New FilterTargetProperty(FilterTargetProperty.TargetPropertyType.Inherited),
                                                          .PropertyOperator = New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.IsOperator),
                                                          .Value = New FilterValue With {.RawValue = False},
                                                          .OperatorToPrevious = FilterItem.FilterCombinationOperator.AndOperator})
                End If

            Case QuickFilterItem.QuickFilterType.SpecifiedPrincipalIncludeGroupMembershipDenied
                Dim PrincipalWindow As New EnterPrincipalDialog
                PrincipalWindow.PromptLbl.Text = "Account name is: "
                PrincipalWindow.ExplicitRadio.IsEnabled = False
                PrincipalWindow.ExpandGroupsRadio.IsChecked = True

                If PrincipalWindow.ShowDialog Then
                    AddNewItemToTree(New FilterItem With {.TargetProperty = New FilterTargetProperty(FilterTargetProperty.TargetPropertyType.PrincipalName),
                                         .PropertyOperator = New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.IsOperator),
                                         .Value = DirectCast(PrincipalWindow.Tag, FilterValue)})

                    AddNewItemToTree(New FilterItem With {.TargetProperty = New FilterTargetProperty(FilterTargetProperty.TargetPropertyType.Inherited),
                                                          .PropertyOperator = New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.IsOperator),
                                                          .Value = New FilterValue With {.RawValue = True},
                                                          .OperatorToPrevious = FilterItem.FilterCombinationOperator.AndOperator})
                End If

            Case QuickFilterItem.QuickFilterType.DirectoryNotInheriting
                AddNewItemToTree(New FilterItem With {.TargetProperty = New FilterTargetProperty(FilterTargetProperty.TargetPropertyType.DirectoryInherits),
                                                      .PropertyOperator = New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.IsOperator),
                                                      .Value = New FilterValue With {.RawValue = False}})

            Case QuickFilterItem.QuickFilterType.DirectoriesWithoutSpecifiedPermission
                Dim PrincipalWindow As New EnterPrincipalDialog
                PrincipalWindow.PromptLbl.Text = "Directory does not contain permission entry for account: "

                If PrincipalWindow.ShowDialog Then
                    AddNewItemToTree(New FilterItem With {.TargetProperty = New FilterTargetProperty(FilterTargetProperty.TargetPropertyType.DirectoryFullPermissionsList),
                                                      .PropertyOperator = New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.DoesNotContain),
                                                      .Value = DirectCast(PrincipalWindow.Tag, FilterValue)})
                End If

            Case QuickFilterItem.QuickFilterType.ExcludeWhenPermissionsMatchParent
                AddNewItemToTree(New FilterItem With {.TargetProperty = New FilterTargetProperty(FilterTargetProperty.TargetPropertyType.PermissionsMatchParent),
                                                      .PropertyOperator = New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.IsOperator),
                                                      .Value = New FilterValue With {.RawValue = False}})

            Case QuickFilterItem.QuickFilterType.ExcludeInheritedPermissions
                AddNewItemToTree(New FilterItem With {.TargetProperty = New FilterTargetProperty(FilterTargetProperty.TargetPropertyType.Inherited),
                                                      .PropertyOperator = New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.IsOperator),
                                                      .Value = New FilterValue With {.RawValue = False}})
            ' Quick filter types not listed here add nothing.
            Case Else

        End Select


    End Sub

    ''' <summary>
    ''' A condition joined with AND that the entry allows (True) or denies (False).
    ''' </summary>
    Private Shared Function AllowOrDenyItem(Allow As Boolean) As FilterItem
        Return New FilterItem With {.TargetProperty = New FilterTargetProperty(FilterTargetProperty.TargetPropertyType.AllowOrDeny),
                                    .PropertyOperator = New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.IsOperator),
                                    .Value = New FilterValue With {.RawValue = Allow, .Options = FilterValue.ValueOption.IsAllowOrDeny},
                                    .OperatorToPrevious = FilterItem.FilterCombinationOperator.AndOperator}
    End Function

    Private Sub AddQuickFilterBtn_Click(sender As Object, e As RoutedEventArgs) Handles AddQuickFilterBtn.Click

        AddQuickFilter()

    End Sub

    Private Sub RemoveBtn_Click(sender As Object, e As RoutedEventArgs) Handles RemoveBtn.Click
        Dim ItemToRemove As FilterItem

        If FilterTree.SelectedItem Is Nothing Then
            'NO ITEM SELECTED EXCEPTION
            MessageBox.Show("Please select the filter item/group that you would like to remove before clicking the remove button",
                            "No Item Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        Else
            ItemToRemove = DirectCast(FilterTree.SelectedItem, FilterItem)
        End If

        ' The root cannot be removed because adding items, Reset and OK all use
        ' _CurrentFilter.Children(0).
        If ItemToRemove.IsRoot Then
            'ROOT ITEM SELECTED
            MessageBox.Show("The specified item cannot be removed as it is the root filter item",
                            "Cannot Remove Root Item", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        ElseIf ItemToRemove.IsGroup Then
            'GROUP SELECTED - ARE YOU SURE? (AND ALL OF THE FILTERS IN IT)
            Dim Result As MessageBoxResult = MessageBox.Show("Are you sure you want to delete the selected group and all " & ItemToRemove.Children.Count & " filter items within it?",
                            "Confirm Group Removal", MessageBoxButton.YesNo, MessageBoxImage.Question)
            If Result <> MessageBoxResult.Yes Then
                Exit Sub
            End If
        Else
            'FILTER ITEM SELECTED - ARE YOU SURE?
            Dim Result As MessageBoxResult = MessageBox.Show("Are you sure you want to delete the selected item?",
                             "Confirm Filter Item Removal", MessageBoxButton.YesNo, MessageBoxImage.Question)
            If Result <> MessageBoxResult.Yes Then
                Exit Sub
            End If
        End If

        'SELECTED ITEM/GROUP CAN BE REMOVED
        ItemToRemove.Parent.Children.Remove(ItemToRemove)
        ' Parent is read after the removal to renumber the siblings left behind.
        FilterItem.FixIndexes(ItemToRemove.Parent)

    End Sub

    ''' <summary>
    ''' Only groups are removed, never conditions. The backward loop keeps i valid after RemoveAt.
    ''' The information message is shown once for every group removed, so several empty groups
    ''' produce several messages.
    ''' </summary>
    Private Sub RemoveEmptyGroups(CurrentGroup As FilterItem)
        'remove any empty groups so that group operators do not mess up the filter
        'work backwards to avoid having to track index for removed item
        For i = CurrentGroup.Children.Count - 1 To 0 Step -1
            ' Recursing first means a group that holds only empty groups is emptied and then
            ' removed itself in the same pass.
            If CurrentGroup.Children(i).IsGroup Then
                RemoveEmptyGroups(CurrentGroup.Children(i))
                If CurrentGroup.Children(i).Children.Count = 0 Then
                    'remove empty group
                    MessageBox.Show("Empty filter groups were found and have been removed", "Empty Group Found",
                               MessageBoxButton.OK, MessageBoxImage.Information)
                    ' RemoveAt uses the child's Index, so it relies on indexes matching positions.
                    ' FixIndexes restores that after each removal.
                    CurrentGroup.Children.RemoveAt(CurrentGroup.Children(i).Index)
                    FilterItem.FixIndexes(CurrentGroup)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Moves the selected item one step up. The first item in a group leaves that group and sits
    ''' just above it. An item below a group enters that group as its last child. Any other item
    ''' swaps with its previous sibling. Failures are shown to the user rather than thrown.
    ''' </summary>
    Private Sub UpBtn_Click(sender As Object, e As RoutedEventArgs) Handles UpBtn.Click
        Try
            Dim ItemToMove As FilterItem

            If FilterTree.SelectedItem Is Nothing Then
                'NO ITEM SELECTED EXCEPTION
                MessageBox.Show("Please select a filter item or group to be moved up before using this button",
                            "No Item Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            Else
                ItemToMove = DirectCast(FilterTree.SelectedItem, FilterItem)
            End If

            If ItemToMove.IsRoot Then
                'ROOT ITEM SELECTED
                MessageBox.Show("The root filter item cannot be moved",
                                "Invalid Item Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If

            ' Indexes are renumbered before Index is read, because the checks and inserts below
            ' depend on Index matching the item's real position in Parent.Children.
            FilterItem.FixIndexes(ItemToMove.Parent)

            If ItemToMove.Index = 0 Then
                'FIRST ITEM IN GROUP, MOVE UP TO JUST ABOVE ITS GROUP IN THE OUTER GROUP
                If ItemToMove.Parent.IsRoot Then
                    MessageBox.Show("The selected item/group cannot be moved any higher as it is already the first item at the root level",
                                "Cannot Move Higher", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Exit Sub
                End If

                ItemToMove.Parent.Children.Remove(ItemToMove)
                FilterItem.FixIndexes(ItemToMove.Parent)
                FilterItem.FixIndexes(ItemToMove.Parent.Parent)
                ' ItemToMove.Parent still refers to the group the item was just removed from, so
                ' Parent.Index is that group's position in the outer group and the insert puts the
                ' item directly above it. The outer group's indexes are fixed first so that
                ' position is current.
                ItemToMove.Parent.Parent.Children.Insert(ItemToMove.Parent.Index, ItemToMove)
                FilterItem.FixIndexes(ItemToMove.Parent.Parent)

            Else
                'NOT THE FIRST ITEM IN GROUP, MOVE UP ONE ITEM
                ItemToMove.Parent.Children.Remove(ItemToMove)
                ' After Remove, ItemToMove.Index still holds the item's old position i, so the
                ' sibling that was above it is now at i - 1. For example, moving C in [A, B, C]
                ' leaves [A, B] and checks B at index 1. If B is a condition, C is inserted at 1,
                ' giving [A, C, B].
                If ItemToMove.Parent.Children(ItemToMove.Index - 1).IsGroup Then
                    'ITEM ABOVE IS A GROUP, INSERT INTO IT AT LAST POSITION
                    ItemToMove.Parent.Children(ItemToMove.Index - 1).Children.Insert(ItemToMove.Parent.Children(ItemToMove.Index - 1).Children.Count, ItemToMove)
                    FilterItem.FixIndexes(ItemToMove.Parent.Children(ItemToMove.Index - 1))
                Else
                    'INSERT ITEM ASSUMING PREVIOUS ITEM IS A SIMPLE CONDITION
                    ItemToMove.Parent.Children.Insert(ItemToMove.Index - 1, ItemToMove)
                End If
                FilterItem.FixIndexes(ItemToMove.Parent)
            End If

            'ensure that AND/OR operators are sensible (ie next item after a group is not an OR)
            FilterItem.FixOperator(ItemToMove)

        Catch ex As Exception
            MessageBox.Show("Error moving filter item: " & ex.Message, "Error Moving Item", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try


    End Sub

    ''' <summary>
    ''' Mirrors the up move. The last item in a group leaves it for the end of the outer group. An
    ''' item above a group enters it as its first child. Any other item swaps with its next sibling.
    ''' </summary>
    Private Sub DownBtn_Click(sender As Object, e As RoutedEventArgs) Handles DownBtn.Click
        Try
            Dim ItemToMove As FilterItem

            If FilterTree.SelectedItem Is Nothing Then
                'NO ITEM SELECTED EXCEPTION
                MessageBox.Show("Please select a filter item or group to be moved up before using this button",
                            "No Item Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            Else
                ItemToMove = DirectCast(FilterTree.SelectedItem, FilterItem)
            End If

            If ItemToMove.IsRoot Then
                'ROOT ITEM SELECTED
                MessageBox.Show("The root filter item cannot be moved",
                                "Invalid Item Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If

            If ItemToMove.Index = ItemToMove.Parent.Children.Count - 1 Then
                'LAST ITEM IN GROUP, MOVE DOWN TO LAST POSITION IN OUTER GROUP
                If ItemToMove.Parent.IsRoot Then
                    MessageBox.Show("The selected item/group cannot be moved any lower as it is already the last item at the root level",
                                "Cannot Move Higher", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Exit Sub
                End If

                ItemToMove.Parent.Children.Remove(ItemToMove)
                FilterItem.FixIndexes(ItemToMove.Parent)
                ' Add puts the item at the very end of the outer group, not directly after the
                ' group it left.
                ItemToMove.Parent.Parent.Children.Add(ItemToMove)
                FilterItem.FixIndexes(ItemToMove.Parent.Parent)

            Else
                'NOT THE LAST ITEM IN GROUP, MOVE DOWN ONE ITEM
                ItemToMove.Parent.Children.Remove(ItemToMove)
                ' After Remove, the sibling that was below moves up into the item's old index, so
                ' Index (not Index + 1) addresses it. For example, moving B in [A, B, C] leaves
                ' [A, C] and checks C at index 1. If C is a condition, B is inserted at 2, giving
                ' [A, C, B].
                If ItemToMove.Parent.Children(ItemToMove.Index).IsGroup Then
                    'ITEM BELOW IS A GROUP, INSERT INTO IT AT FIRST POSITION
                    ItemToMove.Parent.Children(ItemToMove.Index).Children.Insert(0, ItemToMove)
                    FilterItem.FixIndexes(ItemToMove.Parent.Children(ItemToMove.Index))
                Else
                    'INSERT ITEM ASSUMING NEXT ITEM IS A SIMPLE CONDITION
                    ItemToMove.Parent.Children.Insert(ItemToMove.Index + 1, ItemToMove)
                End If
                FilterItem.FixIndexes(ItemToMove.Parent)
            End If

            ' As in the up move, the operator is corrected for the item's new position.
            FilterItem.FixOperator(ItemToMove)

        Catch ex As Exception
            MessageBox.Show("Error moving filter item: " & ex.Message, "Error Moving Item", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try


    End Sub

#End Region

    ''' <summary>
    ''' Empty groups are dropped before the result is returned. Filter then refers to the edited
    ''' tree, which differs from the object passed in if a file was loaded.
    ''' </summary>
    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
        'DELETE ANY EMPTY GROUPS (ELSE THE OPERATORS MIGHT NOT BE AS INTENDED)
        RemoveEmptyGroups(_CurrentFilter.Children(0))

        'SET FILTER RESULT
        Filter = _CurrentFilter
        DialogResult = True
    End Sub

    Private Sub ResetBtn_Click(sender As Object, e As RoutedEventArgs) Handles ResetBtn.Click
        'DO YOU WANT TO CLEAR THE FILTER?
        If MessageBox.Show("This will remove all current filter items. Are you sure you want to proceed?", "Reset Filter", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            ' Only the root's children are cleared. The root item itself stays, so later additions
            ' still have a place to go.
            _CurrentFilter.Children(0).Children.Clear()
        End If
    End Sub

    Private Sub QuickFilterListBox_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        'IGNORE DOUBLE CLICKS ON THE SCROLLBAR (SCROLLCHROME) SO THEY DO NOT ADD A QUICK FILTER
        If e.OriginalSource.GetType IsNot GetType(Microsoft.Windows.Themes.ScrollChrome) Then AddQuickFilter()
    End Sub

    Private Sub ChangeOperatorBtn_Click(sender As Object, e As RoutedEventArgs) Handles ChangeOperatorBtn.Click
        If FilterTree.SelectedItem Is Nothing Then
            'NO ITEM SELECTED EXCEPTION
            MessageBox.Show("Please select a filter item or group to change the operator for",
                        "No Item Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        Dim ItemToChange As FilterItem = DirectCast(FilterTree.SelectedItem, FilterItem)
        ' Index 0 has no previous sibling, so there is no operator to toggle. The first item in
        ' any group is skipped.
        If ItemToChange.Index = 0 Then
            'first item in group - cannot change operator to previous
            MessageBox.Show("As this item is the first item in this group, it does not have an operator combining it with a previous condition", "No Operator", MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        ' Any value other than AND becomes AND, so repeated clicks alternate between the two.
        If ItemToChange.OperatorToPrevious = FilterItem.FilterCombinationOperator.AndOperator Then
            ItemToChange.OperatorToPrevious = FilterItem.FilterCombinationOperator.OrOperator
        Else
            ItemToChange.OperatorToPrevious = FilterItem.FilterCombinationOperator.AndOperator
        End If
    End Sub

    Private Sub LoadBtn_Click(sender As Object, e As RoutedEventArgs) Handles LoadBtn.Click
        Try
            'LOAD FILTER FROM FILE

            'SELECT FILE
            Dim OpenFileDialog As New OpenFileDialog With {.Filter = "XML Files (*.xml)|*.xml"}
            If OpenFileDialog.ShowDialog.GetValueOrDefault = False Then
                Exit Sub
            End If

            'LOAD CHOSEN FILE
            Dim FilterFromFile As FilterItem = FilterItem.LoadFromFile(OpenFileDialog.FileName)
            ' Files that declare a newer RequiredVersion than the running application are
            ' rejected, and the current tree is left as it was.
            If FilterFromFile IsNot Nothing AndAlso FilterFromFile.RequiredVersion > My.Application.Info.Version Then
                MessageBox.Show("This filter is not compatible with your version of NTFS Permissions Reporter. Please update to the latest version or contact support@vendor.example if you continue to have this problem", "New Version Required", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If

            If FilterFromFile Is Nothing OrElse
               FilterFromFile.Children Is Nothing OrElse
               FilterFromFile.Children.Count = 0 Then
                'error - no filter loaded
                MessageBox.Show("Error loading filter from file: Filter does not contain any valid child nodes", "Invalid Filter", MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                'set parent/child relationships and load to editor window
                FilterFromFile.FixParents()
                ' The loaded tree replaces the one in the editor. It becomes Filter only when OK
                ' is clicked.
                LoadFilterToWindow(FilterFromFile)
            End If
        Catch ex As Exception
            MessageBox.Show("Error loading filter from file: " & ex.Message, "Error Loading Filter", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub ExportBtn_Click(sender As Object, e As RoutedEventArgs) Handles ExportBtn.Click
        Try
            'SAVE FILTER TO FILE

            'SELECT FILE
            Dim SaveFileDialog As New SaveFileDialog With {.Filter = "XML Files (*.xml)|*.xml",
        .FileName = "NTFS Permissions Reporter Filter"}
            ' Cancelling the save dialog leaves the tree untouched. Otherwise empty groups are
            ' removed from the editor's own tree, not just from the saved file, before saving.
            If SaveFileDialog.ShowDialog.GetValueOrDefault = False Then
                Exit Sub
            End If

            'DELETE ANY EMPTY FILTER GROUPS FIRST (IN CASE THE OPERATOR COMBINATION IS DODGY - FOR EXAMPLE A FILTER BETWEEN OR OPERATOR GROUPS)
            RemoveEmptyGroups(_CurrentFilter.Children(0))

            'SAVE FILTER TO FILE
            _CurrentFilter.SaveToFile(SaveFileDialog.FileName)
            MessageBox.Show("Filter saved to file successfully", "Operation Completed Successfully", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show("Error saving filter to file:" & ex.Message, "Error Saving File", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub EditFilterConditionBtn_Click(sender As Object, e As RoutedEventArgs) Handles EditFilterConditionBtn.Click
        EditSelectedItem()
    End Sub

    ''' <summary>
    ''' Only plain conditions can be edited. The dialog's ConfiguredFilterItem is put in the
    ''' original's place rather than the tree being left to the dialog.
    ''' </summary>
    Private Sub EditSelectedItem()
        'EDIT CURRENTLY SELECTED ITEM
        Try
            If FilterTree.SelectedItem Is Nothing Then
                'NO ITEM SELECTED EXCEPTION
                MessageBox.Show("Please select a filter item to edit",
                            "No Item Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If

            Dim ItemToEdit As FilterItem = DirectCast(FilterTree.SelectedItem, FilterItem)
            If ItemToEdit.IsRoot Then
                'ROOT ITEM SELECTED
                MessageBox.Show("The selected item is the root filter container item and cannot be edited",
                                "Invalid Selection", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If

            If ItemToEdit.IsGroup Then
                'GROUP SELECTED
                MessageBox.Show("The selected filter item is a group and cannot be edited. Please use the Change Operator button to change groups between AND/OR setting",
                                "Invalid Selection", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If

            Dim ItemWindow As New ConfigureFilterItemDialog With {.ConfiguredFilterItem = ItemToEdit}
            If ItemWindow.ShowDialog() = True Then
                'item changed - replace with new object
                Dim ParentGroup = ItemToEdit.Parent
                ParentGroup.Children.Remove(ItemToEdit)
                FilterItem.FixIndexes(ParentGroup)
                ' The insert relies on ItemToEdit.Index still holding the position the original
                ' occupied, so the replacement goes back into the same slot.
                ParentGroup.Children.Insert(ItemToEdit.Index, ItemWindow.ConfiguredFilterItem)
                FilterItem.FixIndexes(ParentGroup)
            End If
        Catch ex As Exception
            MessageBox.Show("Error loading/modifying filter condition: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub FilterTree_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        'IGNORE DOUBLE CLICKS ON THE SCROLLBAR (SCROLLCHROME) SO THEY DO NOT OPEN THE EDITOR
        If e.OriginalSource.GetType IsNot GetType(Microsoft.Windows.Themes.ScrollChrome) Then EditSelectedItem()
    End Sub

#End Region


End Class
