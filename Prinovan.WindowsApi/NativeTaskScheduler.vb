Imports System.Runtime.InteropServices

''' <summary>
''' Class used to interrogate the windows task scheduler so that scheduled tasks that
''' run under a specific user account can be identified
''' </summary>
Public Class NativeTaskScheduler

    Public Class ScheduledTask
        Public Property TaskName As String
        Public Property Account As String
    End Class

    ''' <summary>
    ''' These bit values combine, and each is tested with And against the value from GetFlags.
    ''' </summary>
    <Flags> _
    Public Enum TaskFlags As UInteger
        Interactive = &H1
        DeleteWhenDone = &H2
        Disabled = &H4
        StartOnlyIfIdle = &H10
        KillOnIdleEnd = &H20
        DontStartIfOnBatteries = &H40
        KillIfGoingOnBatteries = &H80
        RunOnlyIfDocked = &H100
        Hidden = &H200
        RunIfConnectedToInternet = &H400
        RestartOnIdleResume = &H800
        SystemRequired = &H1000
        RunOnlyIfLoggedOn = &H2000
    End Enum

    ''' <summary>
    ''' Given a user account, returns just those tasks that would run beneath
    ''' </summary>
    ''' <param name="UserAccount">The user account scheduled tasks must be running under ie NT AUTHORITY\SYSTEM</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetScheduledTasksRunningAsUser(UserAccount As String, Computer As String) As List(Of ScheduledTask)
        Return GetScheduledTasksRunningAsUser(UserAccount, Computer, False)
    End Function

    ''' <summary>
    ''' Given a user account, returns just those tasks that would run beneath
    ''' </summary>
    ''' <param name="UserAccount">The user account scheduled tasks must be running under ie NT AUTHORITY\SYSTEM</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetScheduledTasksRunningAsUser(UserAccount As String, Computer As String, ExcludeDisabled As Boolean) As List(Of ScheduledTask)

        ' Both variables refer to one COM object, so releasing TaskScheduler in the Finally
        ' releases it.
        Dim Scheduler As New ComDefinitions.V1TaskScheduler.CTaskScheduler()
        Dim TaskScheduler As ComDefinitions.V1TaskScheduler.ITaskScheduler = DirectCast(Scheduler, ComDefinitions.V1TaskScheduler.ITaskScheduler)

        Try

            'First retrieve the list of scheduled tasks
            Dim TaskEnumerator As ComDefinitions.V1TaskScheduler.IEnumWorkItems = Nothing
            ' Computer is a bare name, so "SERVER1" becomes "\\SERVER1".
            TaskScheduler.SetTargetComputer("\\" & Computer)
            TaskScheduler.[Enum](TaskEnumerator)

            Dim lpwszNames As IntPtr
            Dim ReturnedTasksCount As UInteger = 0
            Dim ReturnCode As Integer

            Dim Tasknames As List(Of String) = New List(Of String)

            'next enumerate through the tasks and build a task object for each
            ReturnCode = 0

            ' Each call requests up to 10 names. A non-negative code includes S_FALSE, which
            ' comes with a final short batch, so that batch is still read. The loop ends on a
            ' failure code or an empty batch.
            ReturnCode = TaskEnumerator.Next(10, lpwszNames, ReturnedTasksCount)
            While ((ReturnCode >= 0) AndAlso (ReturnedTasksCount > 0))

                ' A batch is read from its last slot down, so names within a batch are stored
                ' in reverse order. For example, slot 3 on 64-bit sits 24 bytes in. Each
                ' string and then the array are freed with CoTaskMem because the enumerator
                ' allocates them that way.
                While (ReturnedTasksCount > 0)
                    ReturnedTasksCount -= 1
                    Dim ComStr As IntPtr = Marshal.ReadIntPtr(lpwszNames, CInt(ReturnedTasksCount * IntPtr.Size))
                    Tasknames.Add(Marshal.PtrToStringUni(ComStr))
                    Marshal.FreeCoTaskMem(ComStr)
                End While

                'Free the returned array of names
                Marshal.FreeCoTaskMem(lpwszNames)

                ReturnCode = TaskEnumerator.Next(10, lpwszNames, ReturnedTasksCount)

            End While

            'Now for each task interrgoate further
            Dim ActiveTasks As List(Of ScheduledTask) = New List(Of ScheduledTask)

            For Each Taskname As String In Tasknames

                ' A task that cannot be activated or read is left out, and enumeration
                ' continues with the next one. Each activated task is released in the Finally.
                Dim ActiveITask As ComDefinitions.V1TaskScheduler.ITask = Nothing
                Try
                    ' The IID comes from the Guid attribute on the ITask definition.
                    Dim IID_ITask As Guid = Marshal.GenerateGuidForType(GetType(ComDefinitions.V1TaskScheduler.ITask))
                    TaskScheduler.Activate(Taskname, IID_ITask, ActiveITask)

                    'increased performance by including support to retrieve tasks that should run
                    If (ExcludeDisabled) Then
                        Dim flags As UInteger = 0
                        ActiveITask.GetFlags(flags)

                        If (flags And TaskFlags.Disabled) = TaskFlags.Disabled Then
                            Continue For
                        End If
                    End If

                    Dim Account As IntPtr
                    ActiveITask.GetAccountInformation(Account)
                    Dim AccountName As String = Marshal.PtrToStringUni(Account)
                    ' The string is copied before its memory is freed.
                    Marshal.FreeCoTaskMem(Account)

                    'a blank account is how the scheduler api represents system
                    If (String.IsNullOrEmpty(AccountName)) Then AccountName = "NT AUTHORITY\SYSTEM"

                    'Is this the account we want?
                    If (String.IsNullOrEmpty(UserAccount) OrElse String.Equals(AccountName, UserAccount, StringComparison.OrdinalIgnoreCase)) Then
                        ActiveTasks.Add(New ScheduledTask With {.TaskName = Taskname, .Account = AccountName})
                    End If

                Catch ex As Exception

                Finally
                    If ActiveITask IsNot Nothing Then Marshal.ReleaseComObject(ActiveITask)
                End Try
            Next

            Return ActiveTasks

        Finally

            'make sure the COM object is aways cleaned up
            Marshal.ReleaseComObject(TaskScheduler)
            TaskScheduler = Nothing
        End Try

    End Function

    Public Shared Function GetScheduledTasks(Computer As String, ExcludeDisabled As Boolean) As List(Of ScheduledTask)
        ' Passing Nothing as the account returns every task.
        Return GetScheduledTasksRunningAsUser(Nothing, Computer, ExcludeDisabled)
    End Function


    ''' <summary>
    ''' Modifies the specified task to run under the specified account
    ''' </summary>
    ''' <param name="TaskName">The scheduled task to modify </param>
    ''' <param name="UserAccount"></param>
    ''' <param name="Password"></param>
    ''' <remarks></remarks>
    Public Shared Sub UpdateScheduledTaskCredentials(TaskName As String, UserAccount As String, Password As String, Computer As String)

        Dim Scheduler As New ComDefinitions.V1TaskScheduler.CTaskScheduler()
        Dim TaskScheduler As ComDefinitions.V1TaskScheduler.ITaskScheduler = DirectCast(Scheduler, ComDefinitions.V1TaskScheduler.ITaskScheduler)

        Dim ActiveITask As ComDefinitions.V1TaskScheduler.ITask = Nothing

        Try

            TaskScheduler.SetTargetComputer("\\" & Computer)
            Dim IID_ITask As Guid = Marshal.GenerateGuidForType(GetType(ComDefinitions.V1TaskScheduler.ITask))
            TaskScheduler.Activate(TaskName, IID_ITask, ActiveITask)

            ' Clearing RunOnlyIfLoggedOn lets the task run with the stored password whether or
            ' not the user is logged on.
            Dim CurrentFlags As UInteger = 0
            ActiveITask.GetFlags(CurrentFlags)

            'clear the run only if logged on flag, leave all other flags alone
            ActiveITask.SetFlags(CurrentFlags And Not TaskFlags.RunOnlyIfLoggedOn)

            If (Password Is Nothing) Then
                ActiveITask.SetAccountInformation(UserAccount, Nothing)
            Else

                Dim ComStr As IntPtr
                ComStr = Marshal.StringToCoTaskMemUni(Password)
                ' The password is copied to unmanaged memory only for this call and freed
                ' straight after.
                ActiveITask.SetAccountInformation(UserAccount, ComStr)
                Marshal.FreeCoTaskMem(ComStr)

            End If

            ' Passing Nothing saves back to the file the task was loaded from. Without this
            ' call, the flag and account changes are lost.
            CType(ActiveITask, System.Runtime.InteropServices.ComTypes.IPersistFile).Save(Nothing, False)

        Finally

            'make sure the COM objects are aways cleaned up
            If ActiveITask IsNot Nothing Then Marshal.ReleaseComObject(ActiveITask)
            Marshal.ReleaseComObject(TaskScheduler)
            TaskScheduler = Nothing
        End Try

    End Sub

End Class
