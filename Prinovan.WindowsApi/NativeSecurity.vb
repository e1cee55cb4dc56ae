Imports System.ComponentModel
Imports System.Security.Principal
Imports System.Text
Imports Prinovan.WindowsApi.ApiDefinitions

''' <summary>
''' Account lookups through LookupAccountSid.
''' </summary>
Public Class NativeSecurity

    ''' <summary>
    ''' The account a SID resolves to.
    ''' </summary>
    Public Class SecurityPrincipalInfo

        ''' <summary>
        ''' Mirrors SID_NAME_USE.
        ''' </summary>
        Public Enum SidType
            SidTypeUser = 1
            SidTypeGroup
            SidTypeDomain
            SidTypeAlias
            SidTypeWellKnownGroup
            SidTypeDeletedAccount
            SidTypeInvalid
            SidTypeUnknown
            SidTypeComputer
            SidTypeLabel
        End Enum

        Public Property Sid As SecurityIdentifier
        Public Property Name As String
        Public Property Domain As String
        Public Property Type As SidType

    End Class

    ''' <summary>
    ''' Resolves a SID to its account on SystemName (Nothing for this machine). Throws a
    ''' Win32Exception when the SID cannot be resolved. BUILTIN and local groups, which
    ''' LookupAccountSid reports as aliases, come back as SidTypeGroup.
    ''' </summary>
    Public Shared Function TranslateSidToPrincipal(ByVal Sid As SecurityIdentifier, Optional ByVal SystemName As String = Nothing) As SecurityPrincipalInfo
        Dim SidBytes(Sid.BinaryLength - 1) As Byte
        Sid.GetBinaryForm(SidBytes, 0)

        Dim NameLength As Integer = 256, DomainLength As Integer = 256, Use As Integer
        Dim Name As New StringBuilder(NameLength), Domain As New StringBuilder(DomainLength)

        If Not LookupAccountSid(SystemName, SidBytes, Name, NameLength, Domain, DomainLength, Use) Then
            Dim ErrorCode As Integer = Runtime.InteropServices.Marshal.GetLastWin32Error()
            ' The lengths now hold the sizes needed, so one more call with larger buffers suffices.
            If ErrorCode <> WinError.ERROR_INSUFFICIENT_BUFFER Then Throw New Win32Exception(ErrorCode)
            Name.Capacity = NameLength
            Domain.Capacity = DomainLength
            If Not LookupAccountSid(SystemName, SidBytes, Name, NameLength, Domain, DomainLength, Use) Then
                Throw New Win32Exception()
            End If
        End If

        Dim Type = CType(Use, SecurityPrincipalInfo.SidType)
        If Type = SecurityPrincipalInfo.SidType.SidTypeAlias Then Type = SecurityPrincipalInfo.SidType.SidTypeGroup

        Return New SecurityPrincipalInfo With {.Sid = Sid, .Name = Name.ToString(), .Domain = Domain.ToString(), .Type = Type}
    End Function

End Class
