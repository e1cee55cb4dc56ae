Imports System.Globalization
Imports System.Windows.Data
Imports Prinovan.NtfsPermissions

''' <summary>
''' Converter from a tree node to the number of its children not inheriting permissions, as a string
''' </summary>
<ValueConversion(GetType(PermissionsTreeNode), GetType(String))>
Public Class NumberOfChildrenInheritingConverter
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

        ' The value must be a PermissionsTreeNode. Nothing passes the cast and then fails on
        ' the IsPermissionsNode access.
        Dim NodeInfo As PermissionsTreeNode = DirectCast(value, PermissionsTreeNode)
        ' A permission entry has no child folders to count, so it shows "N/A".
        If NodeInfo.IsPermissionsNode Then
            Return "N/A"
        Else
            ' The count becomes plain text: for example 3 gives "3", and 0 gives "0" rather
            ' than a blank cell.
            Return CStr(NodeInfo.NumberOfChildrenNotInheriting)
        End If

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
        ' Returns Nothing, so the text is never turned back into a node.
        Return Nothing
    End Function
End Class
