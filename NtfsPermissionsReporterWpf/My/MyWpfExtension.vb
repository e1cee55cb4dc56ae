' Supplies the My namespace members for a WPF project, and is compiled only when the project's
' _MyType is not Empty. Application casts the running WPF application to the project's Application
' type. Computer, User, Log and Windows each read from a ThreadSafeObjectProvider field, which
' creates the object on first request and keeps one instance per thread. Inside MyWindows,
' per-window properties create a window on first read through Create__Instance__ and clear it
' through Dispose__Instance__. A thread-static table stops a window's constructor from reaching
' its own My.Windows entry.
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF projects.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' Because each provider holds one instance per thread, code on different threads gets
        ''' separate Computer, User, Log and MyWindows objects.
        ''' </summary>
        Private ReadOnly s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private ReadOnly s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        Private ReadOnly s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        Private ReadOnly s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)

        ''' <summary>
        ''' Returns information about the current application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As Application
            Get
                ' Returns Nothing when no WPF application is running, and throws
                ' InvalidCastException if the current application is not the project's Application
                ' type.
                Return CType(System.Windows.Application.Current, Application)
            End Get
        End Property

        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns information for the current Web user.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns the application log object.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Provides access to WPF windows added to this project.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                Return s_Windows.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' MyGroupCollection names the base type this group covers, the methods used to create and
        ''' release instances, and the expression that reaches the group. From it the compiler
        ''' generates one property and field pair per Window subclass of the project.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        <Global.Microsoft.VisualBasic.MyGroupCollection("System.Windows.Window", "Create__Instance__", "Dispose__Instance__", "My.MyWpfExtenstionModule.Windows")> _
        <Global.System.Runtime.CompilerServices.CompilerGenerated()> _
        Friend NotInheritable Class MyWindows

            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                ' A Nothing backing field means the window has not been created yet; an existing
                ' instance is returned unchanged, so repeated reads share one window.
                If instance Is Nothing Then
                    If s_WindowBeingCreated IsNot Nothing Then
                        ' If T is already in the table, this thread is inside T's own constructor
                        ' and is reading T through My.Windows again; creating it once more would
                        ' start another constructor and recurse without end, so the code throws
                        ' instead.
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        ' The thread-static field has no initializer, so it starts as Nothing on
                        ' every thread and the table is created on first use.
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable()
                    End If
                    ' Marks T as under construction before its constructor runs; the check above
                    ' ensures Add never sees a duplicate key.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        Return New T()
                    Finally
                        ' Finally removes the mark even if the constructor throws, so a later
                        ' attempt on this thread can create the window.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    Return instance
                End If
            End Function

            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                ' Clearing the ByRef argument resets the caller's backing field, so the next read
                ' builds a new window; the window object itself is not closed here.
                instance = Nothing
            End Sub

            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' Keys are window types and values are unused, so the table works as a per-thread set
            ''' of types whose constructors are running.
            ''' </summary>
            <Global.System.ThreadStaticAttribute()> Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            <Global.System.Runtime.CompilerServices.CompilerGenerated()> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                ' This override and the next three only forward to Object's behaviour; the
                ' hidden-editor attributes keep them out of IntelliSense on My.Windows.
                Return MyBase.Equals(o)
            End Function
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            <Global.System.Runtime.CompilerServices.CompilerGenerated()> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            <Global.System.Runtime.CompilerServices.CompilerGenerated()> _
            Friend Overloads Function [GetType]() As Global.System.Type
                ' Overloads GetType to return the MyWindows type directly rather than calling
                ' Object.GetType.
                Return GetType(MyWindows)
            End Function
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            <Global.System.Runtime.CompilerServices.CompilerGenerated()> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function
        End Class
    End Module

End Namespace

#End If
