Imports System.Globalization
Imports System.Windows.Data
Imports Prinovan.NtfsPermissions

''' <summary>
''' Converter from filter status value to string representation
''' </summary>
<ValueConversion(GetType(FilterItem.FilterMatchStatus), GetType(String))>
Public Class FilterStatusToStringConverter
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
        ' These cases mirror FilterStatusToBrushConverter, so a new status needs a case in
        ' both converters. The value must be a boxed FilterMatchStatus.
        Select Case DirectCast(value, FilterItem.FilterMatchStatus)
            Case FilterItem.FilterMatchStatus.CheckingFilter
                Return "Checking filter..."
            Case FilterItem.FilterMatchStatus.ChildMatchesFilter
                Return "A sub directory beneath this directory matches the current filter"
            Case FilterItem.FilterMatchStatus.DoesNotMatchFilter
                ' DoesNotMatchFilter is the only state described as possibly temporary: the entry may
                ' still go once all sub directories have been scanned.
                Return "This entry does not match the current filter and may be removed once all sub directories have been scanned"
            Case FilterItem.FilterMatchStatus.MatchesFilter
                Return "This entry matches the current filter"
            Case FilterItem.FilterMatchStatus.SiblingMatchesFilter
                Return "This entry does not match the current filter but another permissions entry on this directory does"
            Case FilterItem.FilterMatchStatus.ParentGroupMatchesFilter
                Return "This account is a member of a group that matches the current filter"
            Case Else
                ' An unmapped status shows no text, while the brush converter shows the same
                ' status in red.
                Return String.Empty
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
        ' Returns Nothing, so text is never turned back into a status.
        Return Nothing
    End Function
End Class
