Imports System.DirectoryServices.ActiveDirectory
Imports System.Windows.Media

Public Class DomainInfo
    Implements IComparable(Of DomainInfo)

    ''' <summary>
    ''' Member order matters. Values 0 to 6 are cast directly from msDS-Behavior-Version, so
    ''' inserting or reordering members changes how a domain is read. AboveWindows2012R2 (7) stands
    ''' for every value above 6; for example, both 7 and 10 read as AboveWindows2012R2.
    ''' </summary>
    Public Enum DomainFunctionalLevel
        Windows2000
        Windows2003Mixed
        Windows2003
        Windows2008
        Windows2008R2
        Windows2012
        Windows2012R2
        AboveWindows2012R2
    End Enum

    Public Enum AdObjectType
        Unknown
        User
        Computer
        Contact
        Group
        OrgUnit
        Container
        Domain
        Other
        ManagedServiceAccount
        GroupManagedServiceAccount
        GroupPolicyObject
        WellKnown
    End Enum

    Public ReadOnly Property Icon As ImageSource
        Get
            Return DomainImage
        End Get
    End Property

    Public Property Name As String

    ''' <summary>
    ''' Shown under the name of the current domain in the domain picker.
    ''' </summary>
    Public Property Description As String

    Public Property IsCurrentDomain As Boolean

    Public Sub New()

    End Sub

    Public Sub New(ByVal DomainName As String)
        Me.Name = DomainName
    End Sub

    ''' <summary>
    ''' Nothing for both credentials means the context uses the current logon.
    ''' </summary>
    Public Shared Function DomainSupportsPso(ByVal DomainName As String) As Boolean
        Return DomainSupportsPso(DomainName, Nothing, Nothing)
    End Function

    Public Shared Function DomainSupportsPso(ByVal DomainName As String, ByVal Username As String, ByVal Password As String) As Boolean

        'The MSDS-PasswordSettings schema class was added to Windows Server 2008 and will therefore not be present in
        'domains which do not support 2008 functional level - this can be checked directly with the domain functional level
        Dim Level As DomainFunctionalLevel = GetDomainFunctionalLevel(DomainName, Username, Password)
        If Level < DomainFunctionalLevel.Windows2008 Then Return False 'No need for error handling on this function since it will work even if 2008+ domain controllers are available on an older domain is being queried

        Return True
    End Function

    ''' <summary>
    ''' Returns a user friendly string representing the AdObjectType, e.g. GroupManagedServiceAccount becomes "Group Managed Service Account"
    ''' </summary>
    Public Shared Function GetFriendlyObjectTypeText(Type As AdObjectType) As String
        Select Case Type
            Case AdObjectType.GroupManagedServiceAccount
                Return "Group Managed Service Account"
            Case AdObjectType.GroupPolicyObject
                Return "Group Policy Object"
            Case AdObjectType.ManagedServiceAccount
                Return "Standalone Managed Service Account"
            Case AdObjectType.OrgUnit
                Return "Organizational Unit"
            Case Else
                Return Type.ToString
        End Select
    End Function

    ''' <summary>
    ''' Get a list of the current domain and all trusted domains for which there is an outbound trust
    ''' </summary>
    Public Shared Function GetAllAvailableDomains() As List(Of DomainInfo)
        ' The current domain always comes first, before sorting. It is followed by targets of
        ' outbound or two-way trusts. Inbound-only trusts are left out, since this domain cannot
        ' reach into them.
        Dim Domains As New List(Of DomainInfo)

        Using Domain = System.DirectoryServices.ActiveDirectory.Domain.GetCurrentDomain
            Domains.Add(New DomainInfo(Domain.Name) With {.IsCurrentDomain = True, .Description = "Current domain"})

            For Each DomainTrust As TrustRelationshipInformation In Domain.GetAllTrustRelationships
                If DomainTrust.TrustDirection = TrustDirection.Outbound OrElse DomainTrust.TrustDirection = TrustDirection.Bidirectional Then
                    Domains.Add(New DomainInfo(DomainTrust.TargetName))
                End If
            Next
        End Using

        ' Sorted by Name through CompareTo, with the current culture's comparison.
        Domains.Sort()

        Return Domains
    End Function

    Public Shared Function GetLocalDomainName() As String
        Using DomainObject = System.DirectoryServices.ActiveDirectory.Domain.GetCurrentDomain
            Return DomainObject.Name
        End Using
    End Function

    Public Shared Function GetGlobalCatalogServer(Domain As String, Username As String, Password As String) As String
        ' The domain, forest and catalog objects are all disposed. The catalog's name is read
        ' before that happens, so only a plain string leaves this method.
        Using DomainObject = System.DirectoryServices.ActiveDirectory.Domain.GetDomain(GetDomainContext(Domain, Username, Password)),
            ForestObject = DomainObject.Forest,
            Catalog = ForestObject.FindGlobalCatalog()
            Return Catalog.Name
        End Using
    End Function

    ''' <summary>
    ''' Gets an Active Directory domain context for a given Domain
    ''' </summary>
    ''' <param name="DomainName">The domain name for which domain information is being obtained</param>
    ''' <returns>A DirectoryContext</returns>
    Public Shared Function GetDomainContext(ByVal DomainName As String) As System.DirectoryServices.ActiveDirectory.DirectoryContext
        Return GetDomainContext(DomainName, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Gets an Active Directory domain context for a given Domain
    ''' </summary>
    ''' <param name="DomainName">The domain name for which domain information is being obtained</param>
    ''' <param name="ConnectionUsername">The credentials to use to obtain the context</param>
    ''' <param name="ConnectionPassword">The credentials to use to obtain the context</param>
    ''' <returns>A DirectoryContext</returns>
    Public Shared Function GetDomainContext(ByVal DomainName As String, ByVal ConnectionUsername As String, ByVal ConnectionPassword As String) As System.DirectoryServices.ActiveDirectory.DirectoryContext
        ' An empty or Nothing username selects the current logon. In that case the password is
        ' ignored, even if one is given.
        If String.IsNullOrEmpty(ConnectionUsername) Then
            Return New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.Domain, DomainName)
        Else
            Return New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.Domain, DomainName, ConnectionUsername, ConnectionPassword)
        End If
    End Function

    ''' <summary>
    ''' Gets an Active Directory forest context for a given forest
    ''' </summary>
    ''' <param name="ForestName">The forest name</param>
    ''' <returns>A DirectoryContext</returns>
    Public Shared Function GetForestContext(ByVal ForestName As String, ConnectionUsername As String, ConnectionPassword As String) As System.DirectoryServices.ActiveDirectory.DirectoryContext
        If String.IsNullOrEmpty(ConnectionUsername) Then
            Return New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.Forest, ForestName)
        Else
            Return New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.Forest, ForestName, ConnectionUsername, ConnectionPassword)
        End If
    End Function

    ''' <summary>
    ''' Return a single domain controller for a given domain
    ''' </summary>
    ''' <param name="DomainName">The domain for which a domain controller is required</param>
    Public Shared Function GetSingleDomainController(ByVal DomainName As String) As String
        Return GetSingleDomainController(DomainName, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Return a single domain controller for a given domain
    ''' </summary>
    ''' <param name="DomainName">The domain for which a domain controller is required</param>
    ''' <param name="ConnectionUsername">The credentials to use to obtain the context</param>
    ''' <param name="ConnectionPassword">The credentials to use to obtain the context</param>
    Public Shared Function GetSingleDomainController(ByVal DomainName As String, ByVal ConnectionUsername As String, ByVal ConnectionPassword As String) As String
        Using DomainObject = Domain.GetDomain(GetDomainContext(DomainName, ConnectionUsername, ConnectionPassword)), Controller = DomainObject.FindDomainController
            Return Controller.Name
        End Using
    End Function

    ''' <summary>
    ''' Returns all the domain controllers for a given domain
    ''' </summary>
    Public Shared Function GetAllDomainControllers(ByVal DomainName As String, ByVal Username As String, ByVal Password As String) As List(Of String)
        ' The DirectoryContext is always a Domain context, so DomainName must name a domain, not a
        ' server or forest.
        Dim DomainObject = Domain.GetDomain(GetDomainContext(DomainName, Username, Password))
        Dim Controllers As DomainControllerCollection = DomainObject.DomainControllers
        DomainObject.Dispose()
        Dim ControllersList As New List(Of String)

        ' An empty collection is not an error and gives an empty list. Only Nothing throws.
        If Controllers Is Nothing Then Throw New ApplicationException("No domain controllers could be found")

        ' Each controller is disposed once its name is read, so callers get names only and hold no
        ' open controller objects.
        For Each Controller As DomainController In Controllers
            ControllersList.Add(Controller.Name)
            Controller.Dispose()
        Next

        Return ControllersList
    End Function

    ''' <summary>
    ''' Returns the current domain functional level for the currently logged on user
    ''' </summary>
    Public Shared Function GetDomainFunctionalLevel(ByVal DomainName As String) As DomainFunctionalLevel
        Return GetDomainFunctionalLevel(DomainName, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Returns the current domain functional level for the specified user
    ''' </summary>
    Public Shared Function GetDomainFunctionalLevel(ByVal DomainName As String, ByVal Username As String, ByVal Password As String) As DomainFunctionalLevel
        Using Domain = System.DirectoryServices.ActiveDirectory.Domain.GetDomain(GetDomainContext(DomainName, Username, Password)), DomainEntry = Domain.GetDirectoryEntry

            ' Stays Windows2000 when the domain object carries no msDS-Behavior-Version.
            Dim Level As DomainFunctionalLevel = DomainFunctionalLevel.Windows2000
            'Use msDS-Behavior-Version attribute of the domain object instead of .DomainMode or other ADSI method so even Windows 2003 domains running at the 2000 functional level can be compared
            If DomainEntry.Properties.Contains("msDS-Behavior-Version") Then
                Dim Value As Integer = CInt(DomainEntry.Properties("msDS-Behavior-Version").Value)
                Select Case Value
                    ' Compares the raw integer with 6 (Windows2012R2). Higher levels collapse to
                    ' AboveWindows2012R2 rather than becoming unnamed enum values.
                    Case Is > DomainFunctionalLevel.Windows2012R2
                        Level = DomainFunctionalLevel.AboveWindows2012R2
                    Case Else
                        Level = CType(Value, DomainFunctionalLevel)
                End Select
            End If

            Return Level
        End Using
    End Function

    Public Function CompareTo(ByVal other As DomainInfo) As Integer Implements IComparable(Of DomainInfo).CompareTo
        Return String.Compare(Me.Name, other.Name)
    End Function
End Class
