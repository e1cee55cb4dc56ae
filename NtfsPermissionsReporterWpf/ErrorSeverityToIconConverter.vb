Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media.Imaging
Imports Prinovan.NtfsPermissions

''' <summary>
''' Converters from error severity into an icon
''' </summary>
<ValueConversion(GetType(ErrorDetails.ErrorSeverity), GetType(BitmapFrame))>
Public Class ErrorSeverityToIconConverter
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

        ' The value must be a boxed ErrorSeverity. Only MinorError and Warning have icons.
        Select Case DirectCast(value, ErrorDetails.ErrorSeverity)
            Case ErrorDetails.ErrorSeverity.MinorError
                Return New BitmapImage(New Uri("\..\Images\hijack_16.png", UriKind.Relative))
            Case ErrorDetails.ErrorSeverity.Warning
                Return New BitmapImage(New Uri("\..\Images\close_16.png", UriKind.Relative))
            ' Any other severity gives no image rather than a fallback icon.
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
        ' Returns Nothing, so an icon is never turned back into a severity.
        Return Nothing
    End Function
End Class
