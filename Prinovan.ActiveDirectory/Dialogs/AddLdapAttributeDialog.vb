' Puts a plain dialog object in front of SelectLdapAttributeWindow. It copies the connection
' details and the current attribute into a new window and shows it modally. It copies the chosen
' attribute back only when the result is True, where a Nothing result counts as not True, so
' cancelling leaves SelectedLdapAttribute unchanged.
Namespace Dialogs
Public Class AddLdapAttributeDialog
    Public Property Domain As String
    Public Property Username As String
    Public Property Password As String
    Public Property IsInEditMode As Boolean
    Public Property SelectedLdapAttribute As AdAttribute
    Public Property AttributeNameOnlyMode As Boolean

    Public Function ShowDialog() As Boolean?

        Dim Window As New SelectLdapAttributeWindow
        Window.SelectedLdapAttribute = Me.SelectedLdapAttribute
        Window.Domain = Me.Domain
        Window.Username = Me.Username
        Window.Password = Me.Password
        Window.AttributeNameOnlyMode = Me.AttributeNameOnlyMode
        Window.IsInEditMode = Me.IsInEditMode
        Dim Result = Window.ShowDialog
        If Result Then Me.SelectedLdapAttribute = Window.SelectedLdapAttribute
        Return Result
    End Function
End Class
End Namespace
