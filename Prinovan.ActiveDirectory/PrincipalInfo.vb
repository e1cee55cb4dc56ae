' Holds identity details for a directory object, such as a user, group or computer. The SID is
' stored as a SecurityIdentifier and mirrored into SidStringForm. The SecurityIdentifier is
' excluded from XML and data-contract serialization, so the string form is what survives
' serialization.
Imports System.Security.Principal
Imports System.Xml.Serialization
Imports System.Runtime.Serialization

''' <summary>
''' Represents basic information about an AD object that can be a security
''' principal or otherwise e.g users, groups, computers etc.
''' </summary>
''' <remarks></remarks>
Public Class PrincipalInfo

#Region " Constructor "

    ''' <summary>
    ''' XmlSerializer needs a public parameterless constructor.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' The DNS domain name comes before the NetBIOS name here. UserPrincipalName and
    ''' DistinguishedName are not set by this constructor.
    ''' </summary>
    Public Sub New(
                   ByVal AccountDnsDomainName As String,
                   ByVal AccountNetbiosDomainName As String,
                   ByVal AccountDisplayName As String,
                   ByVal AccountSid As SecurityIdentifier,
                   ByVal AccountName As String,
                   ByVal AccountType As DomainInfo.AdObjectType)
        Me.NetbiosDomainName = AccountNetbiosDomainName
        Me.DnsDomainName = AccountDnsDomainName
        Me.DisplayName = AccountDisplayName
        ' This goes through the Sid property, so SidStringForm is filled in as well.
        Me.Sid = AccountSid
        Me.PrincipalName = AccountName
        Me.Type = AccountType
    End Sub

#End Region

#Region " Public Properties "

    Public Property NetbiosDomainName As String

    Public Property DnsDomainName As String

    Public Property DisplayName As String

    <IgnoreDataMember>
    <XmlIgnore>
    Public Property Sid As SecurityIdentifier
        Get
            Return _Sid
        End Get
        Set(value As SecurityIdentifier)
            _Sid = value
            ' Assigning Nothing leaves SidStringForm holding its previous value.
            If value IsNot Nothing Then SidStringForm = _Sid.ToString
        End Set
    End Property

    ''' <summary>
    ''' Setting this does not update Sid, so after deserialization Sid is Nothing while this string
    ''' still holds the value.
    ''' </summary>
    Public Property SidStringForm As String

    Public Property PrincipalName As String

    Public Property UserPrincipalName As String

    Public Property DistinguishedName As String

    Public Property Type As DomainInfo.AdObjectType

    <IgnoreDataMember>
    Private _Sid As SecurityIdentifier

    <XmlIgnore>
    <IgnoreDataMember>
    ReadOnly Property DomainAndDisplayName As String
        Get
            If String.IsNullOrEmpty(Me.NetbiosDomainName) Then Return Me.DisplayName
            If String.IsNullOrEmpty(DisplayName) Then Return String.Empty
            Return String.Concat(NetbiosDomainName, "\", DisplayName)
        End Get
    End Property

#End Region

End Class
