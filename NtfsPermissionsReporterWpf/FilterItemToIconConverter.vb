Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media.Imaging
Imports Prinovan.NtfsPermissions

''' <summary>
''' Converter from item type to icon
''' </summary>
<ValueConversion(GetType(FilterItem), GetType(BitmapFrame))>
Public Class FilterItemToIconConverter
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
        ' The binding passes the whole FilterItem, not one of its properties. Nothing gives no
        ' image.
        If value Is Nothing Then Return Nothing
        ' A group shows the folder icon and a single filter shows the filter icon. A value
        ' that is not a FilterItem throws InvalidCastException.
        Return If(DirectCast(value, FilterItem).IsGroup, New BitmapImage(New Uri("\..\Images\folder_16.png", UriKind.Relative)), New BitmapImage(New Uri("\..\Images\filter_data_16.png", UriKind.Relative)))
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
        ' Returns Nothing, so an icon is never turned back into a filter item.
        Return Nothing
    End Function
End Class
