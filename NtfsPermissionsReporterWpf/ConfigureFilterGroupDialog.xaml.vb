' Lets the user pick how a filter group joins the previous filter item, using And or Or. The
' caller sets FilterGroup and PreviousItem before showing the dialog. On load, the dialog fills
' its labels and operator choice from them. OK replaces FilterGroup with a newly built group; both
' buttons set DialogResult.
Imports System.Windows
Imports System.Windows.Media
Imports Prinovan.NtfsPermissions

''' <summary>
''' Interaction logic for ConfigureFilterGroupDialog.xaml
''' </summary>
Public Class ConfigureFilterGroupDialog

    ''' <summary>
    ''' FilterGroup
    ''' </summary>
    Public Property FilterGroup As FilterItem

    ''' <summary>
    ''' PreviousItem
    ''' </summary>
    Public Property PreviousItem As FilterItem

    ''' <summary>
    ''' Cancel button
    ''' </summary>
    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click

        ' Setting DialogResult closes the dialog with False, so FilterGroup is left as passed in.
        Me.DialogResult = False

    End Sub

    ''' <summary>
    ''' Window loaded
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        If FilterGroup IsNot Nothing Then
            Me.Title = "Edit Filter Item Group"
            TitleLbl.Text = "Edit Existing Filter Item Group"

            ' Operator list index 0 stands for And; any other operator selects index 1, Or.
            If FilterGroup.OperatorToPrevious = FilterItem.FilterCombinationOperator.AndOperator Then
                OperatorBox.SelectedIndex = 0
            Else
                OperatorBox.SelectedIndex = 1

            End If

        End If

        ' With nothing to combine with, the operator choice is disabled and greyed out.
        If PreviousItem Is Nothing Then
            PreviousItemLbl.Text = "[no previous item found]"
            OperatorBox.IsEnabled = False
            OperatorLbl.Foreground = Brushes.Gray

        Else
            PreviousItemLbl.Text = PreviousItem.DisplayText

            If PreviousItem.IsGroup Then
                PreviousItemLbl.Text &= "[GROUP]"
            End If

        End If

    End Sub

    ''' <summary>
    '''OK button
    ''' </summary>
    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click

        ' A new item is built even when editing, so the caller must read FilterGroup back
        ' afterwards.
        Dim NewGroup As New FilterItem

        NewGroup.IsGroup = True

        ' With no previous item, OperatorToPrevious keeps FilterItem's default.
        If PreviousItem IsNot Nothing Then
            If OperatorBox.SelectedIndex = 0 Then
                NewGroup.OperatorToPrevious = FilterItem.FilterCombinationOperator.AndOperator
            Else
                NewGroup.OperatorToPrevious = FilterItem.FilterCombinationOperator.OrOperator
            End If

        End If

        Me.FilterGroup = NewGroup

        Me.DialogResult = True

    End Sub

End Class
