Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media.Imaging
Imports Prinovan.NtfsPermissions

''' <summary>
''' Converter from comparison change type to icon
''' </summary>
<ValueConversion(GetType(ComparisonResultItem.ChangeType), GetType(BitmapFrame))>
Public Class CompareTypeToIconConverter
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
        ' This guard keeps Nothing away from the DirectCast below, which needs a boxed
        ' ChangeType; a value of any other type throws InvalidCastException.
        If value Is Nothing Then Return Nothing

        ' Each listed change type has its own 16-pixel icon, and a new BitmapImage is built on
        ' every call.
        Select Case DirectCast(value, ComparisonResultItem.ChangeType)
            Case ComparisonResultItem.ChangeType.DeletedDirectory, ComparisonResultItem.ChangeType.RootDirectoryMissing
                Return New BitmapImage(New Uri("\..\Images\folder_close_16.png", UriKind.Relative))
            Case ComparisonResultItem.ChangeType.DeletedPermission
                Return New BitmapImage(New Uri("\..\Images\application_list_close_16.png", UriKind.Relative))
            Case ComparisonResultItem.ChangeType.NewDirectory
                Return New BitmapImage(New Uri("\..\Images\folder_add_16.png", UriKind.Relative))
            Case ComparisonResultItem.ChangeType.NewPermission
                Return New BitmapImage(New Uri("\..\Images\application_list_add_16.png", UriKind.Relative))
            Case ComparisonResultItem.ChangeType.NowInheriting
                Return New BitmapImage(New Uri("\..\Images\folder_unlock_16.png", UriKind.Relative))
            Case ComparisonResultItem.ChangeType.NoLongerInheriting
                Return New BitmapImage(New Uri("\..\Images\folder_lock_16.png", UriKind.Relative))
            Case ComparisonResultItem.ChangeType.OwnerChanged
                Return New BitmapImage(New Uri("\..\Images\user_config_16.png", UriKind.Relative))
            Case ComparisonResultItem.ChangeType.DirectoryNoChange
                Return New BitmapImage(New Uri("\..\Images\folder_ok_16.png", UriKind.Relative))
            ' A change type without a case here shows no icon. A value added to ChangeType
            ' therefore needs a case in this converter as well as a display text.
            Case Else
                Return Nothing
        End Select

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
        ' Returns Nothing, so an icon is never turned back into a change type.
        Return Nothing
    End Function

End Class
