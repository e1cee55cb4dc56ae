Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media.Imaging
Imports Prinovan.NtfsPermissions

''' <summary>
''' Converter from quick filter type to icon
''' </summary>
<ValueConversion(GetType(QuickFilterItem.QuickFilterType), GetType(BitmapFrame))>
Public Class QuickFilterItemToIconConverter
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
        ' This converter uses 32-pixel icons, unlike the 16-pixel icons in the other
        ' converters. The value must be a boxed QuickFilterType, and a new BitmapImage is
        ' built on every call.
        Select Case DirectCast(value, QuickFilterItem.QuickFilterType)
            Case QuickFilterItem.QuickFilterType.ExcludeInheritedPermissions
                Return New BitmapImage(New Uri("\..\Images\folder_unlock_32.png", UriKind.Relative))
            Case QuickFilterItem.QuickFilterType.ExcludeSpecifiedPrincipal
                Return New BitmapImage(New Uri("\..\Images\user_close_32.png", UriKind.Relative))
            Case QuickFilterItem.QuickFilterType.DirectoriesWithoutSpecifiedPermission
                Return New BitmapImage(New Uri("\..\Images\folder_cancel_32.png", UriKind.Relative))
            Case QuickFilterItem.QuickFilterType.SpecifiedPrincipalExplicitAllowed
                Return New BitmapImage(New Uri("\..\Images\user_ok_32.png", UriKind.Relative))
            Case QuickFilterItem.QuickFilterType.SpecifiedPrincipalExplicitDenied
                Return New BitmapImage(New Uri("\..\Images\user_delete_32.png", UriKind.Relative))
            Case QuickFilterItem.QuickFilterType.SpecifiedPrincipalIncludeGroupMembershipAllowed
                Return New BitmapImage(New Uri("\..\Images\group_ok_32.png", UriKind.Relative))
            Case QuickFilterItem.QuickFilterType.SpecifiedPrincipalIncludeGroupMembershipDenied
                Return New BitmapImage(New Uri("\..\Images\group_delete_32.png", UriKind.Relative))
            Case QuickFilterItem.QuickFilterType.UnknownPrincipal
                Return New BitmapImage(New Uri("\..\Images\anon_32.png", UriKind.Relative))
            ' These two use application_list icons rather than the folder icon used by
            ' ExcludeInheritedPermissions.
            Case QuickFilterItem.QuickFilterType.ExcludeWhenPermissionsMatchParent
                Return New BitmapImage(New Uri("\..\Images\application_list_unlock_32.png", UriKind.Relative))
            Case QuickFilterItem.QuickFilterType.DirectoryNotInheriting
                Return New BitmapImage(New Uri("\..\Images\application_list_close_32.png", UriKind.Relative))
            Case Else
                ' A quick filter type without a case shows no icon, so a new type needs a case
                ' here.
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
        ' Returns Nothing, so an icon is never turned back into a quick filter type.
        Return Nothing
    End Function
End Class
