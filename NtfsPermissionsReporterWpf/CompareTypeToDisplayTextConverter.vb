Imports System.Globalization
Imports System.Windows.Data
Imports Prinovan.NtfsPermissions

''' <summary>
''' Converter from comparison change type to a display string for the change type
''' </summary>
<ValueConversion(GetType(ComparisonResultItem.ChangeType), GetType(String))>
Public Class CompareTypeToDisplayTextConverter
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
        ' Nothing gives no text instead of reaching the cast below.
        If value Is Nothing Then Return Nothing

        ' The wording comes from ComparisonResultItem, not from this file. The text and the
        ' icon for a change type are therefore kept in two separate places.
        Return ComparisonResultItem.GetTypeDisplayText(DirectCast(value, ComparisonResultItem.ChangeType))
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
        ' Returns Nothing, so display text is never turned back into a change type.
        Return Nothing
    End Function

End Class
