Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media.Imaging
Imports Prinovan.NtfsPermissions

''' <summary>
''' Converter from principal type to icon
''' </summary>
<ValueConversion(GetType(SecurityPrincipalDetails.PrincipalType), GetType(BitmapFrame))>
Public Class PrincipalTypeToIconConverter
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
        ' The value must be a boxed PrincipalType. Each type listed here gets its own 16-pixel
        ' icon, built anew on every call.
        Select Case DirectCast(value, SecurityPrincipalDetails.PrincipalType)
            Case SecurityPrincipalDetails.PrincipalType.Computer
                Return New BitmapImage(New Uri("\..\Images\monitor_16.png", UriKind.Relative))
            Case SecurityPrincipalDetails.PrincipalType.Group
                Return New BitmapImage(New Uri("\..\Images\group_16.png", UriKind.Relative))
            Case SecurityPrincipalDetails.PrincipalType.Unknown
                Return New BitmapImage(New Uri("\..\Images\anonymous_help_16.png", UriKind.Relative))
            Case SecurityPrincipalDetails.PrincipalType.User
                Return New BitmapImage(New Uri("\..\Images\user_16.png", UriKind.Relative))
            Case SecurityPrincipalDetails.PrincipalType.Other
                Return New BitmapImage(New Uri("\..\Images\help_16.png", UriKind.Relative))
            ' Disabled computers and users get the "close" variant of their normal icon.
            Case SecurityPrincipalDetails.PrincipalType.DisabledComputer
                Return New BitmapImage(New Uri("\..\Images\monitor_close_16.png", UriKind.Relative))
            Case SecurityPrincipalDetails.PrincipalType.DisabledUser
                Return New BitmapImage(New Uri("\..\Images\user_close_16.png", UriKind.Relative))
            Case Else
                ' A principal type without a case shows no icon.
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
        ' Returns Nothing, so an icon is never turned back into a principal type.
        Return Nothing
    End Function
End Class
