Public Class LogWriter

#Region " Public Events "

    ''' <summary>
    ''' Occurs whenever a debug event is logged.
    ''' </summary>
    ''' <param name="Message"></param>
    ''' <remarks></remarks>
    Public Shared Event DebugEventLogged(Message As String)

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Handlers run synchronously on the caller's thread. With no subscribers nothing happens.
    ''' </summary>
    Public Shared Sub LogEvent(Message As String)
        RaiseEvent DebugEventLogged(Message)
    End Sub

#End Region


End Class
