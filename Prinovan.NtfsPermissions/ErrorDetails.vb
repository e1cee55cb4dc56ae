''' <summary>
''' One error or warning met while a report runs, handed to PermissionsReporter.ErrorCallback.
''' </summary>
<Serializable()>
Public Class ErrorDetails

    Public Enum ErrorSeverity
        MinorError
        Warning
    End Enum

    Public Property Time As String
    Public Property Message As String
    Public Property Severity As ErrorSeverity
    Public Property Path As String

    Public Sub New(Time As String, Message As String, Severity As ErrorSeverity, Path As String)
        Me.Time = Time
        Me.Message = Message
        Me.Severity = Severity
        Me.Path = Path
    End Sub

End Class
