Imports System.Windows
Imports Prinovan.NtfsPermissions

Class Application

    ' application-level events, such as Startup, Exit, and DispatcherUnhandledException
    ' can be handled in this file.

    ''' <summary>
    ''' With arguments, the program runs a command line config file silently: StartupUri is
    ''' cleared so that MainWindow does not open, and the run's exit code ends the program. With
    ''' none, StartupUri opens MainWindow.
    ''' </summary>
    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        If e.Args.Length > 0 Then
            StartupUri = Nothing
            Shutdown(Core.RunCommandLine(e.Args))
        End If
    End Sub

    Private Sub Application_DispatcherUnhandledException(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        ' The error is logged before the branch, so silent runs, which show nothing, still record
        ' it.
        Log.WriteDebugEntry("CRITICAL ERROR: " & e.Exception.ToString)
        ' Silent mode ends with exit code 999 and no dialog. Otherwise e.Handled stays False, so
        ' WPF still treats the exception as unhandled after the message.
        If Core.Silent Then
            Current.Shutdown(999)
        Else
            MessageBox.Show("Unexpected critical error: " & e.Exception.ToString, "Critical Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    Friend ReadOnly Property Info As ApplicationServices.AssemblyInfo
        <DebuggerHidden()>
        Get
            Return New ApplicationServices.AssemblyInfo(Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property
End Class
