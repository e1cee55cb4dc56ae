' Shows the domain picker and copies the chosen name back only when the window returns True.
Namespace Dialogs
Public Class SelectDomainDialog

#Region " Public Properties "

    Public Property SelectedDomainName As String

    Public Property IncludeLocalComputer As Boolean

#End Region

#Region " Public Methods "

    Public Function ShowDialog() As Boolean?
        Dim Window As New SelectDomainWindow
        Window.IncludeLocalComputer = Me.IncludeLocalComputer
        Dim RetVal As Nullable(Of Boolean)
        RetVal = Window.ShowDialog
        ' If RetVal is Nothing, the comparison yields Nothing, which If treats as False. A null
        ' result therefore returns False and leaves SelectedDomainName unchanged.
        If RetVal = True Then
            Me.SelectedDomainName = Window.SelectedDomainName
        Else
            Return False
        End If
        Return RetVal
    End Function

#End Region

End Class
End Namespace
