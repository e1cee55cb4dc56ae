Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Combobox display converter for allowing the 'Allowed/Denied' combo to be linked with and convert to a boolean value
''' </summary>
<ValueConversion(GetType(Boolean), GetType(String))>
Public Class BooleanToAllowOrDenyConverter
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
        ' CBool turns Nothing into False, so an unset value shows "Deny". A string "True" or a
        ' non-zero number shows "Allow", and a value CBool cannot convert throws
        ' InvalidCastException.
        Return If(CBool(value), "Allow", "Deny")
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
        ' Returns Nothing, so the chosen text is never turned back into a Boolean for the
        ' source.
        Return Nothing
    End Function

End Class
