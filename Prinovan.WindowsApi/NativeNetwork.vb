Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Prinovan.WindowsApi.ApiDefinitions

''' <summary>
''' Domain controller and domain name lookups through DsGetDcName. Each call throws a
''' Win32Exception when the domain cannot be located.
''' </summary>
Public Class NativeNetwork

    ''' <summary>
    ''' Details of a domain controller as returned by DsGetDcName. Flags is writable so callers
    ''' can keep their own state for the domain beside the cached details.
    ''' </summary>
    Public Class DomainControllerInfo
        ''' <summary>The domain's name, DNS form when asked for; it may end in "."</summary>
        Public Property DomainName As String
        ''' <summary>The DC's name, e.g. \\dc01.lab.local</summary>
        Public Property DomainControllerName As String
        ''' <summary>The DC's address, e.g. \\192.168.0.10</summary>
        Public Property DomainControllerAddress As String
        Public Property Flags As Long
    End Class

    ''' <summary>
    ''' Finds a domain controller for a NetBIOS domain name, as seen from ComputerName (Nothing
    ''' for this machine). The domain name in the result is the DNS name.
    ''' </summary>
    Public Shared Function GetDomainControllerFromNetbiosDomainName(ByVal NetbiosDomainName As String, ByVal ComputerName As String) As DomainControllerInfo
        Return GetDcName(ComputerName, NetbiosDomainName, DS_IS_FLAT_NAME Or DS_RETURN_DNS_NAME)
    End Function

    Public Shared Function GetDnsDomainNameFromNetbiosDomainName(ByVal NetbiosDomainName As String) As String
        Return GetDcName(Nothing, NetbiosDomainName, DS_IS_FLAT_NAME Or DS_RETURN_DNS_NAME).DomainName
    End Function

    Public Shared Function GetNetbiosDomainNameFromDnsDomainname(ByVal DnsDomainName As String) As String
        Return GetDcName(Nothing, DnsDomainName, DS_IS_DNS_NAME Or DS_RETURN_FLAT_NAME).DomainName
    End Function

    Private Shared Function GetDcName(ByVal ComputerName As String, ByVal DomainName As String, ByVal Flags As UInteger) As DomainControllerInfo
        Dim Buffer As IntPtr = IntPtr.Zero
        Dim Result As Integer = DsGetDcName(ComputerName, DomainName, IntPtr.Zero, Nothing, Flags, Buffer)
        Try
            If Result <> 0 Then
                Throw New Win32Exception(Result)
            End If

            Dim Info = CType(Marshal.PtrToStructure(Buffer, GetType(DOMAIN_CONTROLLER_INFO)), DOMAIN_CONTROLLER_INFO)
            Return New DomainControllerInfo With {.DomainName = Info.DomainName,
                                                  .DomainControllerName = Info.DomainControllerName,
                                                  .DomainControllerAddress = Info.DomainControllerAddress,
                                                  .Flags = Info.Flags}
        Finally
            If Buffer <> IntPtr.Zero Then
                NetApiBufferFree(Buffer)
            End If
        End Try
    End Function

End Class
