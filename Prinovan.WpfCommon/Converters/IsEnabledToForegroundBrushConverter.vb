' Maps a bound boolean to a foreground brush for WPF bindings: True gives the shared black brush
' and False gives the gray one. Only the forward direction is implemented, and ConvertBack returns
' Nothing.
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Controls

Namespace Converters

    ''' <summary>
    ''' Converts true to black and false to grey
    ''' </summary>
    <ValueConversion(GetType(Boolean), GetType(SolidColorBrush))> _
    Public Class IsEnabledToForegroundBrushConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            ' CBool turns Nothing into False, so an unset value shows gray, and a string such as
            ' "True" is parsed.
            If CBool(value) = True Then
                Return Brushes.Black
            Else
                Return Brushes.Gray
            End If
        End Function

        ''' <summary>
        ''' No mapping from a brush back to a boolean is attempted.
        ''' </summary>
        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class

End Namespace
