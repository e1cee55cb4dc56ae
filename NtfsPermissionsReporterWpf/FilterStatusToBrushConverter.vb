Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media
Imports Prinovan.NtfsPermissions

''' <summary>
''' Converter from filter status to brush
''' </summary>
<ValueConversion(GetType(FilterItem.FilterMatchStatus), GetType(Brush))>
Public Class FilterStatusToBrushConverter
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
        ' Brushes members are shared frozen instances, so no new brush is created per call.
        ' The value must be a boxed FilterMatchStatus.
        ' With the option "Do not colour permissions" on, every status shows in the black of a match.
        If Core.NoPermissionColours Then Return Brushes.Black
        Select Case DirectCast(value, FilterItem.FilterMatchStatus)
            Case FilterItem.FilterMatchStatus.CheckingFilter
                Return Brushes.Blue
            ' All three no-match states share dark grey: ChildMatchesFilter, DoesNotMatchFilter
            ' and SiblingMatchesFilter.
            Case FilterItem.FilterMatchStatus.ChildMatchesFilter
                Return Brushes.DarkGray
            Case FilterItem.FilterMatchStatus.DoesNotMatchFilter
                Return Brushes.DarkGray
            ' MatchesFilter and ParentGroupMatchesFilter both show in black.
            Case FilterItem.FilterMatchStatus.MatchesFilter
                Return Brushes.Black
            Case FilterItem.FilterMatchStatus.SiblingMatchesFilter
                Return Brushes.DarkGray
            Case FilterItem.FilterMatchStatus.ParentGroupMatchesFilter
                Return Brushes.Black
            Case Else
                ' A status without a case shows red, not Nothing, so an unmapped status stands
                ' out instead of taking the default colour.
                Return Brushes.Red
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
        ' Returns Nothing, so a brush is never turned back into a status.
        Return Nothing
    End Function
End Class
