Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media.Imaging

''' <summary>
''' Converter which selects between two icons based bon a boolean value
''' </summary>
<ValueConversion(GetType(Boolean), GetType(BitmapFrame))>
Public Class BooleanToIconConverter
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
        ' Nothing gives no image at all rather than the delete icon. The converters that pass
        ' Nothing straight to CBool treat it as False instead.
        If value Is Nothing Then Return Nothing

        ' A new BitmapImage is built on every call. True shows ok_16.png and False shows
        ' delete_16.png, both loaded through a relative Uri.
        Return If(CBool(value), New BitmapImage(New Uri("\..\Images\ok_16.png", UriKind.Relative)), New BitmapImage(New Uri("\..\Images\delete_16.png", UriKind.Relative)))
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
        ' Returns Nothing, so an image is never turned back into a Boolean.
        Return Nothing
    End Function

End Class
