' Stand-in for UpdateManager of the maker's update library (Prinovan.Updater). The maker's update
' server cannot be reached, so this never checks, downloads or installs anything: it tells the user.

''' <summary>
''' The program's update check and the proxy settings used to reach the update server.
''' </summary>
Public NotInheritable Class UpdateManager

    Private Const ServerUnavailable As String =
        "The update server of NTFS Permissions Reporter cannot be reached from this build, " &
        "so updates can't be checked for, downloaded or installed."

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Would let the user set the HTTP proxy used to reach the update server. There is no server to
    ''' reach, so there is nothing to set.
    ''' </summary>
    Public Shared Sub ShowProxySettingsDialog()
        MessageBox.Show(ServerUnavailable & " There are no proxy settings to configure.",
                        "HTTP Proxy", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' Checks for a newer version. A silent check (the one at launch) says nothing when it finds no
    ''' update; one the user asks for says that the server can't be reached.
    ''' </summary>
    Public Shared Sub CheckForUpdates(silent As Boolean)
        If Not silent Then
            MessageBox.Show(ServerUnavailable, "Check For Updates", MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

End Class
