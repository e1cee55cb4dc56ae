Imports System.Text
Imports Prinovan.WindowsApi.ApiDefinitions

''' <summary>
''' A visible top-level window of this process, such as an Explorer property sheet it opened.
''' </summary>
Public Class NativeWindow

    Public Property Handle As IntPtr
    Public Property Title As String

    ''' <summary>
    ''' Lists this process's visible top-level windows, leaving out the handles given.
    ''' </summary>
    Public Shared Function GetProcessWindows(ByVal ParamArray ExcludedHandles As IntPtr()) As List(Of NativeWindow)
        Dim Windows As New List(Of NativeWindow)
        Dim ThisProcessId As Integer = Process.GetCurrentProcess().Id

        EnumWindows(Function(hWnd, lParam)
                        Dim WindowProcessId As Integer
                        GetWindowThreadProcessId(hWnd, WindowProcessId)
                        If WindowProcessId = ThisProcessId AndAlso IsWindowVisible(hWnd) AndAlso Not ExcludedHandles.Contains(hWnd) Then
                            Dim Text As New StringBuilder(GetWindowTextLength(hWnd) + 1)
                            GetWindowText(hWnd, Text, Text.Capacity)
                            Windows.Add(New NativeWindow With {.Handle = hWnd, .Title = Text.ToString()})
                        End If
                        Return True
                    End Function, IntPtr.Zero)

        Return Windows
    End Function

    ''' <summary>
    ''' Asks the window to close, as its close button does.
    ''' </summary>
    Public Sub Close()
        PostMessage(Handle, WM_CLOSE, IntPtr.Zero, IntPtr.Zero)
    End Sub

End Class
