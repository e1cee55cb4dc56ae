' Maps a bound boolean to a brush for link text: True gives blue and False gives gray. This
' matches the gray used by the plain foreground converter for disabled text. ConvertBack returns
' Nothing.
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Controls

Namespace Converters

    ''' <summary>
    ''' Converts true to Blue and false to grey
    ''' </summary>
    ''' <remarks>For use with coloring link text</remarks>
    <ValueConversion(GetType(Boolean), GetType(SolidColorBrush))> _
    Public Class IsEnabledToForegroundBrushLinkConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            ' CBool turns Nothing into False, so an unset value gives the gray brush.
            If CBool(value) = True Then
                Return Brushes.Blue
            Else
                Return Brushes.Gray
            End If
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class

End Namespace
