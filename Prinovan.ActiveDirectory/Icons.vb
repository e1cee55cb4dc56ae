' Supplies Active Directory icons as WPF ImageSource objects. Each shared property loads its icon
' on first read by calling GetIcon with an index from ActiveDirectoryIconType, then keeps it in a
' shared field for later reads. GetIcon takes the native icon out of dsuiext.dll in the system
' folder, copies it into a BitmapSource and releases the native handle. The setters let callers
' replace any cached image.
Imports Prinovan.WindowsApi
Imports System.Windows
Imports System.Windows.Interop
Imports System.IO
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

''' <summary>
''' Helper class for initializing and containng a collection of frequently used icons.
''' </summary>
''' <remarks></remarks>
Public Class Icons

#Region " Enum - DSUIICON "

    ''' <summary>
    ''' Enumerates the indexes of the icons returned from DSUIEXT.DLL
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ActiveDirectoryIconType As Integer
        Computer = 1
        Contact = 3
        Container = 4
        Domain = 5
        Group = 7
        User = 12
        OU = 13
    End Enum

#End Region

#Region " Public Shared Icon Resources "

    ''' <summary>
    ''' Stays Nothing until the first read of ContainerImage or an explicit set.
    ''' </summary>
    Private Shared _ContainerImage As ImageSource

    Public Shared Property ContainerImage As ImageSource
        Get
            ' Setting a property to Nothing makes the next read load the icon from the DLL again.
            If _ContainerImage Is Nothing Then
                _ContainerImage = GetIcon(ActiveDirectoryIconType.Container)
            End If
            Return _ContainerImage
        End Get
        Set(value As ImageSource)
            _ContainerImage = value
        End Set
    End Property

    Private Shared _DomainImage As ImageSource

    ''' <summary>
    ''' Same lazy pattern, using index 5 from the enum.
    ''' </summary>
    Public Shared Property DomainImage As ImageSource
        Get
            If _DomainImage Is Nothing Then
                _DomainImage = GetIcon(ActiveDirectoryIconType.Domain)
            End If
            Return _DomainImage
        End Get
        Set(value As ImageSource)
            _DomainImage = value
        End Set
    End Property

    Private Shared _OrgImage As ImageSource

    ''' <summary>
    ''' OrgImage loads the OU entry, index 13.
    ''' </summary>
    Public Shared Property OrgImage As ImageSource
        Get
            If _OrgImage Is Nothing Then
                _OrgImage = GetIcon(ActiveDirectoryIconType.OU)
            End If
            Return _OrgImage
        End Get
        Set(value As ImageSource)
            _OrgImage = value
        End Set
    End Property

    Private Shared _UserImage As ImageSource

    ''' <summary>
    ''' Loaded from index 12 on first read.
    ''' </summary>
    Public Shared Property UserImage As ImageSource
        Get
            If _UserImage Is Nothing Then
                _UserImage = GetIcon(ActiveDirectoryIconType.User)
            End If
            Return _UserImage
        End Get
        Set(value As ImageSource)
            _UserImage = value
        End Set
    End Property

    Private Shared _ComputerImage As ImageSource

    ''' <summary>
    ''' Loaded from index 1 on first read.
    ''' </summary>
    Public Shared Property ComputerImage As ImageSource
        Get
            If _ComputerImage Is Nothing Then
                _ComputerImage = GetIcon(ActiveDirectoryIconType.Computer)
            End If
            Return _ComputerImage
        End Get
        Set(value As ImageSource)
            _ComputerImage = value
        End Set
    End Property

    Private Shared _GroupImage As ImageSource

    ''' <summary>
    ''' Loaded from index 7 on first read.
    ''' </summary>
    Public Shared Property GroupImage As ImageSource
        Get
            If _GroupImage Is Nothing Then
                _GroupImage = GetIcon(ActiveDirectoryIconType.Group)
            End If
            Return _GroupImage
        End Get
        Set(value As ImageSource)
            _GroupImage = value
        End Set
    End Property

    Private Shared _ContactImage As ImageSource

    ''' <summary>
    ''' Loaded from index 3 on first read.
    ''' </summary>
    Public Shared Property ContactImage As ImageSource
        Get
            If _ContactImage Is Nothing Then
                _ContactImage = GetIcon(ActiveDirectoryIconType.Contact)
            End If
            Return _ContactImage
        End Get
        Set(value As ImageSource)
            _ContactImage = value
        End Set
    End Property

#End Region

#Region " Helper Methods "

    ''' <summary>
    ''' Each call extracts and converts the icon again. Only the shared properties cache the result,
    ''' so repeated direct calls repeat the native work.
    ''' </summary>
    Public Shared Function GetIcon(IconType As ActiveDirectoryIconType) As ImageSource
        ' The enum value is passed through as the icon index, and the DLL path is built from the
        ' system folder rather than the working directory.
        Dim IconHandle As IntPtr = NativeIcon.GetIconHandleAtIndex(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "dsuiext.dll"), IconType, True)
        ' Int32Rect.Empty converts the whole icon, and FromEmptyOptions keeps its native size.
        Dim img As BitmapSource = System.Windows.Interop.Imaging.CreateBitmapSourceFromHIcon(IconHandle, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions)
        ' The bitmap holds its own copy, so the extracted handle is destroyed.
        Prinovan.WindowsApi.ApiDefinitions.DestroyIcon(IconHandle)
        Return img
    End Function

#End Region

End Class
