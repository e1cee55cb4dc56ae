Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Prinovan.WindowsApi.ApiDefinitions

''' <summary>
''' Represents one Terminal Services session: its ID, its station name, and the account logged
''' on to it.
''' </summary>
Public Class NativeLogonSession

    ''' <summary>
    ''' The session ID for the user account currently logged on.
    ''' </summary>
    Public Property SessionId As Integer
    Public Property Username As String = String.Empty
    ''' <summary>
    ''' The name of the windows station the session is connected to.
    ''' </summary>
    Public Property WinStation As String = String.Empty

    ''' <summary>
    ''' Gets the username assoicated with the logon session ID
    ''' </summary>
    ''' <param name="SessionId">The session id to retrieve the username for.</param>
    ''' <returns>Returns the username assoicated for that session.</returns>
    Public Shared Function GetUsernameFromSessionId(ByVal SessionId As Integer) As String

        Dim NumBytes As Integer
        Dim pBytes As New IntPtr
        Dim pDomainBuffer As New IntPtr
        Try
            Dim strName As String = String.Empty
            Dim strDomain As String = String.Empty
            NumBytes = 0
            ' IntPtr.Zero is the current server handle, so the local machine is queried. Each
            ' buffer returned here is freed in the Finally block.
            If WTSQuerySessionInformation(IntPtr.Zero, SessionId, WTS_INFO_CLASS.WTSUserName, pBytes, NumBytes) Then
                If pBytes <> IntPtr.Zero AndAlso NumBytes > 0 Then
                    strName = Marshal.PtrToStringUni(pBytes)
                End If
            End If
            NumBytes = 0
            If WTSQuerySessionInformation(IntPtr.Zero, SessionId, WTS_INFO_CLASS.WTSDomainName, pDomainBuffer, NumBytes) Then
                If pDomainBuffer <> IntPtr.Zero AndAlso NumBytes > 0 Then
                    strDomain = Marshal.PtrToStringUni(pDomainBuffer)
                End If
            End If
            If String.IsNullOrEmpty(strDomain) Then Return strName
            Return strDomain & "\" & strName
        Catch ex As Exception
            ' Any failure above is wrapped. The message reads the last Win32 error as it
            ' stands at this point.
            Throw New ApplicationException("Error getting username and domain name from session ID " & SessionId & ". The last error reported was: " & New Win32Exception().Message)
        Finally
            If pBytes <> IntPtr.Zero Then WTSFreeMemory(pBytes)
            If pDomainBuffer <> IntPtr.Zero Then WTSFreeMemory(pDomainBuffer)
        End Try
    End Function

    ''' <summary>
    ''' Gets all of the current logon sessions.
    ''' </summary>
    ''' <param name="IncludeServicesSession">True to include the services session.</param>
    ''' <returns>Returns a collection of all current logon sessions on the system.</returns>
    Public Shared Function GetLogonSessions(ByVal IncludeServicesSession As Boolean) As List(Of NativeLogonSession)
        Dim Logonsessions As New List(Of NativeLogonSession)

        Dim dwCount As UInt32
        Dim pSessionInfo = IntPtr.Zero
        dwCount = 0
        ' WTSEnumerateSessions requires Reserved to be 0 and Version to be 1. The array it
        ' returns is released through pSessionBase.
        If WTSEnumerateSessions(IntPtr.Zero, 0, 1, pSessionInfo, dwCount) Then
            If dwCount > 0 Then
                ' pSessionInfo moves forward one record at a time, so the start address is
                ' kept for WTSFreeMemory.
                Dim pSessionBase As IntPtr = pSessionInfo
                Dim dataSize As Integer = Marshal.SizeOf(GetType(WTS_SESSION_INFO))
                Try
                    For i As Integer = 0 To dwCount - 1
                        Try
                            Dim si As WTS_SESSION_INFO = CType(Marshal.PtrToStructure(pSessionInfo, GetType(WTS_SESSION_INFO)), WTS_SESSION_INFO)
                            ' Skip the services session unless it was requested
                            If IncludeServicesSession = False AndAlso String.Compare(si.pWinStationName, "services", True) = 0 Then
                                Continue For
                            End If

                            Dim LogonSession As New NativeLogonSession
                            LogonSession.WinStation = si.pWinStationName
                            LogonSession.SessionId = si.SessionId
                            With LogonSession
                                ' A failure in this lookup throws out of the whole
                                ' enumeration, after the session array has been freed.
                                .Username = GetUsernameFromSessionId(si.SessionId)
                            End With
                            Logonsessions.Add(LogonSession)
                        Finally
                            ' Advancing in Finally keeps the pointer in step with i, even when
                            ' a record is skipped by Continue For or the username lookup
                            ' throws.
                            pSessionInfo = IntPtr.Add(pSessionInfo, dataSize)
                        End Try
                    Next
                Finally
                    WTSFreeMemory(pSessionBase)
                End Try
            End If
        Else
            Throw New Win32Exception()
        End If

        Return Logonsessions
    End Function

End Class
