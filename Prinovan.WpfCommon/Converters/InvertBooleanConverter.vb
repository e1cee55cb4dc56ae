' Negates a bound boolean for WPF bindings in one direction only. Convert returns the opposite
' value, and ConvertBack returns Nothing instead of inverting the value back.
Imports System.Windows.Data

Namespace Converters
    ''' <summary>
    ''' Simple class to convert a boolean value to its inverse
    ''' </summary>
    <ValueConversion(GetType(Boolean), GetType(Boolean))> _
    Public Class InvertBooleanConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            ' CBool turns Nothing into False, so an unset value comes out True.
            Return Not CBool(value)
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class
End Namespace
