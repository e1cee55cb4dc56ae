' Wraps the object picker window in a plain options object. ShowDialog copies each setting onto a
' new SelectObjectWindow, shows it, and then copies the window's SelectedAccounts back, so callers
' set properties first and read SelectedAccounts after the call. Each call builds a fresh window,
' and nothing set on an earlier one carries over.
Namespace Dialogs
Public Class SelectAdObjectDialog

#Region " Public Properties "

    Public Property AllowedTypes As List(Of DomainInfo.AdObjectType)

    Public Property Title As String = String.Empty

    Public Property SelectSingleAccount As Boolean = True

    Public Property DefaultDomain As String = String.Empty

    Public Property Username As String = String.Empty

    Public Property Password As String = String.Empty

    Public Property AllowDomainChange As Boolean = True

    ''' <summary>
    ''' This is filled only through its backing field in ShowDialog, so it stays Nothing until the
    ''' first call.
    ''' </summary>
    Public ReadOnly Property SelectedAccounts As List(Of PrincipalInfo)

    Public Property DefaultObjectTypeSelection As DomainInfo.AdObjectType

#End Region

#Region " Public Methods "

    Public Function ShowDialog() As Boolean
        Dim Window As New SelectObjectWindow
        With Window
            .AllowedTypes = Me.AllowedTypes
            .Title = Me.Title
            .DefaultType = Me.DefaultObjectTypeSelection
            ' Title goes to both the window caption and the label inside it.
            .TitleLbl.Text = Me.Title
            .SelectSingleAccount = Me.SelectSingleAccount
            .DefaultDomain = Me.DefaultDomain
            .AllowDomainChange = Me.AllowDomainChange
            .Username = Me.Username
            .Password = Me.Password
        End With
        Dim RetVal As Boolean = Window.ShowDialog
        ' This runs whatever the result is, so a cancelled dialog still replaces the previous
        ' selection.
        _SelectedAccounts = Window.SelectedAccounts
        Return RetVal
    End Function

#End Region

End Class
End Namespace
