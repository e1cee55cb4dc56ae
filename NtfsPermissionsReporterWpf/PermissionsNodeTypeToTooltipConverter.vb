Imports System.Globalization
Imports System.Windows.Data
Imports Prinovan.NtfsPermissions

''' <summary>
''' Converts from a PermissionsTreeNodeType to a tooltip
''' </summary>
<ValueConversion(GetType(PermissionsTreeNode.PermissionsTreeNodeType), GetType(String))>
Public Class PermissionsNodeTypeToTooltipConverter
    Implements IValueConverter

    ''' <summary>
    ''' Modifies the source data before passing it to the target for display in the UI.
    ''' </summary>
    ''' <returns>
    ''' The value to be passed to the target dependency property.
    ''' </returns>
    ''' <param name="culture">The culture to use in the converter.</param>
    ''' <param name="parameter">An optional parameter to be used in the converter logic.</param>
    ''' <param name="targetType">The type of the binding target property.</param>
    ''' <param name="value">The source data being passed to the target.</param>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The value must be a boxed PermissionsTreeNodeType; a value of another type throws
        ' InvalidCastException.
        Select Case DirectCast(value, PermissionsTreeNode.PermissionsTreeNodeType)
            ' DirectoryComplete and DirectoryNotInheriting set apart folders that inherit permissions from folders
            ' that do not.
            Case PermissionsTreeNode.PermissionsTreeNodeType.DirectoryComplete
                Return "Folder inherits permissions"
            Case PermissionsTreeNode.PermissionsTreeNodeType.DirectoryLoading
                Return "Loading..."
            Case PermissionsTreeNode.PermissionsTreeNodeType.Allow
                Return "Allow"
            Case PermissionsTreeNode.PermissionsTreeNodeType.Deny
                Return "Deny"
            Case PermissionsTreeNode.PermissionsTreeNodeType.DirectoryNotInheriting
                Return "Folder does not inherit permissions"
            Case PermissionsTreeNode.PermissionsTreeNodeType.Computer
                Return "Computer"
            Case PermissionsTreeNode.PermissionsTreeNodeType.Group
                Return "Group"
            Case PermissionsTreeNode.PermissionsTreeNodeType.Unknown
                Return "Unknown"
            Case PermissionsTreeNode.PermissionsTreeNodeType.User
                Return "User"
            Case PermissionsTreeNode.PermissionsTreeNodeType.Other
                Return "Other"
            Case PermissionsTreeNode.PermissionsTreeNodeType.DisabledComputer
                Return "Disabled Computer"
            Case PermissionsTreeNode.PermissionsTreeNodeType.DisabledUser
                Return "Disabled User"
        End Select

        ' Any node type without a case gets an empty tooltip rather than Nothing.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Modifies the target data before passing it to the source object. This method is called only in <see cref="F:System.Windows.Data.BindingMode.TwoWay"/> bindings.
    ''' </summary>
    ''' <returns>
    ''' The value to be passed to the source object.
    ''' </returns>
    ''' <param name="culture">The culture to use in the converter.</param>
    ''' <param name="parameter">An optional parameter to be used in the converter logic.</param>
    ''' <param name="targetType">The type to convert to.</param>
    ''' <param name="value">The target data being passed to the source.</param>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Returns Nothing, so a tooltip is never turned back into a node type.
        Return Nothing
    End Function
End Class
