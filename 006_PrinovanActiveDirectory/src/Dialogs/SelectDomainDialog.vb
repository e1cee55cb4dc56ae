Namespace Dialogs
Public Class SelectDomainDialog

#Region " Public Properties "

    Public Property SelectedDomainName As String

    Public Property IncludeLocalComputer As Boolean

#End Region

#Region " Public Methods "

    Public Function ShowDialog() As Boolean?
        Dim ViewModel As New SelectDomainWindow
        ViewModel.IncludeLocalComputer = Me.IncludeLocalComputer
        Dim RetVal As Nullable(Of Boolean)
        RetVal = ViewModel.ShowDialog
        ' Nothing compares as not True here. A closed window without a result therefore returns
        ' False, and SelectedDomainName keeps its previous value.
        If RetVal = True Then
            Me.SelectedDomainName = ViewModel.SelectedDomainName
        Else
            Return False
        End If
        Return RetVal
    End Function

#End Region

End Class
End Namespace
