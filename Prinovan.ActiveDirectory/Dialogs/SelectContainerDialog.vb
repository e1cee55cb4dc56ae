' Exposes the container picker through settable properties. ShowDialog passes the connection
' details and options to a new SelectContainerWindow, shows it, and copies both the single and the
' multiple selection back before returning the window's result unchanged.
Namespace Dialogs
Public Class SelectContainerDialog

#Region " Public Properties "

    Public Property AllowMultipleSelections As Boolean = False

    Public Property SelectedContainer As String

    Public Property DomainName As String

    Public Property Password As String

    Public Property Username As String

    Public Property DomainController As String

    Public Property Title As String

    Public Property SelectedContainers As List(Of String)

    Public Property DoNotEscapeAdsiChars As Boolean = False

#End Region

#Region " Public Methods "

    Public Function ShowDialog() As Boolean?
        Dim Window As New SelectContainerWindow
        With Window
            .Username = Me.Username
            .Password = Me.Password
            .DomainController = Me.DomainController
            .DomainName = Me.DomainName
            ' The caller's Title is shown as the window's Description, not as its caption.
            .Description = Me.Title
            .AllowMultipleSelection = AllowMultipleSelections
            .DoNotEscapeAdsiChars = Me.DoNotEscapeAdsiChars
        End With
        Dim RetVal As Boolean? = Window.ShowDialog
        ' Both results are copied even when the dialog was cancelled, so callers should check the
        ' return value before using them.
        Me.SelectedContainer = Window.SelectedContainer
        Me.SelectedContainers = Window.SelectedContainers
        Return RetVal
    End Function

#End Region

End Class
End Namespace
