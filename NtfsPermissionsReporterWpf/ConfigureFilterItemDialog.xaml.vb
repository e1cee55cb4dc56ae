Imports Prinovan.NtfsPermissions
Imports System.Windows

''' <summary>
''' Interaction logic for ConfigureFilterItemDialog.xaml
''' </summary>
Partial Public Class ConfigureFilterItemDialog

    ''' <summary>
    ''' The order of this list fixes the combo box indices, so edit mode can select a property by
    ''' its position in this list.
    ''' </summary>
    Private _TargetProperties As List(Of FilterTargetProperty) = FilterTargetProperty.GetAvailableTargetProperties
    ''' <summary>
    ''' Bound once as the operator box source, then cleared and refilled in place, so the binding
    ''' never needs resetting.
    ''' </summary>
    Private _Operators As New SortableObservableCollection(Of FilterPropertyOperator)

    'The filter item that will be configured in the window
    Public Property ConfiguredFilterItem As FilterItem

    'The item that the added item will follow
    Public Property PreviousItem As FilterItem

    'The value
    Private _Value As FilterValue

    ''' <summary>
    ''' A ConfiguredFilterItem set before the dialog is shown switches it to edit mode, and a
    ''' PreviousItem set beforehand shows the AND/OR choice.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Me.PreviousItem Is Nothing Then
            'Hide the previous operator panels
            Me.PreviousOperatorPanel.Visibility = Visibility.Collapsed
            Me.PreviousOperatorPanel2.Visibility = Visibility.Collapsed
        Else
            'Populate the previous item label.
            Me.PreviousItemLbl.Text = Me.PreviousItem.DisplayText
            If Me.PreviousItem.IsGroup Then
                ' A group also reports how many child items it holds.
                Me.PreviousItemLbl.Text &= "Group containing " & Me.PreviousItem.Children.Count & " items"
            End If
        End If

        Me.TargetPropertiesBox.ItemsSource = Me._TargetProperties
        Me.TargetOperatorBox.ItemsSource = Me._Operators

        'Check if we are editing an existing filter item rather than creating a new one
        If Me.ConfiguredFilterItem IsNot Nothing Then
            'Edit mode
            Me.TitleLbl.Text = "Edit Filter Condition"
            Me.Title = "Edit Filter Condition"
            ' Any failure while loading the item, such as a missing value or property, shows an
            ' error and closes the dialog with a False result.
            Try
                'Load the value
                Me._Value = Me.ConfiguredFilterItem.Value
                'Find a matching property
                For i = 0 To Me._TargetProperties.Count - 1
                    ' Matched by Type rather than by instance. With no match, nothing is selected
                    ' and the operator list stays empty.
                    If Me._TargetProperties(i).Type = Me.ConfiguredFilterItem.TargetProperty.Type Then
                        Me.TargetPropertiesBox.SelectedIndex = i
                        Exit For
                    End If
                Next
                ' Must run before the operator search below, since that search looks in the list
                ' this fills. It also clears the value box and disables the Edit button, so the
                ' value and button state are restored after it.
                Me.LoadOperatorsForSelectedProperty()
                'Find a matching operator
                For i = 0 To Me._Operators.Count - 1
                    ' Matched by Type, as with the property above.
                    If Me._Operators(i).Type = Me.ConfiguredFilterItem.PropertyOperator.Type Then
                        Me.TargetOperatorBox.SelectedIndex = i
                        Exit For
                    End If
                Next
                'Load the value.
                Me.ValueBox.Text = Me._Value.DisplayText
                Me.EditValueBtn.IsEnabled = True

            Catch ex As Exception
                MessageBox.Show("Error loading filter condition in to window: " & ex.Message, "Error Loading Filter Item", MessageBoxButton.OK, MessageBoxImage.Error)
                Me.DialogResult = False
            End Try
        End If
    End Sub

    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        Me.DialogResult = False
    End Sub

    Private Sub TargetPropertiesBox_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles TargetPropertiesBox.SelectionChanged
        ' Selection changes raised before the window has loaded are ignored.
        If Me.IsLoaded Then
            Me.LoadOperatorsForSelectedProperty()
        End If
    End Sub

    Private Sub LoadOperatorsForSelectedProperty()
        If Me.TargetPropertiesBox.SelectedItem IsNot Nothing Then
            'Get a list of operators for the selected property.
            Dim availOperators As List(Of FilterPropertyOperator) = DirectCast(Me.TargetPropertiesBox.SelectedItem, FilterTargetProperty).AllowedOperators
            Me._Operators.Clear()
            For i = 0 To availOperators.Count - 1
                Me._Operators.Add(availOperators.Item(i))
            Next
            Me.TargetOperatorBox.IsEnabled = True
            ' Changing the property drops the old value, which may not suit the new property.
            ' Editing a value is allowed again only once an operator is chosen.
            Me.EditValueBtn.IsEnabled = False
            Me.ValueBox.Clear()
        End If
    End Sub

    Private Sub TargetOperatorBox_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles TargetOperatorBox.SelectionChanged
        If Me.IsLoaded Then
            If Me.TargetOperatorBox.SelectedItem IsNot Nothing Then
                Me.EditValueBtn.IsEnabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Expects both a property and an operator to be selected, since both are cast to build the
    ''' prompt.
    ''' </summary>
    Private Sub EditValueBtn_Click(sender As Object, e As RoutedEventArgs) Handles EditValueBtn.Click
        Dim selectedDialog As Window = Nothing

        Dim selectedProperty As FilterTargetProperty = DirectCast(Me.TargetPropertiesBox.SelectedItem, FilterTargetProperty)
        'String to use as a prompt in the dialog
        Dim promptString As String = selectedProperty.DisplayText & " " & DirectCast(Me.TargetOperatorBox.SelectedItem, FilterPropertyOperator).DisplayText.ToLower & ": "

        ' Branches are tested in order and the first match wins, so the permission value types
        ' take precedence over the principal Type checks below.
        If selectedProperty.ExpectedValueType = FilterTargetProperty.TargetPropertyValueType.AdvancedPermissionType Then
            'Advanced permissions
            'Show the advanced permission dialog
            selectedDialog = New EnterAdvancedPermissionDialog
            DirectCast(selectedDialog, EnterAdvancedPermissionDialog).PromptLbl.Text = promptString

        ElseIf selectedProperty.ExpectedValueType = FilterTargetProperty.TargetPropertyValueType.SimplePermissionType Then
            'Simple permissions.
            'Show the simple permissions dialog
            selectedDialog = New EnterSimplePermissionsDialog
            DirectCast(selectedDialog, EnterSimplePermissionsDialog).PromptLbl.Text = promptString

        ElseIf selectedProperty.Type = FilterTargetProperty.TargetPropertyType.PrincipalName Then
            'Principal based property, the account of an ace
            selectedDialog = New EnterPrincipalDialog
            DirectCast(selectedDialog, EnterPrincipalDialog).PromptLbl.Text = promptString

        ElseIf selectedProperty.Type = FilterTargetProperty.TargetPropertyType.PrincipalType Then
            'Principal based property, account type
            selectedDialog = New EnterPrincipalTypeDialog
            DirectCast(selectedDialog, EnterPrincipalTypeDialog).PromptLbl.Text = promptString

        ElseIf selectedProperty.Type = FilterTargetProperty.TargetPropertyType.PrincipalSid Then
            'Principal based property, sid
            selectedDialog = New EnterPrincipalDialog
            DirectCast(selectedDialog, EnterPrincipalDialog).PromptLbl.Text = promptString
            ' The same principal dialog is reused, but it takes a SID instead.
            DirectCast(selectedDialog, EnterPrincipalDialog).IsSid = True

        ElseIf selectedProperty.ExpectedValueType = FilterTargetProperty.TargetPropertyValueType.BooleanType Then
            'Boolean
            'Show the boolean dialog
            selectedDialog = New EnterBooleanDialog
            DirectCast(selectedDialog, EnterBooleanDialog).PromptLbl.Text = promptString
            'Add specific wording for allow or deny
            If selectedProperty.Type = FilterTargetProperty.TargetPropertyType.AllowOrDeny Then
                DirectCast(selectedDialog, EnterBooleanDialog).TrueRadioLbl.Text = "Allow"
                DirectCast(selectedDialog, EnterBooleanDialog).FalseRadioLbl.Text = "Deny"
            End If

        ElseIf selectedProperty.ExpectedValueType = FilterTargetProperty.TargetPropertyValueType.StringType Then
            'String.
            'Show the string dialog
            selectedDialog = New EnterStringDialog
            DirectCast(selectedDialog, EnterStringDialog).PromptLbl.Text = promptString

        ElseIf selectedProperty.ExpectedValueType = FilterTargetProperty.TargetPropertyValueType.ApplyToType Then
            'Apply to
            'Show the apply to string dialog
            selectedDialog = New EnterApplyToDialog
            DirectCast(selectedDialog, EnterApplyToDialog).PromptLbl.Text = promptString

        ElseIf selectedProperty.ExpectedValueType = FilterTargetProperty.TargetPropertyValueType.GroupScopeType Then
            'Group scope
            selectedDialog = New EnterGroupScopeDialog
            DirectCast(selectedDialog, EnterGroupScopeDialog).PromptLbl.Text = promptString
        Else
            'Unrecognised target property type
            MessageBox.Show("Unrecognised target filter property type (" & selectedProperty.Type.ToString & ")", "Unexpected Target Property Type", MessageBoxButton.OK, MessageBoxImage.Error)
            ' No dialog is shown and the current value is kept.
            Exit Sub
        End If

        ' ShowDialog returns a nullable Boolean, and Nothing counts as False here. Each value
        ' dialog passes its FilterValue back through Tag. Cancelling keeps the previous value.
        If selectedDialog.ShowDialog Then
            'Dialog returned true
            'Get the value
            Me._Value = DirectCast(selectedDialog.Tag, FilterValue)
            'Set the user friendly value in the value box.
            Me.ValueBox.Text = Me._Value.DisplayText
        End If

    End Sub

    ''' <summary>
    ''' The value box text stands in for the value. It is cleared whenever the property changes, so
    ''' a value left over from another property cannot pass.
    ''' </summary>
    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
        'Check that we have a value
        If String.IsNullOrWhiteSpace(Me.ValueBox.Text) Then
            MessageBox.Show("Please select a target property, operator, and enter a value by using the Edit button", "No Value Entered", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If
        'Create a new filter item with the entered criteria
        Dim newFilterItem As New FilterItem
        newFilterItem.TargetProperty = DirectCast(Me.TargetPropertiesBox.SelectedItem, FilterTargetProperty)
        newFilterItem.Value = Me._Value
        newFilterItem.PropertyOperator = DirectCast(Me.TargetOperatorBox.SelectedItem, FilterPropertyOperator)
        ' With no previous item, OperatorToPrevious keeps its default.
        If Me.PreviousItem IsNot Nothing Then
            'Need to add the operator
            If Me.OperatorBox.SelectedIndex = 0 Then
                newFilterItem.OperatorToPrevious = FilterItem.FilterCombinationOperator.AndOperator
            Else
                newFilterItem.OperatorToPrevious = FilterItem.FilterCombinationOperator.OrOperator
            End If
        End If

        'Assign to ConfiguredFilterItem
        Me.ConfiguredFilterItem = newFilterItem

        ' Closes the dialog, and ShowDialog returns True.
        Me.DialogResult = True
    End Sub

End Class
