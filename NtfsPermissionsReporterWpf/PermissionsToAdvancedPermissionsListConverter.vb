Imports System.Globalization
Imports System.Windows.Data
Imports Prinovan.NtfsPermissions

''' <summary>
''' Converts from a PermissionsTreeNode into a list of advanced permissions for binding into a list
''' </summary>
<ValueConversion(GetType(PermissionsTreeNode), GetType(List(Of PermissionsEditorItem)))>
Public Class PermissionsToAdvancedPermissionsListConverter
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
        ' This is an exact type check, so a subclass of PermissionsTreeNode also returns
        ' Nothing.
        If value Is Nothing OrElse value.GetType() IsNot GetType(PermissionsTreeNode) Then
            Return Nothing
        End If

        Dim Entry As PermissionsTreeNode = DirectCast(value, PermissionsTreeNode)
        ' Folder nodes and any other non-permission nodes give Nothing, so a bound list shows
        ' no entries for them.
        If Not Entry.IsPermissionsNode Then
            Return Nothing
        End If

        ' This runs only after the IsPermissionsNode check, so AllowOrDeny.Value is read only
        ' for permission entries.
        Return PermissionsReporter.GetAssignedAdvancedPermissions(Entry.Permissions, Entry.AllowOrDeny.Value)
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
        ' Returns Nothing, so an edited list is never written back to the node.
        Return Nothing
    End Function
End Class
