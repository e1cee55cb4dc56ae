' Turns a bound UiHelpers.ProcessingState into display text by passing it to
' GetFriendlyProcessingStateString. The shared helper keeps this text the same as the text
' produced elsewhere. Only the forward direction is implemented.
Imports System.Windows.Data
Imports Prinovan.WpfCommon.UiHelpers

Namespace Converters
    ''' <summary>
    ''' Converts a processing state to a string that is nice for presenting to a user
    ''' </summary>
    <ValueConversion(GetType(ProcessingState), GetType(String))> _
    Public Class ProcessingStateToStringConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Dim State As ProcessingState = DirectCast(value, ProcessingState)

            ' For example, FinishedWithError gives "Failed", while Pending falls to Case Else and
            ' gives its enum name, "Pending".
            Return GetFriendlyProcessingStateString(State)
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class
End Namespace
