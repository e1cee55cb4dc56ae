Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.ServiceProcess

''' <summary>
''' Class used to discover, install and alter windows services
''' </summary>
Public Class NativeService
    Implements IComparable(Of NativeService)

    ''' <summary>
    ''' These values are passed straight to EnumServicesStatusEx as its state filter. All is
    ''' Active Or Stopped.
    ''' </summary>
    Public Enum ServiceStateToEnumerate As UInteger
        Active = &H1
        Stopped = &H2
        All = &H3
    End Enum

    ''' <summary>
    ''' These values equal the SCM's dwCurrentState codes, which are cast straight into this
    ''' enum when services are enumerated.
    ''' </summary>
    Public Enum ServiceState As UInteger
        Unknown = &H0
        Stopped = &H1
        StartPending = &H2
        StopPending = &H3
        Running = &H4
        ContinuePending = &H5
        PausePending = &H6
        Paused = &H7
    End Enum

    ''' <summary>
    ''' Automatic, Manual and Disabled equal the SCM start type codes. They are passed to
    ''' CreateService and compared with the dwStartType read back from a service.
    ''' </summary>
    Public Enum ServiceStartupType As UInteger
        Automatic = &H2
        Manual = &H3
        Disabled = &H4
        All = &H0
    End Enum

    ''' <summary>
    ''' The member name itself becomes the logon name. LocalSystem is used as is and the others
    ''' are prefixed, so NetworkService gives "NT Authority\NetworkService". Renaming a member
    ''' changes the account sent to the SCM.
    ''' </summary>
    Public Enum ServiceLogonAccount

        'These constants match the required formatting for setting as a service logon name
        LocalSystem = 1
        LocalService = 2
        NetworkService = 3
    End Enum

    Public ReadOnly Property Name As String = String.Empty          'Gets the name of the service
    Public ReadOnly Property DisplayName As String = String.Empty   'Gets the friendly display name of the service
    Public ReadOnly Property ProcessID As Integer = Nothing         'Gets the process id of the service
    Public ReadOnly Property State As ServiceState                  'Gets the current service state
    Public ReadOnly Property AccountName As String = String.Empty   'Gets the current service account name

    ''' <summary>
    ''' This leaves AccountName empty. Only the filtered GetServices overload fills it.
    ''' </summary>
    Public Sub New(ServiceName As String, FriendlyName As String, ID As Integer, CurrentState As ServiceState)
        Name = ServiceName
        DisplayName = FriendlyName
        ProcessID = ID
        State = CurrentState
    End Sub

    Public Sub New(ServiceName As String, FriendlyName As String, ID As Integer, CurrentState As ServiceState, Account As String)
        Name = ServiceName
        DisplayName = FriendlyName
        ProcessID = ID
        State = CurrentState
        AccountName = Account
    End Sub

    ''' <summary>
    ''' For example, "Example  -  Running".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.DisplayName & "  -  " & Me.State.ToString()
    End Function

    ''' <summary>
    ''' Compares the two instances of the NativeService
    ''' </summary>
    ''' <param name="other">The object to compare to</param>
    ''' <returns>Less than zero if this object is less than the other.
    ''' Zero if this is the same.
    ''' Greater than zero if this isgreater than other</returns>
    ''' <remarks></remarks>
    Public Function CompareTo(other As NativeService) As Integer Implements System.IComparable(Of NativeService).CompareTo
        ' This orders by display name using the default culture-sensitive, case-sensitive
        ' comparison, and it is what Services.Sort uses. other must not be Nothing.
        Return String.Compare(Me.DisplayName, other.DisplayName)
    End Function

    Public Shared Function GetServicesFromProcess(TargetProcess As Process) As List(Of NativeService)

        If (TargetProcess Is Nothing) Then Throw New ArgumentNullException("TargetProcess")

        ' Stopped services report process id 0. Rejecting 0 keeps the match to services that
        ' actually have a process.
        If (TargetProcess.Id = 0) Then Throw New ApplicationException("The process passed to GetServicesFromProcess does not have a valid process ID")

        Dim AllServices As List(Of NativeService) = New List(Of NativeService)

        ' Only active services on the local computer are searched. The result is empty when
        ' the process hosts none.
        For Each ServiceFound As NativeService In GetServices(ServiceStateToEnumerate.Active, String.Empty)
            If (ServiceFound.ProcessID = TargetProcess.Id) Then AllServices.Add(ServiceFound)
        Next

        Return AllServices
    End Function

    ''' <summary>
    ''' Uses the windows api to retrieve a list of all active services on the local machine that have
    ''' the specified state
    ''' </summary>
    ''' <param name="State">The state of the services to enumerate</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetServices(State As ServiceStateToEnumerate) As List(Of NativeService)
        ' An empty machine name targets the local SCM.
        Return GetServices(State, String.Empty)
    End Function

    ''' <summary>
    ''' Uses the windows api to retrieve a list of all active services on the local machine that have
    ''' the specified state
    ''' </summary>
    ''' <param name="State">The state of the services to enumerate</param>
    ''' <param name="MachineName">Name of the machine to enumerate the service on</param>
    ''' <param name="AccountName">If not empty, NativeService objects are only returned for services which have been
    ''' configured to run as the specified user</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetServices(State As ServiceStateToEnumerate, MachineName As String, AccountName As String) As List(Of NativeService)
        Return GetServices(State, MachineName, AccountName, False)
    End Function

    ''' <summary>
    ''' Uses the windows api to retrieve a list of all active services on the local machine that have
    ''' the specified state
    ''' </summary>
    ''' <param name="State">The state of the services to enumerate</param>
    ''' <param name="MachineName">Name of the machine to enumerate the service on</param>
    ''' <param name="AccountName">If not empty, NativeService objects are only returned for services which have been
    ''' configured to run as the specified user</param>
    ''' <param name="ExcludeDisabled">If true, services which have been configured to be start disabled are NOT returned</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetServices(State As ServiceStateToEnumerate, MachineName As String, AccountName As String, ExcludeDisabled As Boolean) As List(Of NativeService)

        Dim Services As List(Of NativeService) = New List(Of NativeService)
        ' The SCM handle is opened inside the loop only once and is reused for every service.
        ' When there are no services nothing is opened.
        Dim ScmHandle As IntPtr = IntPtr.Zero

        Try

            'Interrogate each service in turn and filter the list as specified by the user
            For Each Service As NativeService In GetServices(State, MachineName)

                'Ensure the SCM is connected to the correct computer
                If (ScmHandle = IntPtr.Zero) Then ScmHandle = GetServiceControlManagerHandle(MachineName, ApiDefinitions.SCM_ACCESS.SC_MANAGER_ENUMERATE_SERVICE)

                'Next get a handle to the target service
                Dim ServiceHandle As IntPtr = IntPtr.Zero

                Try

                    ' Failing to open any single service aborts the whole enumeration.
                    ' SERVICE_QUERY_CONFIG is the only right QueryServiceConfig needs.
                    ServiceHandle = ApiDefinitions.OpenService(ScmHandle, Service.Name, ApiDefinitions.SERVICE_ACCESS.SERVICE_QUERY_CONFIG)
                    If (ServiceHandle = IntPtr.Zero) Then
                        Throw New ApplicationException("Unable to access service " & Service.Name & " on computer " & MachineName & ". The last error reported was: " & New Win32Exception().Message)
                    End If

                    'Now get the additonal required info
                    Dim ServiceConfig As ApiDefinitions.QUERY_SERVICE_CONFIG = New ApiDefinitions.QUERY_SERVICE_CONFIG
                    Dim BytesneededForInfo As UInteger

                    ' This probe fails by design and only reports the size. The config is
                    ' followed by its strings in the same block, so Marshal.SizeOf of the
                    ' structure alone would be too small.
                    ApiDefinitions.QueryServiceConfig(ServiceHandle, Nothing, 0, BytesneededForInfo)
                    Dim ConfigPtr As IntPtr = Marshal.AllocHGlobal(CInt(BytesneededForInfo))

                    Try

                        ' PtrToStructure below must run before the Finally frees the buffer,
                        ' because the structure's string fields point into that buffer.
                        If (Not ApiDefinitions.QueryServiceConfig(ServiceHandle, ConfigPtr, BytesneededForInfo, BytesneededForInfo)) Then
                            Throw New ApplicationException("Unable to query service " & Service.Name & " on computer " & MachineName & ". The last error reported was: " & New Win32Exception().Message)
                        End If

                        'Now convert the memory ptr to a usable object
                        Marshal.PtrToStructure(ConfigPtr, ServiceConfig)

                    Finally

                        'Ensure the unmanaged buffer is freed
                        Marshal.FreeHGlobal(ConfigPtr)
                    End Try

                    ' Continue For inside the Try still runs the Finally, so the service
                    ' handle is closed for skipped services too.
                    If (ExcludeDisabled AndAlso ServiceConfig.dwStartType = ServiceStartupType.Disabled) Then Continue For

                    'Account name present, need to check whether to include in output
                    If (String.IsNullOrEmpty(AccountName) OrElse String.Compare(ServiceConfig.lpServiceStartName, AccountName, True) = 0) Then
                        ' The account match ignores case but is otherwise literal. Names are
                        ' not resolved, so two spellings of the same account do not match. An
                        ' empty AccountName keeps every service. Process id and state come
                        ' from the enumeration snapshot, not from this query.
                        Services.Add(New NativeService(Service.Name, Service.DisplayName, Service.ProcessID, Service.State, ServiceConfig.lpServiceStartName))
                    End If

                Finally

                    'Finally close the service handle
                    If (ServiceHandle <> IntPtr.Zero) Then ApiDefinitions.CloseServiceHandle(ServiceHandle)
                End Try
            Next

            Return Services

        Finally

            'Cleanup memory
            If (ScmHandle <> IntPtr.Zero) Then ApiDefinitions.CloseServiceHandle(ScmHandle)
        End Try
    End Function

    ''' <summary>
    ''' Uses the windows api to retrieve a list of all active services on the local machine that have
    ''' the specified state
    ''' </summary>
    ''' <param name="State">The state of the services to enumerate</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetServices(State As ServiceStateToEnumerate, MachineName As String) As List(Of NativeService)

        'Call enum services with null buffer to find out how much space is needed
        Dim BufferSizeInBytes As UInteger
        Dim ScmHandle As IntPtr = GetServiceControlManagerHandle(MachineName, ApiDefinitions.SCM_ACCESS.SC_MANAGER_ENUMERATE_SERVICE)

        ' This first call only probes the size. With a zero-length buffer it fails and writes
        ' the bytes needed into BufferSizeInBytes, so its return value is ignored. The resume
        ' handle is Nothing, so enumeration always starts from the first service. &H30 is &H10
        ' (SERVICE_WIN32_OWN_PROCESS, as used in CreateService) combined with &H20
        ' (SERVICE_WIN32_SHARE_PROCESS), so only Win32 services are listed.
        ApiDefinitions.EnumServicesStatusEx( _
            ScmHandle, _
            ApiDefinitions.SC_ENUM_TYPE.SC_ENUM_PROCESS_INFO, _
            &H30, _
            State,
            IntPtr.Zero, _
            0, _
            BufferSizeInBytes, _
            Nothing, _
            Nothing, _
            Nothing)

        'Get the data with the right byte buffer size
        Dim NativeServicesBuffer As IntPtr = Marshal.AllocHGlobal(CInt(BufferSizeInBytes))

        Dim Services As List(Of NativeService) = New List(Of NativeService)
        Dim ReturnedNumberOfServices As UInteger
        ' Addresses are kept as Int64 so the stepping works with both 32-bit and 64-bit
        ' pointers.
        Dim NextServiceAddress As Int64
        Dim ServiceStatusSize As Integer
        Dim MoreDataRemaining As Boolean
        Dim ServiceInfo As ApiDefinitions.ENUM_SERVICE_STATUS_PROCESS

        Try
            Dim MoreDataRequired As UInteger
            ReturnedNumberOfServices = 0
            MoreDataRemaining = False

            ' The buffer begins with ReturnedNumberOfServices fixed-size entries. The name
            ' strings they point to lie further on in the same buffer, which is why the stride
            ' below is the entry size and not the buffer size.
            If Not ApiDefinitions.EnumServicesStatusEx( _
                ScmHandle, _
                ApiDefinitions.SC_ENUM_TYPE.SC_ENUM_PROCESS_INFO, _
                &H30, _
                State, _
                NativeServicesBuffer, _
                BufferSizeInBytes, _
                MoreDataRequired, _
                ReturnedNumberOfServices, _
                Nothing, _
                Nothing) Then Throw New Win32Exception


            'Set the value of the next entry to the address of the start of the array
            NextServiceAddress = NativeServicesBuffer.ToInt64()

            'Calc the size of the structure that holds active service data
            ServiceStatusSize = Marshal.SizeOf(GetType(ApiDefinitions.ENUM_SERVICE_STATUS_PROCESS))

            ' Entry i is read at the buffer start plus i * ServiceStatusSize. For example,
            ' with a 56-byte entry the third one starts 112 bytes in. When no services are
            ' returned the loop is skipped and the list is empty.
            For i As Integer = 0 To CInt(ReturnedNumberOfServices) - 1

                'Get the next data packet from the list
                ServiceInfo = CType(Marshal.PtrToStructure(New IntPtr(NextServiceAddress), GetType(ApiDefinitions.ENUM_SERVICE_STATUS_PROCESS)), ApiDefinitions.ENUM_SERVICE_STATUS_PROCESS)

                'add to the list
                Services.Add(New NativeService( _
                            ServiceInfo.lpServiceName, _
                            ServiceInfo.lpDisplayName, _
                            CInt(ServiceInfo.ServiceStatusProcess.dwProcessId), _
                            CType(ServiceInfo.ServiceStatusProcess.dwCurrentState, ServiceState)))

                'increment the pointer
                NextServiceAddress += ServiceStatusSize

            Next

        Finally

            'Ensure the unmanaged memory space is freed
            If (NativeServicesBuffer <> IntPtr.Zero) Then Marshal.FreeHGlobal(NativeServicesBuffer)

            'close the handle to the service manager
            If (ScmHandle <> IntPtr.Zero) Then ApiDefinitions.CloseServiceHandle(ScmHandle)
        End Try

        'Finally sort the services alphabetically and return
        Services.Sort()
        Return Services

    End Function

    ''' <summary>
    ''' Updates a service to run using the new credentials
    ''' </summary>
    ''' <param name="ServiceName">The service to update</param>
    ''' <param name="NewUsername">The username for the account to run under</param>
    ''' <param name="NewPassword">The password for the account</param>
    ''' <param name="RestartService">True to have the service stopped and restarted to pick up the changes</param>
    ''' <param name="GrantLogonAsServiceRight">True to automatically grant the user the right to logon as service</param>
    ''' <param name="MachineName">Option name of the computer</param>
    ''' <remarks></remarks>
    Public Shared Sub SetServiceCredentials(ServiceName As String, NewUsername As String, NewPassword As String, RestartService As Boolean, GrantLogonAsServiceRight As Boolean, MachineName As String)
        Dim ScmHandle As IntPtr = IntPtr.Zero
        Dim ServiceHandle As IntPtr = IntPtr.Zero

        ' The right is granted before the service is touched, so a failure here leaves the
        ' service configuration unchanged.
        If (GrantLogonAsServiceRight) Then
            Try
                NativeSecurity.AddUserLogonRight(NewUsername, "SeServiceLogonRight", MachineName)
            Catch ex As Exception
                Throw New ApplicationException("Error granting user Logon As A Service right: " & ex.Message)
            End Try
        End If

        Try
            ' Enumerate access on the SCM handle is enough here. The rights needed for the
            ' change are requested when the service itself is opened.
            ScmHandle = GetServiceControlManagerHandle(MachineName, ApiDefinitions.SCM_ACCESS.SC_MANAGER_ENUMERATE_SERVICE)

            'Get a service handle for the target service
            ServiceHandle = ApiDefinitions.OpenService(ScmHandle, ServiceName, ApiDefinitions.SERVICE_ACCESS.SERVICE_ALL_ACCESS)
            If (ServiceHandle = IntPtr.Zero) Then Throw New ApplicationException("Unable to access service " & ServiceName & ". The last error reported was: " & New Win32Exception().Message)

            ' SERVICE_NO_CHANGE and Nothing keep the type, start type, error control, binary
            ' path, group, tag, dependencies and display name as they are. Only the logon
            ' account and password are written.
            If Not ApiDefinitions.ChangeServiceConfig( _
                ServiceHandle, _
                ApiDefinitions.SERVICE_NO_CHANGE, _
                ApiDefinitions.SERVICE_NO_CHANGE, _
                ApiDefinitions.SERVICE_NO_CHANGE, _
                Nothing, _
                Nothing, _
                Nothing, _
                Nothing, _
                NewUsername, _
                NewPassword, _
                Nothing) Then
                Throw New ApplicationException("Unable to update credentials used to run service " & ServiceName & ". The last error reported was: " & New Win32Exception().Message)
            End If

            'Service credentials successfully updated - do we need to restart?
            If (RestartService) Then

                Try
                    ' Only a running service is restarted. A stopped one keeps its state and
                    ' uses the new account the next time it starts.
                    If GetServiceState(ServiceHandle) = ApiDefinitions.SERVICE_STATES.SERVICE_RUNNING Then
                        RestartServiceAndDependentServices(ServiceName, MachineName)
                    End If

                Catch ex As Exception
                    ' The credential change is not rolled back, so this message tells the
                    ' caller the account has already been switched.
                    Throw New ApplicationException("Service credentials have been updated, but the following error was encountered whilst attempting to restart the service: " & ex.Message)
                End Try

            End If

        Finally

            'close open handles
            If ServiceHandle <> IntPtr.Zero Then ApiDefinitions.CloseServiceHandle(ServiceHandle)
            If ScmHandle <> IntPtr.Zero Then ApiDefinitions.CloseServiceHandle(ScmHandle)

        End Try

    End Sub

    ''' <summary>
    ''' Stops the target service (and any dependent services that are running) before restarting them
    ''' </summary>
    ''' <param name="ServiceName">The service to restart</param>
    ''' <param name="MachineName">The machine name to resolve the service against</param>
    ''' <remarks></remarks>
    Private Shared Sub RestartServiceAndDependentServices(ServiceName As String, MachineName As String)

        ' ServiceController needs a machine name, so an empty one is replaced by the local
        ' computer name.
        If (String.IsNullOrEmpty(MachineName)) Then MachineName = Environment.MachineName

        Using WindowsService As ServiceController = New ServiceController(ServiceName, MachineName)

            ' Refresh discards any cached status so the Running test sees the current state.
            WindowsService.Refresh()

            If WindowsService.Status = ServiceControllerStatus.Running Then

                Dim ServicestoRestart As Queue(Of String) = New Queue(Of String)

                'create the list of services - the target service is queued first, followed by
                'its running dependent services
                GetDependentServices(ServiceName, MachineName, ServicestoRestart)

                'now stop the target service
                Try
                    ' ServiceController.Stop stops the running dependent services first, so
                    ' only the target is stopped explicitly here. The queue built above is
                    ' what brings those dependents back.
                    WindowsService.Stop()
                    WindowsService.Refresh()
                    ' This waits up to 60 seconds. A timeout throws, is reported as a stop
                    ' failure, and nothing is restarted.
                    WindowsService.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(60))

                Catch ex As Exception
                    Throw New ApplicationException("Failed to stop service " & ServiceName & " due to the following error: " & ex.Message)

                End Try

                'Now restart all the services in the order they were queued, so each service
                'is started before the services that depend on it
                Do
                    ' Do...Loop runs once before testing Count, so the queue must hold at
                    ' least the target. Dequeue on an empty queue throws
                    ' InvalidOperationException. The first service that fails to start ends
                    ' the loop and leaves the rest of the queue stopped.
                    Using DependentService As ServiceController = New ServiceController(ServicestoRestart.Dequeue(), MachineName)

                        Try
                            DependentService.Start()
                            WindowsService.Refresh()
                            ' Each service gets its own 60-second wait before the next one is
                            ' started.
                            DependentService.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(60))
                        Catch ex As Exception

                            'Check the inner exception for a friendlier message
                            If Not ex.InnerException Is Nothing Then
                                ' ServiceController.Start wraps the Win32 failure in an
                                ' InvalidOperationException, so the inner exception carries
                                ' the SCM's own message.
                                Throw New ApplicationException("Successfully stopped service " & ServiceName & " but failed to restart due to the following error: " & ex.InnerException.Message)
                            Else
                                Throw New ApplicationException("Successfully stopped service " & ServiceName & " but failed to restart due to the following error: " & ex.Message)
                            End If
                        End Try

                    End Using

                Loop While ServicestoRestart.Count <> 0

            End If

        End Using

    End Sub

    ''' <summary>
    ''' Given a service name, recursively returns the names of all running services that depend on that service
    ''' </summary>
    ''' <param name="ServiceName">The initial service to find dependent services for</param>
    ''' <param name="MachineName">The machine to resolve the service against</param>
    ''' <param name="CurrentList">As the recursive call nests, the list of parent services is generated</param>
    ''' <remarks></remarks>
    Private Shared Sub GetDependentServices(ServiceName As String, MachineName As String, CurrentList As Queue(Of String))

        'If the service has already been added, not need to continue with this code path
        If CurrentList.Contains(ServiceName) Then Return

        ' Only running services are queued or descended into, so dependents of a service that
        ' is not running are never restarted.
        Using WindowsService As ServiceController = New ServiceController(ServiceName, MachineName)

            If WindowsService.Status = ServiceControllerStatus.Running Then

                ' Enqueuing before recursing puts each service ahead of everything found
                ' beneath it. The Contains check above stops a service that depends on several
                ' queued services from being queued twice, and it ends recursion on cycles.
                CurrentList.Enqueue(ServiceName)

                ' DependentServices lists indirect dependents too, in stopping order, so it is
                ' walked in reverse to queue each dependency before its dependents.
                For Each DependantService As ServiceController In WindowsService.DependentServices.Reverse()
                    'NB: This is recursive, and calls GetDependentServices again to find any services that are dependent upon
                    'the current service and add them into the Queue before this line is executed again
                    GetDependentServices(DependantService.ServiceName, MachineName, CurrentList)
                Next
            End If

        End Using
    End Sub


    ''' <summary>
    ''' Gets the current state for the service associated to the specified handle
    ''' </summary>
    ''' <param name="ServiceHandle">The handle as returned by openservice</param>
    ''' <returns>The current server state</returns>
    ''' <remarks></remarks>
    Private Shared Function GetServiceState(ServiceHandle As IntPtr) As ApiDefinitions.SERVICE_STATES

        ' SC_STATUS_PROCESS_INFO yields a fixed-size structure, but the size is still probed
        ' with an empty buffer first.
        Dim ProcessBufferSize As UInteger

        'call the first time to get the size of the buffer
        ApiDefinitions.QueryServiceStatusEx(ServiceHandle, _
                        ApiDefinitions.SC_STATUS_TYPE.SC_STATUS_PROCESS_INFO, _
                        Nothing, _
                        0, _
                        ProcessBufferSize)

        'Now allocate the buffer
        Dim ServiceStatusBufferPtr As IntPtr = Marshal.AllocHGlobal(CInt(ProcessBufferSize))
        Dim BytesNeeded As UInteger = 0
        If Not ApiDefinitions.QueryServiceStatusEx(ServiceHandle, _
             ApiDefinitions.SC_STATUS_TYPE.SC_STATUS_PROCESS_INFO, _
             ServiceStatusBufferPtr,
             ProcessBufferSize, _
             BytesNeeded) Then
            Dim QueryError As String = New Win32Exception().Message
            Marshal.FreeHGlobal(ServiceStatusBufferPtr)
            Throw New ApplicationException("Unable to query status of service. The last error reported was: " & QueryError)
        End If

        ' The structure has to be copied out before the buffer is freed below.
        Dim ServiceStatusInfo As ApiDefinitions.SERVICE_STATUS_PROCESS =
            DirectCast(Marshal.PtrToStructure(ServiceStatusBufferPtr, GetType(ApiDefinitions.SERVICE_STATUS_PROCESS)), ApiDefinitions.SERVICE_STATUS_PROCESS)

        'Cleanup the unmanaged buffer
        If (ServiceStatusBufferPtr <> IntPtr.Zero) Then Marshal.FreeHGlobal(ServiceStatusBufferPtr)

        'return the state of the service
        Return ServiceStatusInfo.dwCurrentState

    End Function

    ''' <summary>
    ''' Marks the specified service for deletion using the local service control manager
    ''' </summary>
    ''' <param name="ServiceName"> The service to be deleted</param>
    ''' <remarks>Attempting to acquire the required permissions to delete a service typically requires the calling context
    ''' to specifically impersonate a user or run as administrator. This also includes running the application from an elevated
    ''' prompt when UAC is enabled</remarks>
    Public Shared Sub DeleteService(ServiceName As String)
        DeleteService(ServiceName, String.Empty)
    End Sub

    ''' <summary>
    ''' Marks the specified service for deletion using the local service control manager
    ''' </summary>
    ''' <param name="ServiceName"> The service to be deleted</param>
    ''' <param name="MachineName"> MachineName of the computer to delete the service from</param>
    ''' <remarks>Attempting to acquire the required permissions to delete a service typically requires the calling context
    ''' to specifically impersonate a user or run as administrator. This also includes running the application from an elevated
    ''' prompt when UAC is enabled</remarks>
    Public Shared Sub DeleteService(ServiceName As String, MachineName As String)

        Dim ScmHandle As IntPtr = IntPtr.Zero
        Dim ServiceHandle As IntPtr = IntPtr.Zero

        Try
            ' The DELETE right is requested on the service handle itself. DeleteService only
            ' marks the service, and it is removed once it is stopped and every handle to it
            ' is closed. That is why the handles are closed in the Finally.
            ScmHandle = GetServiceControlManagerHandle(MachineName, ApiDefinitions.SCM_ACCESS.SC_MANAGER_ENUMERATE_SERVICE)

            'Get a service handle for the target service
            ServiceHandle = ApiDefinitions.OpenService(ScmHandle, ServiceName, ApiDefinitions.SERVICE_ACCESS.DELETE)
            If (ServiceHandle = IntPtr.Zero) Then Throw New ApplicationException("Unable to access service " & ServiceName & ". The last error reported was: " & New Win32Exception().Message)

            'now delete the required service
            If (Not ApiDefinitions.DeleteService(ServiceHandle)) Then Throw New ApplicationException("Unable to delete service " & ServiceName & ". The last error reported was: " & New Win32Exception().Message)

        Finally
            If (ServiceHandle <> IntPtr.Zero) Then ApiDefinitions.CloseServiceHandle(ServiceHandle)
            If (ScmHandle <> IntPtr.Zero) Then ApiDefinitions.CloseServiceHandle(ScmHandle)
        End Try

    End Sub

    Public Shared Sub InstallAndStartService(MachineName As String, ExecutablePath As String, ServiceName As String, Displayname As String, StartType As ServiceStartupType, LogonAccount As ServiceLogonAccount)

        'Service logon account needs to be in the format NT Authority\<account name>
        Dim ServiceAccount As String = LogonAccount.ToString()

        ' LocalSystem is passed without a prefix, while LocalService becomes "NT
        ' Authority\LocalService". Built-in accounts are installed with an empty password.
        If (LogonAccount <> ServiceLogonAccount.LocalSystem) Then
            ServiceAccount = "NT Authority\" & ServiceAccount
        End If

        InstallAndStartService(MachineName, ExecutablePath, ServiceName, Displayname, StartType, ServiceAccount, String.Empty)

    End Sub

    Public Shared Sub InstallAndStartService(MachineName As String, ExecutablePath As String, ServiceName As String, Displayname As String, StartType As ServiceStartupType, LogonUsername As String, LogonPassword As String)

        Dim ServiceHandle As IntPtr = IntPtr.Zero

        Try
            ServiceHandle = CreateService(MachineName, ExecutablePath, ServiceName, Displayname, StartType, LogonUsername, LogonPassword)
            If (ServiceHandle = IntPtr.Zero) Then Throw New ApplicationException("Unable to create service " & ServiceName & ". The last error reported was: " & New Win32Exception().Message)

            'Finally we need to start the service
            If Not ApiDefinitions.StartService(ServiceHandle, 0, IntPtr.Zero) Then Throw New ApplicationException("Service " & ServiceName & " has been created but was unable to start. The last error reported was: " & New Win32Exception().Message)

        Finally
            If (ServiceHandle <> IntPtr.Zero) Then ApiDefinitions.CloseServiceHandle(ServiceHandle)
        End Try
    End Sub

    Public Shared Sub InstallService(MachineName As String, ExecutablePath As String, ServiceName As String, DisplayName As String, StartType As ServiceStartupType, LogonAccount As ServiceLogonAccount)

        'Service logon account needs to be in the format NT Authority\<account name>
        Dim ServiceAccount As String = LogonAccount.ToString()

        If (LogonAccount <> ServiceLogonAccount.LocalSystem) Then
            ServiceAccount = "NT Authority\" & ServiceAccount
        End If

        InstallService(MachineName, ExecutablePath, ServiceName, DisplayName, StartType, ServiceAccount, String.Empty)

    End Sub

    ''' <summary>
    ''' This installs without starting, and the handle is closed straight away.
    ''' </summary>
    Public Shared Sub InstallService(MachineName As String, ExecutablePath As String, ServiceName As String, DisplayName As String, StartType As ServiceStartupType, LogonUsername As String, LogonPassword As String)
        Dim ServiceHandle As IntPtr = IntPtr.Zero
        ServiceHandle = CreateService(MachineName, ExecutablePath, ServiceName, DisplayName, StartType, LogonUsername, LogonPassword)

        If (ServiceHandle = IntPtr.Zero) Then Throw New ApplicationException("Unable to create service. The last error reported was: " & New Win32Exception().Message)
        ApiDefinitions.CloseServiceHandle(ServiceHandle)
    End Sub

    ''' <summary>
    ''' The path is wrapped in quotes so a path containing spaces is read as one executable. For
    ''' example, C:\Program Files\App\svc.exe becomes "C:\Program Files\App\svc.exe". Arguments
    ''' after the path would end up inside the quotes, so ExecutablePath must name only the
    ''' executable and must not be Nothing.
    ''' </summary>
    Private Shared Function CreateService(MachineName As String, ExecutablePath As String, ServiceName As String, ByVal DisplayName As String, StartType As ServiceStartupType, LogonUsername As String, LogonPassword As String) As IntPtr

        'Add quotes to the executable path if necessary to keep
        'the SCM Create() method happy.

        If (Not ExecutablePath.StartsWith("""")) Then ExecutablePath = """" & ExecutablePath

        If (Not ExecutablePath.EndsWith("""")) Then ExecutablePath = ExecutablePath & """"

        'Now create the service

        Dim ScmHandle As IntPtr = IntPtr.Zero
        Dim ServiceHandle As IntPtr = IntPtr.Zero

        Try

            ScmHandle = GetServiceControlManagerHandle(MachineName, 2) 'SC_MANAGER_CREATE_SERVICE

            'Finally install the required service
            ServiceHandle = ApiDefinitions.CreateService(ScmHandle,
                                                         ServiceName,
                                                         DisplayName,
                                                         ApiDefinitions.SERVICE_ACCESS.SERVICE_ALL_ACCESS,
                                                         &H10, '(SERVICE_WIN32_OWN_PROCESS)
                                                         StartType,
                                                         &H1, '(NORMALERROR)
                                                         ExecutablePath,
                                                         Nothing,
                                                         Nothing,
                                                         Nothing,
                                                         LogonUsername,
                                                         LogonPassword)

            ' The caller owns the returned handle and must close it. It is Zero when creation
            ' fails. Closing the SCM handle below does not invalidate it.
            Return ServiceHandle

        Finally

            If (ScmHandle <> IntPtr.Zero) Then ApiDefinitions.CloseServiceHandle(ScmHandle)
        End Try

    End Function


    ''' <summary>
    ''' Returns a handle to the service control manager for the specified machine
    ''' </summary>
    ''' <param name="MachineName"></param>
    ''' <returns></returns>
    ''' <remarks>Zero length strings default to the local machine CONNECT rights to the local machine do not need an elevated
    ''' user context</remarks>
    Public Shared Function GetServiceControlManagerHandle(MachineName As String, Access As UInteger) As IntPtr
        ' Passing Nothing for the database opens the default active one. The function throws
        ' instead of returning Zero, so callers never get a Zero handle from it.
        Dim ScmHandle As IntPtr = ApiDefinitions.OpenSCManager(MachineName, Nothing, Access)
        If (ScmHandle = IntPtr.Zero) Then
            Throw New ApplicationException("Unable to connect to service manager on " & MachineName & ". The last error that was reported was: " & New Win32Exception().Message)
        End If
        Return ScmHandle
    End Function

End Class
