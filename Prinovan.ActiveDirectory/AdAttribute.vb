' Describes one Active Directory attribute, either a built-in kind from the AttributeType
' enumeration or a custom attribute identified by a GUID. It turns that description into two
' things: a value read from a directory search result, and an LDAP filter fragment for a chosen
' operator. FromType and LookupAttributeDetails build instances by setting the LDAP name, value
' type and flags that GetValue and GetLdapQueryString later branch on, so those three methods must
' stay consistent with each other. Some types make GetValue call the domain entry, a domain
' controller, DNS zones or the network as well. Class-level state (the primary group cache, the
' lockout duration and the DNS zone choice) is shared by every instance until ClearCache runs, and
' attribute lists are saved and reloaded as XML.
Imports Prinovan.WindowsApi
Imports System.DirectoryServices.ActiveDirectory
Imports DirEntry = System.DirectoryServices.DirectoryEntry
Imports SearchResult = System.DirectoryServices.SearchResult
Imports System.Runtime.Serialization
Imports System.Net.NetworkInformation
Imports System.Text
Imports System.Xml.Serialization

''' <summary>
''' With DataContract applied, only members marked DataMember take part in data contract
''' serialization. The XML methods further down use XmlSerializer instead, which ignores these
''' markers and works from public read/write properties, skipping those marked XmlIgnore.
''' </summary>
<DataContract()>
Public Class AdAttribute
    Implements IComparable(Of AdAttribute)
    Implements IEquatable(Of AdAttribute)

    ''' <summary>
    ''' Tested by the PasswordNeverExpires case and by PasswordExpirationDate, which returns Nothing
    ''' for an account that has this bit set.
    ''' </summary>
    Private Const ADS_UF_DONT_EXPIRE_PASSWD As Integer = &H10000 'Password never expires flag (65536)

    'Constructors
    Public Sub New()
        ' Both names start as empty strings rather than Nothing, so String.IsNullOrEmpty checks in
        ' GetValue and GetLdapQueryString treat an unset name as empty. The lists stay Nothing,
        ' Guid stays Guid.Empty, and the enum properties take their first member (value 0):
        ' Unknown for Category and ValueType, and AllGroupMembership for Type.
        DisplayName = String.Empty
        LdapName = String.Empty
    End Sub

    'Subs
    Public Shared Sub ClearCache()
        ' Empties the class-wide state used by GetValue; because it is shared, this affects every
        ' attribute instance at once. Each dictionary is cleared and then replaced with a new one,
        ' so any code still holding the old dictionary sees it empty rather than stale.
        _PrimaryGroupCache.Clear()
        _GroupMembersCache.Clear()
        _PrimaryGroupCache = New Dictionary(Of Integer, String)
        _GroupMembersCache = New Dictionary(Of String, List(Of String))
        ' Assigning Nothing to a TimeSpan stores TimeSpan.Zero, which is the value the LockedOut
        ' case in GetValue compares against to decide that the domain's lockout duration must be
        ' read again.
        _LockoutDuration = Nothing
    End Sub

    'Shared fields
    Public Shared DnsZoneReplication As IntegratedDnsZone.DnsZoneReplicationType
    ''' <summary>
    ''' When True, the PrimaryGroup and DirectGroupMembership cases in GetValue pass
    ''' _PrimaryGroupCache to DomainSearcher.GetPrimaryGroup. It defaults to False. The same
    ''' dictionary is handed to every such call until ClearCache replaces it.
    ''' </summary>
    Public Shared UseGroupCaching As Boolean
    ''' <summary>
    ''' Holds the lockout duration read by the first LockedOut evaluation. TimeSpan.Zero means it
    ''' has not been read yet. TimeSpan.MinValue makes LockedOut return True for any non-zero
    ''' lockoutTime. The value comes from whichever Domain entry was passed first and is reused for
    ''' later calls, even when those pass a different Domain.
    ''' </summary>
    Private Shared _LockoutDuration As TimeSpan

    'Private fields
    Private Shared _PrimaryGroupCache As New Dictionary(Of Integer, String)
    Private Shared _GroupMembersCache As New Dictionary(Of String, List(Of String))
    ''' <summary>
    ''' Backing field for Type; the setter needs it because it also assigns a GUID when the type
    ''' becomes Custom.
    ''' </summary>
    Private _Type As AttributeType

    'Properties
    ''' <summary>
    ''' The plain text name of the AD attribute
    ''' </summary>
    <DataMember()> Public Property DisplayName As String

    ''' <summary>
    ''' The LDAP name of the AD attribute
    ''' </summary>
    <DataMember()> Public Property LdapName As String

    ''' <summary>
    ''' For computed attributes, LDAP attributes that are required to be loaded for the attribute's 
    ''' value to be calculated
    ''' </summary>
    <DataMember()> Public Property AdditionalLdapAttributesRequired As List(Of String)

    ''' <summary>
    ''' Whether the value of the AD attribute can be obtained directly from an LDAP property
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <DataMember()> Public Property AllowDirectLdapQuery As Boolean

    ''' <summary>
    ''' Whether the value of the AD attribute can be obtained directly from an LDAP property, but requires special handling
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <DataMember()> Public Property DirectLdapQuerySpecialCase As Boolean

    ''' <summary>
    ''' Whether the loading of attribute value could take a significant period of time
    ''' </summary>
    <DataMember()> Public Property LongRunning As Boolean

    ''' <summary>
    ''' Whether the attribute contains multiple values that cannot be selected by choice
    ''' </summary>
    <DataMember()> Public Property IsMultiValued As Boolean

    ''' <summary>
    ''' Whether the attribute is not replicated between domain controllers
    ''' </summary>
    <DataMember()> Public Property NotReplicated As Boolean

    ''' <summary>
    ''' Override value for allowed operators if default values are not correct
    ''' </summary>
    <DataMember()> Public Property AllowedOperatorsOverride As List(Of AdAttributeOperator)

    ''' <summary>
    ''' The data type of the attribute
    ''' </summary>
    <DataMember()> Public Property ValueType As AttributeValueType

    ''' <summary>
    ''' The GUID of custom attributes
    ''' </summary>
    <DataMember()> Public Property Guid As Guid

    ''' <summary>
    ''' The category of the attribute
    ''' </summary>
    <DataMember()> Public Property Category As AttributeCategory

    ''' <summary>
    ''' Whether the attribute can be accessed via a search against the global catalogue
    ''' </summary>
    <DataMember()> Public Property RequiresGlobalCatalog As Boolean

    ''' <summary>
    ''' List of operators (e.g. not equal to, begins with, contains etc) that can be used where the attribute
    ''' can be obtained directly from a standard LDAP query
    ''' </summary>
    <DataMember()> Public Property AllowedPlainLdapOperators As List(Of AdAttributeOperator)

    ''' <summary>
    ''' Whether the attribute's value should be obtained directly from the associated COM object rather than using the GetValue method of the 
    ''' DiscoveredAdObject object class.  Use where an attribute's value can be obtained directly from the COM object and which cannot be found
    ''' during a normal LDAP search
    ''' </summary>
    <DataMember()> Public Property GetValueSpecialCase As Boolean

    ''' <summary>
    ''' The type of attribute (based on a read-only system built in attribute)
    ''' </summary>
    <DataMember()> Public Property Type As AttributeType
        Get
            Return _Type
        End Get
        Set(ByVal value As AttributeType)
            _Type = value

            ' Only a Custom type gets a GUID here, and only when none is set yet. An existing Guid
            ' is kept, so a custom attribute keeps its UniqueId. Built-in types leave Guid
            ' untouched, which is why FromType results keep Guid.Empty.
            If _Type = AttributeType.Custom Then
                ' Guid is a value type, so comparing it with Nothing compares it with Guid.Empty;
                ' the two tests check the same condition.
                If Me.Guid = Nothing OrElse Me.Guid = System.Guid.Empty Then Me.Guid = System.Guid.NewGuid
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the plain text value of the AttributeCategory enumeration
    ''' </summary>
    <IgnoreDataMember()> <XmlIgnore()> Public ReadOnly Property CategoryDisplayText() As String
        Get
            ' Unknown, the default for a new instance, is answered before the Select so it never
            ' shows its enum name. The three cases below add spaces to multi-word names, and every
            ' other category is shown by its enum name; for example, Telephone gives "Telephone".
            If Category = AttributeCategory.Unknown Then Return "No Category"
            Select Case Category
                Case AttributeCategory.GroupMembers
                    Return "Group Members"
                Case AttributeCategory.GroupMembership
                    Return "Group Membership"
                Case AttributeCategory.NonReplicated
                    Return "Non Replicated"
                Case Else
                    Return Category.ToString
            End Select
        End Get
    End Property

    ''' <summary>
    ''' ID to uniquely identify the attribute.  Custom attributes are keyed by GUID whereas built in attributes 
    ''' are keyed on type
    ''' </summary>
    ''' <remarks></remarks>
    <XmlIgnore()> <IgnoreDataMember()> Public ReadOnly Property UniqueId As String
        Get
            ' Built-in attributes share one ID per type, so two FromType(AttributeType.City)
            ' results are equal under Equals. Custom attributes compare by GUID, so two
            ' LookupAttributeDetails calls for the same LDAP name give different IDs. Renaming an
            ' AttributeType member changes the ID of that built-in.
            If Me.Type = AttributeType.Custom Then
                Return Me.Guid.ToString
            Else
                Return Me.Type.ToString
            End If
        End Get
    End Property

    ''' <summary>
    ''' The plain text equivalent of the ValueType enumeration
    ''' </summary>
    <XmlIgnore()> Public ReadOnly Property ValueTypeDisplayText As String
        Get
            ' IntegerValue and LargeIntegerValue both display as "Number", so the two cannot be
            ' told apart from this text. Unknown, and any value not listed, falls to "Unknown".
            Select Case ValueType
                Case AttributeValueType.BooleanValue
                    Return "True/False"
                Case AttributeValueType.ByteArrayValue
                    Return "Byte Array"
                Case AttributeValueType.DateValue
                    Return "Date"
                Case AttributeValueType.DistinguishedNameValue
                    Return "AD Object Path"
                Case AttributeValueType.IntegerValue
                    Return "Number"
                Case AttributeValueType.LargeIntegerValue
                    Return "Number"
                Case AttributeValueType.PlainStringValue
                    Return "Plain Text"
                Case AttributeValueType.SIDValue
                    Return "SID"
                Case AttributeValueType.ContainerValue
                    Return "Container Path"
                Case AttributeValueType.DialInValue
                    Return "Dial In"
                Case AttributeValueType.DriveLetterValue
                    Return "Drive Letter"
                Case AttributeValueType.GpoStatusValue
                    Return "GPO Status"
                Case AttributeValueType.GroupScopeValue
                    Return "Group Scope"
                Case Else
                    Return "Unknown"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Gets the a list of operators (e.g. begins with, contains, not equal to etc) that are available for the current attribute's type.
    ''' If an  AllowedOperatorsOverride value has been set, will use this as the list of available operators instead.  Otherwise will get a list 
    ''' based on the value type for the attributes
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <XmlIgnore()> Public ReadOnly Property AllowedOperators() As List(Of AdAttributeOperator)
        Get
            ' An override with at least one entry is returned as is: the same list object, so a
            ' caller that edits the result changes this attribute. An empty override list counts
            ' as no override, and the defaults are built instead.
            If AllowedOperatorsOverride Is Nothing OrElse AllowedOperatorsOverride.Count = 0 Then
                ' Without a value type there is no operator set, and callers receive Nothing, not
                ' an empty list. This is the case for FromType types whose Case block sets no
                ' ValueType.
                If ValueType = AttributeValueType.Unknown Then Return Nothing

                ' A new list is built on every read, so callers may change the default list
                ' freely. Every known value type gets HasAnyValue and HasNoValue first, then a
                ' type-specific set. A DateValue attribute ends with 8 operators, an integer type
                ' with 6, a Boolean-like or distinguished-name type with 4, and any other type
                ' with 12.
                Dim OperatorList As New List(Of AdAttributeOperator)
                OperatorList.Add(New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.HasAnyValue))
                OperatorList.Add(New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.HasNoValue))

                ' Types whose values are a fixed choice (True/False, dial-in setting, drive
                ' letter, GPO status, group scope) only get equality tests.
                If ValueType = AttributeValueType.BooleanValue OrElse ValueType = AttributeValueType.DialInValue OrElse ValueType = AttributeValueType.DriveLetterValue OrElse ValueType = AttributeValueType.GpoStatusValue OrElse ValueType = AttributeValueType.GroupScopeValue Then
                    OperatorList.Add(New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.Is))
                    OperatorList.Add(New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.IsNot))
                ElseIf ValueType = AttributeValueType.DistinguishedNameValue Then
                    OperatorList.Add(New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.Is))
                    OperatorList.Add(New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.IsNot))
                ElseIf ValueType = AttributeValueType.IntegerValue OrElse ValueType = AttributeValueType.LargeIntegerValue Then
                    ' Is and IsNot plus the two ordering operators. In GetLdapQueryString both
                    ' ordering operators are inclusive (>= and <=), so the boundary value itself
                    ' matches.
                    OperatorList.Add(New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.Is))
                    OperatorList.Add(New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.IsNot))
                    OperatorList.Add(New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.IsLargerThan))
                    OperatorList.Add(New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.IsLessThan))
                ElseIf ValueType = AttributeValueType.DateValue Then
                    ' The date operators come in three pairs. GetLdapQueryString reads Value as a
                    ' date for IsBefore and IsMoreRecentThan, and as a whole number of days for
                    ' the other four.
                    OperatorList.Add(New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.IsBefore))
                    OperatorList.Add(New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.IsMoreRecentThan))
                    OperatorList.Add(New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.InTheNext))
                    OperatorList.Add(New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.IsNotInTheNext))
                    OperatorList.Add(New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.WithinTheLast))
                    OperatorList.Add(New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.IsNotWithinTheLast))
                Else
                    ' Plain strings and every remaining value type, including SIDValue,
                    ' ByteArrayValue and ContainerValue, get the full text operator set.
                    OperatorList.Add(New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.Is))
                    OperatorList.Add(New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.IsNot))
                    OperatorList.Add(New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.IsShorterThan))
                    OperatorList.Add(New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.IsLongerThan))
                    OperatorList.Add(New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.Contains))
                    OperatorList.Add(New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.DoesNotContain))
                    OperatorList.Add(New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.BeginsWith))
                    OperatorList.Add(New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.DoesNotBeginWith))
                    OperatorList.Add(New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.EndsWith))
                    OperatorList.Add(New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.DoesNotEndWith))
                End If

                Return OperatorList
            Else
                Return AllowedOperatorsOverride
            End If
        End Get
    End Property

    'Functions
    Public Function ShallowCopy() As AdAttribute
        ' MemberwiseClone copies field values, so the copy shares the same list objects
        ' (AdditionalLdapAttributesRequired, AllowedOperatorsOverride, AllowedPlainLdapOperators)
        ' and the same Guid. It therefore has the same UniqueId and Equals the original. Replace a
        ' list rather than editing it if the copy must diverge.
        Return DirectCast(Me.MemberwiseClone, AdAttribute)
    End Function

    ''' <summary>
    ''' Attempts to get the attribute's value from an Ad object
    ''' </summary>
    ''' <param name="AdObject">The LDAP search result object that the attribute's value should be obtained for</param>
    ''' <param name="Domain">The domain that the object is hosted in</param>
    ''' <param name="DomainName">The name of the domain that the object is hosted in</param>
    ''' <param name="DomainController">The domain controller that is being accessed</param>
    ''' <param name="Username">The username to use if the current security context needs to be overridden (set to empty string to use current security 
    ''' context)</param>
    ''' <param name="Password">The password for the above username</param>
    ''' <param name="GlobalCatalogWithPort">The global catalogue server to use if accessing the attribute's value requires use of a Global 
    ''' Catalogue search.  Only use where required as searches are slow</param>
    ''' <returns>The attribute's value or null if it cannot be found</returns>
    ''' <remarks></remarks>
    Public Function GetValue(ByVal AdObject As SearchResult,
                                   ByVal Domain As DirEntry,
                                   ByVal DomainName As String,
                                   ByVal DomainController As String,
                                   ByVal Username As String,
                                   ByVal Password As String,
                                   ByVal GlobalCatalogWithPort As String) As Object

        'If the attribute can be queried directly as a property of the COM object, try and get it's value
        If Me.Type <> AttributeType.Custom AndAlso Me.AllowDirectLdapQuery AndAlso Not Me.DirectLdapQuerySpecialCase AndAlso Not Me.GetValueSpecialCase AndAlso Not String.IsNullOrEmpty(Me.LdapName) Then
            ' The direct path applies only to built-in attributes with a non-empty LdapName and
            ' neither special-case flag, and whatever it returns ends the method. A property
            ' missing from the search result reads as False for Boolean attributes and as Nothing
            ' otherwise, so a missing Boolean flag looks the same as an explicit False.
            If AdObject.Properties.Contains(LdapName) Then
                ' Multi-valued attributes on this path always come back as a List(Of Object), even
                ' when only one value is stored. Single-valued ones return the first raw value
                ' with no conversion.
                If Me.IsMultiValued Then
                    Dim ReturnList As New List(Of Object)

                    ' Each value is added as the raw object held by the search result (string,
                    ' number, byte array and so on), in the order the result lists them.
                    For Each objValue In AdObject.Properties(LdapName)
                        ReturnList.Add(objValue)
                    Next

                    Return ReturnList
                Else
                    ' Only the first stored value is returned; if the property actually holds
                    ' several values, the others are ignored.
                    Return AdObject.Properties(LdapName)(0)
                End If
            Else
                If Me.ValueType = AttributeValueType.BooleanValue Then
                    Return False
                Else
                    Return Nothing
                End If
            End If
        End If

        'Custom attributes
        If Me.Type = AttributeType.Custom Then
            ' Custom attributes convert every raw value according to ValueType. Unlike the
            ' built-in direct path, a missing Boolean returns Nothing rather than False.
            ' Multi-valued results are typed lists (List(Of Boolean), List(Of Integer), List(Of
            ' Long) or List(Of String)) rather than List(Of Object).
            Select Case Me.ValueType
                Case AttributeValueType.BooleanValue
                    'Boolean value 
                    If AdObject.Properties.Contains(Me.LdapName) Then
                        If Me.IsMultiValued Then
                            Dim ReturnList As New List(Of Boolean)

                            For Each objValue In AdObject.Properties(LdapName)
                                ' CBool follows Visual Basic conversion rules, so a value that
                                ' cannot be converted throws InvalidCastException and ends the
                                ' whole read.
                                Dim BoolValue As Boolean = CBool(objValue)
                                ReturnList.Add(BoolValue)
                            Next

                            Return ReturnList
                        Else
                            Return CBool(AdObject.Properties(Me.LdapName)(0))
                        End If
                    Else
                        Return Nothing
                    End If

                Case AttributeValueType.ByteArrayValue
                    'Raw hex value
                    If AdObject.Properties.Contains(Me.LdapName) Then
                        If Me.IsMultiValued Then
                            Dim ReturnList As New List(Of String)

                            For Each RawBytes In AdObject.Properties(Me.LdapName)
                                ' DirectCast requires each value to really be a Byte array; any
                                ' other stored type throws InvalidCastException.
                                Dim RawData As Byte() = DirectCast(RawBytes, Byte())
                                Dim HexValue As New StringBuilder

                                For ByteCount As Integer = 0 To RawData.Length - 1
                                    ' Each byte yields two digits: bytes &H0A and &HFF give
                                    ' "0AFF".
                                    HexValue.Append(Hex(RawData(ByteCount)).PadLeft(2, "0"c))
                                Next

                                ReturnList.Add(HexValue.ToString)
                            Next

                            Return ReturnList
                        Else
                            ' A single-valued byte array becomes one continuous upper-case hex
                            ' string with no separators; an empty array yields an empty string.
                            Dim RawData As Byte() = DirectCast(AdObject.Properties(Me.LdapName)(0), Byte())
                            Dim HexValue As New StringBuilder

                            For ByteCount As Integer = 0 To RawData.Length - 1
                                HexValue.Append(Hex(RawData(ByteCount)).PadLeft(2, "0"c))
                            Next

                            Return HexValue.ToString

                        End If
                    Else
                        Return Nothing
                    End If

                Case AttributeValueType.IntegerValue
                    'Number
                    If AdObject.Properties.Contains(Me.LdapName) Then
                        If Me.IsMultiValued Then
                            Dim ReturnList As New List(Of Integer)

                            For Each objValue In AdObject.Properties(LdapName)
                                ' CInt rounds fractional values and throws OverflowException for
                                ' numbers outside the Integer range. 8-byte schema attributes are
                                ' given LargeIntegerValue by LookupAttributeDetails and go through
                                ' the CLng branch below.
                                Dim IntValue As Integer = CInt(objValue)
                                ReturnList.Add(IntValue)
                            Next

                            Return ReturnList
                        Else
                            Return CInt(AdObject.Properties(Me.LdapName)(0))
                        End If
                    Else
                        Return Nothing
                    End If

                Case AttributeValueType.LargeIntegerValue
                    'Large number
                    If AdObject.Properties.Contains(Me.LdapName) Then
                        If Me.IsMultiValued Then
                            Dim ReturnList As New List(Of Long)

                            For Each objValue In AdObject.Properties(Me.LdapName)
                                Dim LongValue As Long = CLng(objValue)
                                ReturnList.Add(LongValue)
                            Next

                            Return ReturnList
                        Else
                            Return CLng(AdObject.Properties(Me.LdapName)(0))
                        End If
                    Else
                        Return Nothing
                    End If

                Case AttributeValueType.SIDValue
                    'SID
                    If AdObject.Properties.Contains(Me.LdapName) Then
                        If Me.IsMultiValued Then
                            Dim ReturnList As New List(Of String)

                            For Each objValue In AdObject.Properties(LdapName)
                                Dim SidData As Byte() = DirectCast(objValue, Byte())
                                ' SecurityIdentifier parses the binary SID from offset 0, and
                                ' Value gives its standard string form beginning "S-1-". Bytes
                                ' that do not form a valid SID throw ArgumentException.
                                Dim SecurityId As New Security.Principal.SecurityIdentifier(SidData, 0)
                                ReturnList.Add(SecurityId.Value)
                            Next

                            Return ReturnList
                        Else
                            Dim SidData As Byte() = DirectCast(AdObject.Properties(Me.LdapName)(0), Byte())
                            Dim SecurityId As New Security.Principal.SecurityIdentifier(SidData, 0)
                            Return SecurityId.Value
                        End If
                    Else
                        Return Nothing
                    End If

                ' Every other value type, including DistinguishedNameValue, DateValue and Unknown,
                ' is returned as text through CStr. A date therefore comes back as a Visual Basic
                ' date string in the current culture rather than as a DateTime.
                Case Else
                    'Plain string/unknown
                    If AdObject.Properties.Contains(Me.LdapName) Then
                        If Me.IsMultiValued Then
                            Dim ReturnList As New List(Of String)

                            For Each objValue In AdObject.Properties(LdapName)
                                Dim StringValue As String = CStr(objValue)
                                ReturnList.Add(StringValue)
                            Next

                            Return ReturnList
                        Else
                            Return CStr(AdObject.Properties(Me.LdapName)(0))
                        End If
                    Else
                        Return Nothing
                    End If

            End Select
        Else
            'Built in attributes
            Select Case Me.Type

                ' Built-in types not answered by the direct path are computed here case by case. A
                ' case that ends without a Return falls out of the Select, and the function
                ' returns Nothing; examples are GroupScope with no scope bit set, and
                ' LinkedGPONames.
                Case AttributeType.AccountExpires
                    If AdObject.Properties.Contains("accountExpires") Then
                        ' The raw value is read first only to screen out the two never-expires
                        ' markers. DomainSearcher.GetDateFromADInterval then converts the same
                        ' property to a DateTime.
                        Dim RawExpiryDate As Long = CLng(AdObject.Properties("accountExpires")(0))
                        '0 or maxlong both mean "Never expires"
                        If RawExpiryDate = 0 Then Return Nothing
                        ' Both marker checks run before any conversion, so neither marker is ever
                        ' turned into a date.
                        If RawExpiryDate = Long.MaxValue Then Return Nothing

                        Dim ExpiresDate As DateTime = DomainSearcher.GetDateFromADInterval(AdObject, "accountExpires")

                        'This DateTime value is stored as 12:00 am one day ahead of the actual expiry day, so needs to be 
                        'accounted for/cancelled out when reading in the date
                        Dim FixedExpiryDate As DateTime = ExpiresDate.Subtract(TimeSpan.FromDays(1))
                        ' Worked through: a stored moment of midnight at the start of day N+1,
                        ' minus one day, gives midnight of day N. .Date then drops any time of
                        ' day, so the result is a date-only value.
                        Return FixedExpiryDate.Date
                    Else
                        Return Nothing
                    End If

                Case AttributeType.AllowLogOnTo
                    If AdObject.Properties.Contains("userWorkstations") Then
                        ' Only the first value of userWorkstations is returned, unchanged.
                        Return CStr(AdObject.Properties("userWorkstations")(0))
                    Else
                        Return Nothing
                    End If

                Case AttributeType.CannotChangePassword
                    ' DomainSearcher.UserCanChangePassword reports the opposite of this attribute,
                    ' so its result is negated. FromType gives this type an empty LdapName, so it
                    ' never takes the direct path.
                    Return Not DomainSearcher.UserCanChangePassword(AdObject)

                Case AttributeType.CreationDate
                    If AdObject.Properties.Contains("whenCreated") Then
                        ' The value is converted to text and any ".0Z" suffix is removed before
                        ' parsing; text without that suffix is parsed unchanged. The parsed time
                        ' has unspecified kind, which ToLocalTime treats as UTC, so 12:00 becomes
                        ' 13:00 on a machine one hour ahead of UTC.
                        Dim Parsed As DateTime = DateTime.Parse(CStr(AdObject.Properties("whenCreated")(0)).Replace(".0Z", String.Empty))
                        Return Parsed.ToLocalTime
                    Else
                        Return Nothing
                    End If

                Case AttributeType.ModificationDate
                    If AdObject.Properties.Contains("whenChanged") Then
                        ' Same text conversion, suffix removal and local-time conversion as
                        ' CreationDate, applied to whenChanged.
                        Dim Parsed As DateTime = DateTime.Parse(CStr(AdObject.Properties("whenChanged")(0)).Replace(".0Z", String.Empty))
                        Return Parsed.ToLocalTime
                    Else
                        Return Nothing
                    End If

                Case AttributeType.DisabledUserComputer
                    If AdObject.Properties.Contains("userAccountControl") Then
                        Dim UacFlags As Integer = CInt(AdObject.Properties("userAccountControl")(0))
                        ' A value of exactly 0 is taken to mean the flags could not be read, so
                        ' the method throws instead of reporting the account as enabled. Every
                        ' userAccountControl case below has the same guard.
                        If UacFlags = 0 Then Throw New ApplicationException("Unable to get value for Disabled attribute, could not read userAccountControl attribute. This is likely to be due to not having the required permissions to query this attribute")

                        ' Bit value 2 decides the result: flags &H202 give True and &H200 give
                        ' False.
                        Return (UacFlags And 2) <> 0
                    Else
                        Return Nothing
                    End If

                Case AttributeType.PrimaryGroup
                    ' Both branches resolve the primary group through
                    ' DomainSearcher.GetPrimaryGroup against the passed Domain entry. With
                    ' UseGroupCaching on, the shared integer-keyed dictionary is passed along as
                    ' well.
                    If UseGroupCaching Then
                        Return DomainSearcher.GetPrimaryGroup(Domain, AdObject, _PrimaryGroupCache)
                    Else
                        Return DomainSearcher.GetPrimaryGroup(Domain, AdObject)
                    End If

                Case AttributeType.GUID
                    If AdObject.Properties.Contains("objectGuid") Then
                        ' The 16 raw bytes go through the Guid(Byte()) constructor, which reads
                        ' the first three groups in little-endian order. The result is returned
                        ' upper-case and wrapped in braces, 38 characters in all. A value that is
                        ' not 16 bytes long throws ArgumentException.
                        Return "{" & New Guid(DirectCast(AdObject.Properties("objectGuid")(0), Byte())).ToString.ToUpper & "}"
                    Else
                        Return Nothing
                    End If

                Case AttributeType.SID
                    If AdObject.Properties.Contains("objectSid") Then
                        ' Returns the first objectSid value as one SID string; unlike SIDHistory,
                        ' there is only ever a single value here.
                        Return (New Security.Principal.SecurityIdentifier(DirectCast(AdObject.Properties("objectsid")(0), Byte()), 0)).ToString
                    Else
                        Return Nothing
                    End If

                Case AttributeType.LastLogon
                    ' The account type defaults to a user. An object without sAMAccountType, or
                    ' one whose value cannot be converted, is therefore treated as a user; a
                    ' conversion error is only logged, not rethrown.
                    Dim AccountType As Integer = DomainSearcher.USER_SAM_TYPE

                    Try
                        If AdObject.Properties.Contains("sAMAccountType") Then AccountType = CInt(AdObject.Properties("sAMAccountType")(0))
                    Catch ex As Exception
                        LogWriter.LogEvent("Error reading sAMAccountType attribute: " & ex.Message)
                    End Try

                    Dim LastLogon As DateTime = Nothing

                    ' Only an exact match with COMPUTER_SAM_TYPE selects the computer lookup;
                    ' every other value uses the user lookup. FromType lists the extra time and
                    ' account attributes that this type loads.
                    If AccountType = DomainSearcher.COMPUTER_SAM_TYPE Then
                        LastLogon = DomainSearcher.GetComputerLastLogonTime(AdObject)
                    Else
                        LastLogon = DomainSearcher.GetUserLastLogonTime(AdObject)
                    End If

                    ' DateTime is a value type, so comparing with Nothing tests for
                    ' DateTime.MinValue. That default is reported as no value rather than as a
                    ' year-one date.
                    If LastLogon = Nothing Then
                        Return Nothing
                    Else
                        Return LastLogon
                    End If

                Case AttributeType.DirectGroupMembership
                    ' The list from DomainSearcher.GetLocalDomainAndForestGroupMembership is given
                    ' the global catalog server and credentials passed in. The primary group is
                    ' then appended to that same list. An empty or null primary group is skipped,
                    ' so no blank entry is added.
                    Dim ReturnList As List(Of String) = DomainSearcher.GetLocalDomainAndForestGroupMembership(AdObject, GlobalCatalogWithPort, Username, Password)
                    Dim PrimaryGroup As String = Nothing

                    'Add the group that is set as the primary group
                    If UseGroupCaching Then
                        PrimaryGroup = DomainSearcher.GetPrimaryGroup(Domain, AdObject, _PrimaryGroupCache)
                    Else
                        PrimaryGroup = DomainSearcher.GetPrimaryGroup(Domain, AdObject)
                    End If

                    If Not String.IsNullOrEmpty(PrimaryGroup) Then ReturnList.Add(PrimaryGroup)

                    Return ReturnList

                Case AttributeType.GroupScope
                    If AdObject.Properties.Contains("groupType") Then
                        Dim TypeBits As Integer = CInt(AdObject.Properties("groupType")(0))

                        ' Bits are tested in the order &H2, &H4, &H8, and the first set bit wins;
                        ' for example, groupType &H80000002 gives "Global". A value with none of
                        ' the three bits leaves the Select without a Return, so the method returns
                        ' Nothing.
                        If (TypeBits And &H2) <> 0 Then
                            Return "Global"
                        ElseIf (TypeBits And &H4) <> 0 Then
                            Return "Domain Local"
                        ElseIf (TypeBits And &H8) <> 0 Then
                            Return "Universal"
                        End If
                    Else
                        Return Nothing
                    End If

                Case AttributeType.GroupType
                    If AdObject.Properties.Contains("groupType") Then
                        Dim TypeBits As Integer = CInt(AdObject.Properties("groupType")(0))
                        ' &H80000000 is the Integer sign bit, so this is True exactly when the
                        ' stored groupType is negative: &H80000008 gives True and 8 gives False.
                        Return (TypeBits And &H80000000) <> 0
                    Else
                        Return Nothing
                    End If

                Case AttributeType.HasGPOLinked
                    If AdObject.Properties.Contains("gPLink") Then
                        ' Any "[" in gPLink counts as a linked GPO. An absent gPLink returns False
                        ' rather than Nothing, so every object gets a definite answer.
                        Return CStr(AdObject.Properties("gPLink")(0)).IndexOf("[") > -1
                    Else
                        Return False
                    End If

                Case AttributeType.BadPasswordTime
                    If AdObject.Properties.Contains("badPasswordTime") Then
                        ' A default DateTime from GetDateFromADInterval is turned into Nothing,
                        ' the same rule used for LastLogon.
                        Dim LastTime As DateTime = DomainSearcher.GetDateFromADInterval(AdObject, "badPasswordTime")

                        If LastTime = Nothing Then
                            Return Nothing
                        Else
                            Return LastTime
                        End If
                    Else
                        Return Nothing
                    End If

                Case AttributeType.BadPasswordCount
                    If AdObject.Properties.Contains("badPwdCount") Then
                        ' The count is returned as read from the search result. FromType loads
                        ' badPasswordTime alongside it and marks the type as not replicated and
                        ' long-running.
                        Return CInt(AdObject.Properties("badPwdCount")(0))
                    Else
                        Return Nothing
                    End If

                Case AttributeType.PasswordNeverExpires
                    If AdObject.Properties.Contains("userAccountControl") Then
                        Dim UacFlags As Integer = CInt(AdObject.Properties("userAccountControl")(0))
                        If UacFlags = 0 Then Throw New ApplicationException("Unable to get value for Password Never Expires attribute, could not read userAccountControl attribute. This is likely to be due to not having the required permissions to query this attribute")

                        ' Example: flags &H10200 contain &H10000, so the result is True; flags
                        ' &H200 give False.
                        Return (UacFlags And ADS_UF_DONT_EXPIRE_PASSWD) <> 0
                    Else
                        Return Nothing
                    End If

                Case AttributeType.MustChangePassword
                    If AdObject.Properties.Contains("pwdLastSet") Then
                        ' True only when pwdLastSet is exactly 0; any other stored value gives
                        ' False, and an absent pwdLastSet gives Nothing.
                        Return CLng(AdObject.Properties("pwdLastSet")(0)) = 0
                    Else
                        Return Nothing
                    End If

                Case AttributeType.IsPrimaryGroup
                    'Because AD objects are being queried in the context of the domain, this ensures that the primary group lookup is made from the right
                    'place (the right DC)
                    Return DomainSearcher.IsGroupUsedAsPrimaryGroup(Domain, AdObject)

                Case AttributeType.ParentContainer
                    If AdObject.Properties.Contains("distinguishedName") Then
                        ' With a distinguishedName, the parent comes from
                        ' Paths.GetParentContainerFromPath. Without one, this case ends without a
                        ' Return and the method returns Nothing.
                        Return Paths.GetParentContainerFromPath(CStr(AdObject.Properties("distinguishedName")(0)))
                    End If

                Case AttributeType.DistinguishedName
                    If AdObject.Properties.Contains("distinguishedName") Then
                        ' Returned as the raw first value, not converted with CStr as the other
                        ' text cases are.
                        Return AdObject.Properties("distinguishedName")(0)
                    Else
                        Return Nothing
                    End If

                Case AttributeType.NumberOfChildObjects
                    Dim ChildCount As Integer = 0

                    ' The search result is bound to its DirectoryEntry, which Using disposes
                    ' afterwards. Every child is enumerated only to count it, so the cost grows
                    ' with the number of children. An object with no children gives 0.
                    Using DirectoryEntry As DirEntry = AdObject.GetDirectoryEntry
                        For Each Node In DirectoryEntry.Children
                            ChildCount += 1
                        Next
                    End Using

                    Return ChildCount

                Case AttributeType.GPOUserVersion '(Upper 2 bytes = User version)
                    If AdObject.Properties.Contains("versionNumber") Then
                        Dim VersionNumber As Integer = CInt(AdObject.Properties("versionNumber")(0))
                        ' GetBytes lays the Integer out little-endian on x86 and x64, so offset 2
                        ' takes the upper 16 bits: versionNumber &H00050003 gives a user version
                        ' of 5. ToInt16 is signed, so a half of &H8000 or more comes out negative.
                        Dim UserVersion As Integer = System.BitConverter.ToInt16(System.BitConverter.GetBytes(VersionNumber), 2)

                        Return UserVersion
                    Else
                        Return Nothing
                    End If

                Case AttributeType.GPOComputerVersion '(Lower 2 bytes = Computer version)
                    If AdObject.Properties.Contains("versionNumber") Then
                        Dim VersionNumber As Integer = CInt(AdObject.Properties("versionNumber")(0))
                        ' Offset 0 takes the lower 16 bits: &H00050003 gives a computer version of
                        ' 3.
                        Dim ComputerVersion As Integer = System.BitConverter.ToInt16(System.BitConverter.GetBytes(VersionNumber), 0)
                        Return ComputerVersion
                    Else
                        Return Nothing
                    End If

                Case AttributeType.LinkedGPONames

                Case AttributeType.LockedOut
                    If AdObject.Properties.Contains("lockoutTime") Then
                        ' A lockoutTime of 0 returns False at once, before any domain policy is
                        ' read.
                        If CLng(AdObject.Properties("lockoutTime")(0)) = 0 Then Return False

                        ' The domain's lockoutDuration is read only while the cached value is
                        ' TimeSpan.Zero, which is the state after ClearCache. Any other cached
                        ' value is reused for every later object. A policy that yields zero ticks
                        ' stays zero after negation, so it is read again on every call.
                        If _LockoutDuration = Nothing Then
                            Try
                                Dim LargeInteger As Native.IADsLargeInteger = DirectCast(Domain.Properties("lockoutDuration").Value, Native.IADsLargeInteger)
                                Dim LockoutDurationTicks As Long = DomainSearcher.GetTicksFromIADSLargeInteger(LargeInteger)
                                ' TimeSpan.FromTicks(Long.MinValue) equals TimeSpan.MinValue, so
                                ' this branch keeps that extreme value unchanged. Negating
                                ' Long.MinValue would overflow.
                                Dim LockoutDuration As TimeSpan = TimeSpan.FromTicks(LockoutDurationTicks)

                                If LockoutDuration = TimeSpan.MinValue Then
                                    _LockoutDuration = LockoutDuration
                                Else
                                    ' Any other value is negated: a stored -18,000,000,000 ticks
                                    ' becomes a positive 30 minutes.
                                    _LockoutDuration = TimeSpan.FromTicks(0 - LockoutDurationTicks)
                                End If

                            Catch ex As Exception
                                ' Any failure while reading or converting the policy is rethrown
                                ' as ApplicationException carrying only the original message.
                                ' Nothing is cached, so the next call tries again.
                                Throw New ApplicationException("Unable to get lockout duration from domain security policy due to the following error: " & ex.Message)
                            End Try
                        End If

                        If _LockoutDuration = TimeSpan.MinValue Then
                            Return True
                        Else
                            Dim LockoutTime As DateTime = DomainSearcher.GetDateFromADInterval(AdObject, "lockoutTime")
                            ' The account is still locked while the lockout time plus the duration
                            ' lies in the future. Locked at 10:00 with a 30-minute duration, the
                            ' result is True at 10:20 and False at 10:40.
                            Return LockoutTime + _LockoutDuration > Now
                        End If
                    Else
                        Return False
                    End If

                Case AttributeType.LockoutDate
                    If AdObject.Properties.Contains("lockoutTime") Then
                        ' Zero means no lockout is recorded, so there is no date to report.
                        If CLng(AdObject.Properties("lockoutTime")(0)) = 0 Then
                            Return Nothing
                        Else
                            Return DomainSearcher.GetDateFromADInterval(AdObject, "lockoutTime")
                        End If
                    Else
                        Return Nothing
                    End If

                Case AttributeType.SIDHistory
                    If AdObject.Properties.Contains("sidHistory") Then
                        Dim ReturnText As New StringBuilder

                        For Each objValue In AdObject.Properties("sidHistory")
                            Dim Value As Byte() = DirectCast(objValue, Byte())
                            ' Each SID is followed by "; ", so the text ends with a trailing
                            ' separator: two SIDs give "S-1-...; S-1-...; ". The result is one
                            ' string, even though FromType marks the type as multi-valued.
                            ReturnText.Append((New Security.Principal.SecurityIdentifier(Value, 0)).ToString & "; ")
                        Next

                        Return ReturnText.ToString
                    Else
                        Return Nothing
                    End If

                Case AttributeType.PasswordLastChanged
                    If AdObject.Properties.Contains("pwdLastSet") Then
                        Dim LastPassChange As Long = CLng(AdObject.Properties("pwdLastSet")(0))
                        ' Values below 1, including 0 and any negative number, give Nothing
                        ' instead of being converted to a date.
                        If LastPassChange < 1 Then Return Nothing

                        Return DomainSearcher.GetDateFromADInterval(AdObject, "pwdLastSet")
                    Else
                        Return Nothing
                    End If

                Case AttributeType.PasswordAge
                    If AdObject.Properties.Contains("pwdLastSet") Then
                        Dim LastPassChange As Long = CLng(AdObject.Properties("pwdLastSet")(0))
                        If LastPassChange < 1 Then Return Nothing

                        ' DateDiff with DateInterval.Day measures whole days between the last
                        ' change and Today. Today is midnight of the current day, not the current
                        ' time, and the result is converted to Integer.
                        Return CInt(DateDiff(DateInterval.Day, DomainSearcher.GetDateFromADInterval(AdObject, "pwdLastSet"), Today))
                    Else
                        Return Nothing
                    End If

                Case AttributeType.DialInPermission
                    If AdObject.Properties.Contains("msNPAllowDialin") Then
                        ' CBool of the stored value chooses between allow and deny. An absent
                        ' value is reported as the third setting rather than Nothing, so every
                        ' object gets one of the three texts that match the DialInValue choices.
                        If CBool(AdObject.Properties("msNPAllowDialin")(0)) Then
                            Return "Allow access"
                        Else
                            Return "Deny access"
                        End If
                    Else
                        Return "Control access through RAS/NPS"
                    End If

                Case AttributeType.GPOFilePath
                    If AdObject.Properties.Contains("gPCFileSysPath") Then
                        Return CStr(AdObject.Properties("gPCFileSysPath")(0))
                    Else
                        Return Nothing
                    End If

                Case AttributeType.PasswordExpirationDate
                    If AdObject.Properties.Contains("userAccountControl") Then
                        Dim UacFlags As Integer = CInt(AdObject.Properties("userAccountControl")(0))
                        If UacFlags = 0 Then Throw New ApplicationException("Unable to get value for Password Expiration Date attribute, could not read userAccountControl attribute. This is likely to be due to not having the required permissions to query this attribute")

                        ' An account with the never-expires bit has no expiration date. If
                        ' userAccountControl is absent, this check is skipped and the date is
                        ' still computed from pwdLastSet.
                        If (UacFlags And ADS_UF_DONT_EXPIRE_PASSWD) <> 0 Then Return Nothing
                    End If

                    If AdObject.Properties.Contains("pwdLastSet") Then
                        Dim PasswordLastSet As New DateTime
                        Dim PasswordLastSetTicks As Long = CLng(AdObject.Properties("pwdLastSet")(0))

                        ' pwdLastSet below 1 gives Nothing, as it does for PasswordLastChanged.
                        If PasswordLastSetTicks < 1 Then Return Nothing

                        PasswordLastSet = DomainSearcher.GetDateFromADInterval(AdObject, "pwdLastSet")
                        ' maxPwdAge is read from the passed Domain entry on every call; it is not
                        ' cached as the lockout duration is.
                        Dim PasswordMaxAgeTicks As Long = DomainSearcher.GetTicksFromIADSLargeInteger(DirectCast(Domain.Properties("maxPwdAge").Value, Native.IADsLargeInteger))

                        ' A zero maximum age and Long.MinValue both give Nothing; negating
                        ' Long.MinValue on the next line would overflow.
                        If PasswordMaxAgeTicks = 0 OrElse PasswordMaxAgeTicks = Long.MinValue Then Return Nothing
                        ' The maximum age is negated and added. With a maxPwdAge of
                        ' -36,288,000,000,000 ticks (42 days), the expiry falls 42 days after the
                        ' last change.
                        Return PasswordLastSet.AddTicks(0 - PasswordMaxAgeTicks)

                    Else
                        Return Nothing
                    End If

                Case AttributeType.PasswordNotRequired
                    If AdObject.Properties.Contains("userAccountControl") Then
                        Dim UacFlags As Integer = CInt(AdObject.Properties("userAccountControl")(0))
                        If UacFlags = 0 Then Throw New ApplicationException("Unable to get value for Password Not Required attribute, could not read userAccountControl attribute. This is likely to be due to not having the required permissions to query this attribute")

                        ' Tests bit &H20; for example, flags &H220 give True and &H200 give False.
                        Return (UacFlags And &H20) <> 0
                    Else
                        Return Nothing
                    End If

                Case AttributeType.Street
                    If AdObject.Properties.Contains("streetAddress") Then
                        ' Each CR LF pair becomes "; ", so a two-line street address comes back as
                        ' "line1; line2" on one line.
                        Return CStr(AdObject.Properties("streetAddress")(0)).Replace(Chr(13) & Chr(10), "; ")
                    Else
                        Return Nothing
                    End If

                Case AttributeType.ExchangeAllSmtp
                    'Get all e-mail addresses in proxyAddresses property that begin with smtp:
                    If AdObject.Properties.Contains("proxyAddresses") Then
                        Dim ReturnString As String = String.Empty

                        For AttributeCount As Integer = 0 To AdObject.Properties("proxyAddresses").Count - 1
                            Dim StringValue As String = CStr(AdObject.Properties("proxyAddresses")(AttributeCount))

                            ' The prefix test ignores case, so entries starting with "SMTP:" and
                            ' with "smtp:" are both collected, and other address types are
                            ' skipped. Only the text between the first and second colon is kept.
                            ' If no entry matches, the result is an empty string rather than
                            ' Nothing.
                            If StringValue.StartsWith("smtp:", StringComparison.CurrentCultureIgnoreCase) Then
                                If Not String.IsNullOrEmpty(ReturnString) Then ReturnString &= "; "
                                ReturnString &= StringValue.Split(CChar(":"))(1)

                            End If
                        Next

                        Return ReturnString
                    Else
                        Return Nothing
                    End If

                Case AttributeType.ExchangePrimarySmtp
                    'Get the e-mail address in the proxyAddresses property that begins with SMTP:
                    If AdObject.Properties.Contains("proxyAddresses") Then

                        For AttributeCount As Integer = 0 To AdObject.Properties("proxyAddresses").Count - 1
                            Dim StringValue As String = CStr(AdObject.Properties("proxyAddresses")(AttributeCount))
                            ' Unlike ExchangeAllSmtp, this test is case-sensitive: only an
                            ' upper-case "SMTP:" entry matches, and the first one found is
                            ' returned. No match leaves the loop, and the method returns Nothing.
                            If StringValue.StartsWith("SMTP:") Then
                                Return StringValue.Split(CChar(":"))(1)
                            End If
                        Next
                    Else
                        Return Nothing
                    End If

                Case AttributeType.ExchangeDeletedRetentionDays
                    If AdObject.Properties.Contains("garbageCollPeriod") Then
                        'Existence of value doesn't necessarily mean value has actually ever been set
                        If AdObject.Properties.Contains("deletedItemFlags") Then
                            If CInt(AdObject.Properties("deletedItemFlags")(0)) = 0 Then Return Nothing
                        Else
                            Return Nothing
                        End If

                        ' Dividing by 86400 turns seconds into days. CInt rounds halves to the
                        ' even number, so 1,209,600 gives 14 and 129,600 (1.5 days) gives 2.
                        Return CInt(CInt(AdObject.Properties("garbageCollPeriod")(0)) / 86400)
                    Else
                        Return Nothing
                    End If

                Case AttributeType.ExchangeDeletedRetentionUseDefaults
                    If AdObject.Properties.Contains("deletedItemFlags") Then
                        ' True when deletedItemFlags is absent or 0, the exact condition under
                        ' which ExchangeDeletedRetentionDays returns Nothing.
                        Return CInt(AdObject.Properties("deletedItemFlags")(0)) = 0
                    Else
                        Return True
                    End If

                Case AttributeType.ExchangeForwardTo
                    If AdObject.Properties.Contains("altRecipient") Then
                        Dim ReturnString As String = CStr(AdObject.Properties("altRecipient")(0))

                        ' An empty altRecipient is treated the same as an absent one and yields
                        ' Nothing.
                        If Not String.IsNullOrEmpty(ReturnString) Then
                            Return ReturnString
                        End If
                    End If

                    Return Nothing

                Case AttributeType.ExchangeMailboxStore
                    'Parse homeMDB attribute to get mailbox store
                    If AdObject.Properties.Contains("homeMDB") Then
                        Dim ReturnPath As String = CStr(AdObject.Properties("homeMDB")(0))

                        If Not String.IsNullOrEmpty(ReturnPath) Then
                            Dim ServerName As String = String.Empty
                            Dim AdminGroupName As String = String.Empty
                            Dim OrganisationName As String = String.Empty
                            Dim StoreName As String = String.Empty
                            ' RunningPath is passed to each of the four Paths.GetNodeAtIndexFromDn
                            ' calls below. Their results are stored in turn as store,
                            ' administrative group, organisation and server. Remove(0, 3) strips
                            ' three leading characters from three of them and throws if such a
                            ' component is shorter than that.
                            Dim RunningPath As Integer = 0

                            'Remove leading CN=
                            StoreName = Paths.GetNodeAtIndexFromDn(RunningPath, ReturnPath, RunningPath).Remove(0, 3)
                            'Remove leading CN=
                            AdminGroupName = Paths.GetNodeAtIndexFromDn(RunningPath, ReturnPath, RunningPath).Remove(0, 3)
                            OrganisationName = Paths.GetNodeAtIndexFromDn(RunningPath, ReturnPath, RunningPath)
                            'Remove leading CN=
                            ServerName = Paths.GetNodeAtIndexFromDn(RunningPath, ReturnPath, RunningPath).Remove(0, 3)

                            ' The result format is server/admin group/store, for example
                            ' "SRV1/Group1/Store1".
                            Return ServerName & "/" & AdminGroupName & "/" & StoreName
                        End If
                    End If

                    Return Nothing

                Case AttributeType.ExchangeStorageWarning
                    If AdObject.Properties.Contains("mDBUseDefaults") Then
                        ' A True mDBUseDefaults returns Nothing even when a quota is stored.
                        ' Absent or False falls through to the mDBStorageQuota value.
                        If CBool(AdObject.Properties("mDBUseDefaults")(0)) Then Return Nothing
                    End If

                    If AdObject.Properties.Contains("mDBStorageQuota") Then
                        Return CInt(AdObject.Properties("mDBStorageQuota")(0))
                    End If

                    Return Nothing

                Case AttributeType.ExchangeStoragePreventSend
                    If AdObject.Properties.Contains("mDBUseDefaults") Then
                        ' Same default check as ExchangeStorageWarning; the limit here comes from
                        ' mDBOverQuotaLimit.
                        If CBool(AdObject.Properties("mDBUseDefaults")(0)) Then Return Nothing
                    End If

                    If AdObject.Properties.Contains("mDBOverQuotaLimit") Then
                        Return CInt(AdObject.Properties("mDBOverQuotaLimit")(0))
                    End If

                    Return Nothing

                Case AttributeType.ExchangeStoragePreventSendReceive
                    If AdObject.Properties.Contains("mDBUseDefaults") Then
                        If CBool(AdObject.Properties("mDBUseDefaults")(0)) Then Return Nothing
                    End If

                    If AdObject.Properties.Contains("mDBOverHardQuotaLimit") Then
                        Return CInt(AdObject.Properties("mDBOverHardQuotaLimit")(0))
                    End If

                    Return Nothing

                Case AttributeType.HasThumbnailPhoto
                    ' Presence of thumbnailPhoto is enough; the image bytes themselves are never
                    ' examined.
                    If AdObject.Properties.Contains("thumbnailPhoto") AndAlso AdObject.Properties("thumbnailPhoto") IsNot Nothing Then
                        Return True
                    Else
                        Return False
                    End If

                Case AttributeType.RequireSmartCard
                    If AdObject.Properties.Contains("userAccountControl") Then
                        Dim UacFlags As Integer = CInt(AdObject.Properties("userAccountControl")(0))
                        If UacFlags = 0 Then Throw New ApplicationException("Unable to get value for Smart Card Required For Logon attribute, could not read userAccountControl attribute. This is likely to be due to not having the required permissions to query this attribute")

                        ' Tests bit &H40000; for example, flags &H40200 give True.
                        Return (UacFlags And &H40000) <> 0
                    Else
                        Return Nothing
                    End If

                Case AttributeType.ReversibleEncryption
                    If AdObject.Properties.Contains("userAccountControl") Then
                        Dim UacFlags As Integer = CInt(AdObject.Properties("userAccountControl")(0))
                        If UacFlags = 0 Then Throw New ApplicationException("Unable to get value for Store Password Using Reversible Encryption attribute, could not read userAccountControl attribute. This is likely to be due to not having the required permissions to query this attribute")

                        ' Tests bit &H80; for example, flags &H280 give True.
                        Return (UacFlags And &H80) <> 0
                    Else
                        Return Nothing
                    End If

                Case AttributeType.ManagedObjects
                    If AdObject.Properties.Contains("distinguishedName") Then
                        ' The object's DN and the Domain entry go to
                        ' DomainSearcher.GetManagedObjects. NumberOfManagedObjects makes the same
                        ' call and keeps only Count, so each type runs its own lookup.
                        Return DomainSearcher.GetManagedObjects(CStr(AdObject.Properties("distinguishedName")(0)), Domain)
                    Else
                        Return Nothing
                    End If

                Case AttributeType.NumberOfManagedObjects
                    If AdObject.Properties.Contains("distinguishedName") Then
                        Return DomainSearcher.GetManagedObjects(CStr(AdObject.Properties("distinguishedName")(0)), Domain).Count
                    Else
                        Return Nothing
                    End If

                Case AttributeType.Manager
                    'Get DN of manager
                    Dim ManagerDn As String = DomainSearcher.GetManagerDistinguishedName(AdObject)
                    ' An empty or null DN is returned as Nothing, so callers see one "no manager"
                    ' value.
                    If String.IsNullOrEmpty(ManagerDn) Then Return Nothing

                    Return ManagerDn

                Case AttributeType.ManagerDescription
                    'Get the description of the user defined as being the manager of the specified AD object
                    'via manually getting the DirectoryEntry object rather than using SID as seems to be a bug
                    'in System.DirectoryServices preventing access to object
                    'with the same domain SID
                    Using ManagerObject As DirEntry = New DirEntry("LDAP://" & DomainController & ":389/" & DomainSearcher.GetManagerDistinguishedName(AdObject).Replace("/", "\/"))
                        ' Credentials are set only when a username is given; otherwise the entry
                        ' uses the current security context. The path targets the given domain
                        ' controller on port 389 and puts a backslash before each forward slash in
                        ' the DN, because the slash separates parts of an LDAP ADsPath.
                        If Not String.IsNullOrEmpty(Username) Then
                            ManagerObject.Username = Username
                            ManagerObject.Password = Password
                        End If

                        ' DirectoryEntry binds on first property access, so a failure to reach the
                        ' manager object surfaces at the Properties check below, after this
                        ' setting is applied.
                        ManagerObject.AuthenticationType = System.DirectoryServices.AuthenticationTypes.Secure

                        If ManagerObject Is Nothing Then
                            Return Nothing
                        ElseIf ManagerObject.Properties.Contains("description") Then
                            ' If the manager has no description, the Using block ends without a
                            ' Return and the method returns Nothing.
                            Return CStr(ManagerObject.Properties("description").Value)
                        End If
                    End Using

                Case AttributeType.ManagerLocation
                    'Get the distinguished path of the directory object being used as the manager
                    Dim Manager As String = DomainSearcher.GetManagerDistinguishedName(AdObject)
                    If String.IsNullOrEmpty(Manager) Then Return Nothing
                    Return Paths.GetParentContainerFromPath(Manager)

                Case AttributeType.ManagerObjectType
                    'Get the type of the user defined as being the manager of the specified AD object
                    'via manually getting the DirectoryEntry object rather than using SID as seems to be a bug
                    'in System.DirectoryServices preventing access to object
                    'with the same domain SID
                    Using ManagerObject As DirEntry = New DirEntry("LDAP://" & DomainController & ":389/" & DomainSearcher.GetManagerDistinguishedName(AdObject).Replace("/", "\/"))
                        ' Credential, path escaping and binding behaviour match ManagerDescription
                        ' above.
                        If Not String.IsNullOrEmpty(Username) Then
                            ManagerObject.Username = Username
                            ManagerObject.Password = Password
                        End If

                        ManagerObject.AuthenticationType = System.DirectoryServices.AuthenticationTypes.Secure

                        If ManagerObject Is Nothing Then
                            Return Nothing
                        Else
                            ' The schema class name has its first letter upper-cased; for example,
                            ' "user" becomes "User".
                            Return ManagerObject.SchemaClassName.Replace(CStr(ManagerObject.SchemaClassName(0)), CStr(ManagerObject.SchemaClassName(0)).ToUpper)
                        End If
                    End Using

                Case AttributeType.ExchangeOwaEnabled
                    ' Objects without mailNickname are reported as not OWA-enabled.
                    ' GetLdapQueryString's filters for this type test mailNickname as well.
                    If Not AdObject.Properties.Contains("mailNickname") Then Return False

                    If AdObject.Properties.Contains("protocolSettings") Then
                        'Check both HTTP and OWA settings in at least Exchange 2007 attribute is present
                        For Each objValue In AdObject.Properties("protocolSettings")
                            Dim ProtocolSetting As String = CStr(objValue)

                            ' A protocolSettings entry that starts with HTTP§0 or OWA§0, in any
                            ' case, gives False. If neither is found, or protocolSettings is
                            ' absent, the result is True.
                            If ProtocolSetting.StartsWith("HTTP§0", StringComparison.OrdinalIgnoreCase) OrElse ProtocolSetting.StartsWith("OWA§0", StringComparison.OrdinalIgnoreCase) Then
                                Return False
                            End If
                        Next
                    End If

                    Return True


                Case AttributeType.TerminalServicesHomeFolderPath
                    If AdObject.Properties.Contains("userParameters") Then
                        ' The home folder is read from the CtxWFHomeDir entry packed inside
                        ' userParameters; a missing entry gives Nothing.
                        Return GetUserParametersStringValue(CStr(AdObject.Properties("userParameters")(0)), "CtxWFHomeDir")
                    Else
                        Return Nothing
                    End If

                Case AttributeType.TerminalServicesProfilePath
                    If AdObject.Properties.Contains("userParameters") Then
                        Return GetUserParametersStringValue(CStr(AdObject.Properties("userParameters")(0)), "CtxWFProfilePath")
                    Else
                        Return Nothing
                    End If

                Case AttributeType.TerminalServicesRemoteControlEnabled
                    If AdObject.Properties.Contains("userParameters") Then
                        Dim UserParameters As String = CStr(AdObject.Properties("userParameters")(0))
                        ' CtxShadow is read as a 32-bit unsigned value: any non-zero value gives
                        ' True and 0 gives False. A missing entry, or a missing userParameters,
                        ' falls through to True.
                        Dim RcFlag As Object = GetUserParametersValue(UserParameters, "CtxShadow", UserParametersType.Integer32Bit)
                        If RcFlag IsNot Nothing Then Return CUInt(RcFlag) <> 0
                    End If

                    Return True

                Case AttributeType.TerminalServicesDenyLogon
                    If AdObject.Properties.Contains("userParameters") Then
                        Dim UserParameters As String = CStr(AdObject.Properties("userParameters")(0))
                        Dim DenyLogonObj As Object = GetUserParametersValue(UserParameters, "CtxCfgFlags1", UserParametersType.Integer32Bit)
                        ' Only bit &H10000 of CtxCfgFlags1 matters. A missing entry, or a missing
                        ' userParameters, falls through to False.
                        If DenyLogonObj IsNot Nothing Then Return (CUInt(DenyLogonObj) And &H10000) = &H10000
                    End If

                    Return False

                Case AttributeType.ProtectedFromDeletion
                    ' Decided entirely by DomainSearcher.IsProtectedFromDeletion; FromType gives
                    ' this type an empty LdapName.
                    Return DomainSearcher.IsProtectedFromDeletion(AdObject)

                Case AttributeType.PingResponse
                    'Get the DNS host name from the object and try to ping it
                    If AdObject.Properties.Contains("dnsHostName") Then
                        Dim DnsName As String = String.Empty

                        Try
                            ' DnsName is assigned inside the Try so that the Catch can tell where
                            ' the failure happened. A failure while reading the host name leaves
                            ' it empty and is rethrown; a failure during the ping is logged and
                            ' reported as False.
                            DnsName = CStr(AdObject.Properties("dnsHostName")(0))

                            Using PingClass As New Ping
                                ' Ping.Send uses its default timeout. Any status other than
                                ' Success, such as a timeout, gives False without an exception.
                                Return PingClass.Send(DnsName).Status = IPStatus.Success
                            End Using

                        Catch ex As Exception

                            If String.IsNullOrEmpty(DnsName) Then
                                Throw New ApplicationException("Cannot perform ping test as an error was encountered whilst trying to get DNS host name from object " & AdObject.Path & " : " & ex.Message)
                            Else
                                LogWriter.LogEvent("Error encountered in ping request for " & DnsName & " : " & ex.Message)
                                Return False
                            End If
                        End Try
                    Else
                        ' An object without dnsHostName cannot be pinged, so the method throws
                        ' rather than returning False.
                        Throw New ApplicationException("Cannot perform ping test as no DNS host name could be found on object " & AdObject.Path)
                    End If

                Case AttributeType.DnsRecordExists
                    If AdObject.Properties.Contains("dnsHostName") Then
                        Dim DnsName As String = CStr(AdObject.Properties("dnsHostName")(0))

                        Try
                            ' Any error from GetDnsRecord, including its exception for more than
                            ' one matching record, is logged and reported as False. "No record"
                            ' and "lookup failed" therefore look the same to the caller.
                            Return GetDnsRecord(DnsName, DomainName, DomainController, Username, Password) IsNot Nothing
                        Catch ex As Exception
                            LogWriter.LogEvent("Error checking for DNS record existence for " & DnsName & " : " & ex.Message)
                            Return False
                        End Try

                    Else
                        Throw New ApplicationException("Cannot check DNS record existence as no DNS host name could be found on object " & AdObject.Path)
                    End If

                Case AttributeType.DnsTimeStamp
                    If AdObject.Properties.Contains("dnsHostName") Then
                        Dim DnsName As String = CStr(AdObject.Properties("dnsHostName")(0))

                        'Get separate object (as can't directly bind to it) containing DNS record
                        Dim DnsRecord As SearchResult = Me.GetDnsRecord(DnsName, DomainName, DomainController, Username, Password)

                        ' Unlike DnsRecordExists, errors from GetDnsRecord here are not caught and
                        ' reach the caller. Only the first dnsRecord value is passed to
                        ' IntegratedDnsZone.GetTimeStamp.
                        If DnsRecord IsNot Nothing AndAlso DnsRecord.Properties.Contains("dnsRecord") Then
                            Dim TimeStamp As Date = IntegratedDnsZone.GetTimeStamp(CType(DnsRecord.Properties("dnsRecord")(0), Byte()))

                            ' A timestamp equal to the date parsed from this literal is reported
                            ' as no value; any other date is returned unchanged.
                            If TimeStamp = Date.Parse("1601,01,01") Then
                                Return Nothing
                            Else
                                Return TimeStamp
                            End If
                        Else
                            Return Nothing
                        End If
                    Else
                        ' A missing host name is only logged here and gives Nothing, whereas
                        ' PingResponse and DnsRecordExists throw in the same situation.
                        LogWriter.LogEvent("Returning no DNS time stamp date as DNS host name attribute could not be found on object " & AdObject.Path)
                        Return Nothing
                    End If

                Case Else
                    ' Types with no case of their own get Nothing once the direct path above has
                    ' not returned.
                    Return Nothing
            End Select
        End If
    End Function

    ''' <summary>
    ''' Searches for a DNS record in DNS zones replicated forest wide or domain wide,
    ''' depending on the DnsZoneReplication setting.
    ''' </summary>
    ''' <param name="HostName">The full FQDN DNS host name of the record to retrieve</param>
    ''' <param name="Domain">The name of the domain to search</param>
    ''' <param name="DomainController">The domain controller to query</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetDnsRecord(ByVal HostName As String, ByVal Domain As String, ByVal DomainController As String, ByVal Username As String, ByVal Password As String) As SearchResult
        ' The base entry is declared outside the Using blocks so the Finally can dispose it,
        ' whichever branch returns or throws.
        Dim DnsBase As DirEntry = Nothing
        Try
            Dim DnsName As String
            If DnsZoneReplication = IntegratedDnsZone.DnsZoneReplicationType.ForestWide Then
                DnsBase = New DirEntry("LDAP://" & DomainController & ":389/DC=" & Domain & ",CN=MicrosoftDNS,DC=ForestDnsZones,DC=" & Domain.Replace(".", ",DC="))
            Else
                DnsBase = New DirEntry("LDAP://" & DomainController & ":389/DC=" & Domain & ",CN=MicrosoftDNS,DC=DomainDnsZones,DC=" & Domain.Replace(".", ",DC="))
            End If

            ' Explicit credentials are applied only when a username is given; otherwise the
            ' current security context is used.
            If Not String.IsNullOrEmpty(Username) Then
                DnsBase.Username = Username
                DnsBase.Password = Password
            End If

            'Get the first part of the DNS name
            DnsName = HostName.Split(CChar("."))(0)

            Using Searcher As New System.DirectoryServices.DirectorySearcher(DnsBase)
                ' Only the first label of the host name is searched, so "pc1.a.b" is looked up as
                ' dc=pc1 inside the zone. The label is escaped for LDAP filter syntax, and only
                ' dnsRecord is loaded.
                Searcher.Filter = "(&(objectClass=dnsNode)(dc=" & Paths.ReplaceLdapFilterValueSpecialChars(DnsName) & "))"
                Searcher.PropertiesToLoad.Add("dnsRecord")
                ' The filter and base path are logged before the search, so an empty or failing
                ' lookup can be traced.
                LogWriter.LogEvent("Starting LDAP search with filter " & Searcher.Filter & " and base search path of " & DnsBase.Path)

                Using DnsRecord As System.DirectoryServices.SearchResultCollection = Searcher.FindAll
                    ' Exactly one match is required: none gives Nothing, one is returned, and two
                    ' or more throw ApplicationException. DnsRecordExists turns that exception
                    ' into False, while DnsTimeStamp passes it on.
                    If DnsRecord Is Nothing OrElse DnsRecord.Count = 0 Then
                        LogWriter.LogEvent("No results found")
                        Return Nothing
                    ElseIf DnsRecord.Count = 1 Then
                        LogWriter.LogEvent("Found 1 result")
                        Return DnsRecord(0)
                    Else
                        LogWriter.LogEvent("Too many results found (" & CStr(DnsRecord.Count) & ")")
                        Throw New ApplicationException("More than one DNS record was found with a name of " & DnsName)
                    End If
                End Using
            End Using
        Finally
            If DnsBase IsNot Nothing Then DnsBase.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the plain text LDAP query string to when querying the AD directory for the current AD attribute
    ''' </summary>
    ''' <param name="Value">The value to be used in the query</param>
    ''' <param name="SelectedOperator">The operator to be used in the query</param>
    ''' <returns>The plain text LDAP query</returns>
    ''' <remarks></remarks>
    Public Function GetLdapQueryString(ByVal Value As Object,
                                     ByVal SelectedOperator As AdAttributeOperator.PropertyOperatorType,
                                     ByVal Domain As DirEntry
                                     ) As String

        ' Only attributes that have an LDAP name and are either directly queryable or flagged as
        ' special cases can produce a filter. FromType types left without an LdapName always fail
        ' here with ArgumentException.
        If String.IsNullOrEmpty(Me.LdapName) OrElse (Not Me.AllowDirectLdapQuery AndAlso Not Me.DirectLdapQuerySpecialCase) Then Throw New ArgumentException("Attribute " & Me.DisplayName & " cannot be used directly in an LDAP query")

        ' Each operator returns one parenthesised filter fragment. User values are escaped with
        ' Paths.ReplaceLdapFilterValueSpecialChars first, and the wildcards are added after
        ' escaping so that they keep their wildcard meaning.
        Select Case SelectedOperator
            Case AdAttributeOperator.PropertyOperatorType.BeginsWith
                ' Example: LdapName department with the value Sales gives (department=Sales*).
                Return "(" & Me.LdapName & "=" & Paths.ReplaceLdapFilterValueSpecialChars(CStr(Value)) & "*)"
            Case AdAttributeOperator.PropertyOperatorType.Contains
                Return "(" & Me.LdapName & "=*" & Paths.ReplaceLdapFilterValueSpecialChars(CStr(Value)) & "*)"
            Case AdAttributeOperator.PropertyOperatorType.DoesNotBeginWith
                ' Negations are written with the ! directly inside the parentheses; for example,
                ' DoesNotBeginWith with Sales gives (!department=Sales*).
                Return "(!" & Me.LdapName & "=" & Paths.ReplaceLdapFilterValueSpecialChars(CStr(Value)) & "*)"
            Case AdAttributeOperator.PropertyOperatorType.DoesNotContain
                Return "(!" & Me.LdapName & "=*" & Paths.ReplaceLdapFilterValueSpecialChars(CStr(Value)) & "*)"
            Case AdAttributeOperator.PropertyOperatorType.DoesNotEndWith
                Return "(!" & Me.LdapName & "=*" & Paths.ReplaceLdapFilterValueSpecialChars(CStr(Value)) & ")"
            Case AdAttributeOperator.PropertyOperatorType.EndsWith
                Return "(" & Me.LdapName & "=*" & Paths.ReplaceLdapFilterValueSpecialChars(CStr(Value)) & ")"
            Case AdAttributeOperator.PropertyOperatorType.HasAnyValue
                ' HasAnyValue and HasNoValue ignore Value entirely; (attr=*) matches any object
                ' that has at least one value.
                Return "(" & Me.LdapName & "=*)"
            Case AdAttributeOperator.PropertyOperatorType.HasNoValue
                Return "(!" & Me.LdapName & "=*)"

            Case AdAttributeOperator.PropertyOperatorType.InTheNext
                Select Case Me.Type
                    Case AttributeType.AccountExpires
                        ' For AccountExpires, the never-expires markers 0 and Long.MaxValue are
                        ' excluded. The range runs from local midnight today to local midnight
                        ' Value days later, both converted to UTC FILETIME numbers; a Value of 7
                        ' covers the coming seven days.
                        Return "(&(!accountExpires=0)(!accountExpires=" & Long.MaxValue & ")(accountExpires>=" & Today.ToFileTimeUtc & ")(accountExpires<=" & Today.AddDays(CInt(Value)).ToFileTimeUtc & "))"
                    Case AttributeType.PasswordLastChanged
                        ' pwdLastSet uses the same FILETIME range, but only 0 is excluded.
                        Return "(&(!pwdLastSet=0)(pwdLastSet>=" & Today.ToFileTimeUtc & ")(pwdLastSet<=" & Today.AddDays(CInt(Value)).ToFileTimeUtc & "))"
                    Case Else
                        Dim DateValue As Date = Today.AddDays(CInt(Value))
                        ' Other date attributes are compared as LDAP date strings built by
                        ' Paths.GetLdapDateString, and both ends of the range are inclusive.
                        Return "(&(" & Me.LdapName & ">=" & Paths.GetLdapDateString(Today) & ")(" & Me.LdapName & "<=" & Paths.GetLdapDateString(DateValue) & "))"
                End Select

            Case AdAttributeOperator.PropertyOperatorType.Is
                Select Case Me.Type
                    Case AttributeType.DisabledUserComputer
                        If CBool(Value) Then
                            ' Matches objects whose userAccountControl has bit value 2 set, the
                            ' same bit GetValue tests for DisabledUserComputer; a False Value
                            ' produces the negated filter.
                            Return "(userAccountControl:1.2.840.113556.1.4.803:=2)"
                        Else
                            Return "(!userAccountControl:1.2.840.113556.1.4.803:=2)"
                        End If
                    Case AttributeType.PrimaryGroup
                        ' Value is a group given as text. DomainSearcher.GetPrimaryGroupLdapQuery
                        ' turns it into the primaryGroupId value, using the passed Domain entry.
                        Return "(primaryGroupId=" & DomainSearcher.GetPrimaryGroupLdapQuery(CStr(Value), Domain) & ")"
                    Case AttributeType.SID
                        ' The textual SID is converted by DomainSearcher.GetSidLdapQuery into the
                        ' form placed in the filter. It is not passed through
                        ' ReplaceLdapFilterValueSpecialChars.
                        Return "(objectSid=" & DomainSearcher.GetSidLdapQuery(CStr(Value)) & ")"
                    Case AttributeType.SIDHistory
                        Return "(sidHistory=" & DomainSearcher.GetSidLdapQuery(CStr(Value)) & ")"
                    Case AttributeType.DirectGroupMembership
                        ' Membership matches either memberOf holding the group's DN or
                        ' primaryGroupId, mirroring GetValue, which appends the primary group to
                        ' the membership list. Is and IsMemberOf produce the same filter for this
                        ' type.
                        Return "(|(memberOf=" & Paths.ReplaceLdapFilterValueSpecialChars(CStr(Value)) & ")(primaryGroupId=" & DomainSearcher.GetPrimaryGroupLdapQuery(CStr(Value), Domain) & "))"
                    Case AttributeType.ExchangeOwaEnabled
                        If CBool(Value) Then
                            ' The True filter requires mailNickname plus at least one of the two
                            ' protocol prefixes to be absent. The False filter is its exact
                            ' logical complement.
                            Return "(&(mailNickname=*)(|(!protocolSettings=http§0*)(!protocolSettings=OWA§0*)))"
                        Else
                            Return "(|(!mailNickname=*)(&(protocolSettings=http§0*)(protocolSettings=OWA§0*)))"
                        End If
                    Case Else
                        Return "(" & Me.LdapName & "=" & Paths.ReplaceLdapFilterValueSpecialChars(CStr(Value)) & ")"
                End Select

            Case AdAttributeOperator.PropertyOperatorType.IsMemberOf
                If Me.Type = AttributeType.DirectGroupMembership Then
                    Return "(|(memberOf=" & Paths.ReplaceLdapFilterValueSpecialChars(CStr(Value)) & ")(primaryGroupId=" & DomainSearcher.GetPrimaryGroupLdapQuery(CStr(Value), Domain) & "))"
                Else
                    ' IsMemberOf and IsNotMemberOf are only defined for DirectGroupMembership; any
                    ' other type throws.
                    Throw New ApplicationException("Unexpected attribute type used with IsMemberOf operator: " & Me.Type.ToString)
                End If

            Case AdAttributeOperator.PropertyOperatorType.IsNotMemberOf
                If Me.Type = AttributeType.DirectGroupMembership Then
                    ' Both parts must fail for a match: the group is neither in memberOf nor the
                    ' primary group.
                    Return "(&(!memberOf=" & Paths.ReplaceLdapFilterValueSpecialChars(CStr(Value)) & ")(!primaryGroupId=" & DomainSearcher.GetPrimaryGroupLdapQuery(CStr(Value), Domain) & "))"
                Else
                    Throw New ApplicationException("Unexpected attribute type used with IsNotMemberOf operator: " & Me.Type.ToString)
                End If

            Case AdAttributeOperator.PropertyOperatorType.IsBefore
                Select Case Me.Type
                    Case AttributeType.AccountExpires
                        ' IsBefore is inclusive (<=) and uses the date Value directly, converted
                        ' to UTC FILETIME. The never-expires markers are excluded, so accounts
                        ' without an expiry do not match.
                        Return "(&(!accountExpires=0)(!accountExpires=" & Long.MaxValue & ")(accountExpires<=" & CDate(Value).ToFileTimeUtc & "))"
                    Case AttributeType.PasswordLastChanged
                        Return "(&(!pwdLastSet=0)(pwdLastSet<=" & CDate(Value).ToFileTimeUtc & "))"
                    Case Else
                        'Also add in instance where attribute value is not set to ensure there are no nulls that can cause odd behaviour in LDAP
                        Return "(|(!" & Me.LdapName & "=*)(" & Me.LdapName & "<=" & Paths.GetLdapDateString(CDate(Value)) & "))"
                End Select
            Case AdAttributeOperator.PropertyOperatorType.IsLargerThan
                ' IsLargerThan and IsLessThan are inclusive: IsLargerThan with 5 gives (attr>=5),
                ' which also matches 5.
                Return "(" & Me.LdapName & ">=" & Paths.ReplaceLdapFilterValueSpecialChars(CStr(Value)) & ")"
            Case AdAttributeOperator.PropertyOperatorType.IsLessThan
                Return "(" & Me.LdapName & "<=" & Paths.ReplaceLdapFilterValueSpecialChars(CStr(Value)) & ")"
            Case AdAttributeOperator.PropertyOperatorType.IsMoreRecentThan
                Select Case Me.Type
                    Case AttributeType.AccountExpires
                        Return "(&(!accountExpires=0)(!accountExpires=" & Long.MaxValue & ")(accountExpires>=" & CDate(Value).ToFileTimeUtc & "))"
                    Case AttributeType.PasswordLastChanged
                        Return "(&(!pwdLastSet=0)(pwdLastSet>=" & CDate(Value).ToFileTimeUtc & "))"
                    Case Else
                        ' Unlike IsBefore's default case, this one does not add objects that have
                        ' no value.
                        Return "(" & Me.LdapName & ">=" & Paths.GetLdapDateString(CDate(Value)) & ")"
                End Select

            Case AdAttributeOperator.PropertyOperatorType.IsNot
                ' Each special type swaps the two filters it uses for Is, so IsNot is always the
                ' exact opposite of Is for that type.
                Select Case Me.Type
                    Case AttributeType.DisabledUserComputer
                        If CBool(Value) Then
                            Return "(!userAccountControl:1.2.840.113556.1.4.803:=2)"
                        Else
                            Return "(userAccountControl:1.2.840.113556.1.4.803:=2)"
                        End If
                    Case AttributeType.PrimaryGroup
                        Return "(!primaryGroupId=" & DomainSearcher.GetPrimaryGroupLdapQuery(CStr(Value), Domain) & ")"
                    Case AttributeType.SID
                        Return "(!objectSid=" & DomainSearcher.GetSidLdapQuery(CStr(Value)) & ")"
                    Case AttributeType.SIDHistory
                        Return "(!sidHistory=" & DomainSearcher.GetSidLdapQuery(CStr(Value)) & ")"
                    Case AttributeType.DirectGroupMembership
                        Return "(&(!memberOf=" & Paths.ReplaceLdapFilterValueSpecialChars(CStr(Value)) & ")(!primaryGroupId=" & DomainSearcher.GetPrimaryGroupLdapQuery(CStr(Value), Domain) & "))"
                    Case AttributeType.ExchangeOwaEnabled
                        If CBool(Value) Then
                            Return "(|(!mailNickname=*)(&(protocolSettings=http§0*)(protocolSettings=OWA§0*)))"
                        Else
                            Return "(&(mailNickname=*)(|(!protocolSettings=http§0*)(!protocolSettings=OWA§0*)))"
                        End If
                    Case Else
                        Return "(!" & Me.LdapName & "=" & Paths.ReplaceLdapFilterValueSpecialChars(CStr(Value)) & ")"
                End Select

            Case AdAttributeOperator.PropertyOperatorType.IsNotInTheNext
                Select Case Me.Type
                    Case AttributeType.AccountExpires
                        ' (!attr<=X), with X being midnight Value days from today, matches only
                        ' values after the window; dates already in the past are also at or before
                        ' X and are therefore excluded.
                        Return "(&(!accountExpires=0)(!accountExpires=" & Long.MaxValue & ")(!accountExpires<=" & Today.AddDays(CInt(Value)).ToFileTimeUtc & "))"
                    Case AttributeType.PasswordLastChanged
                        Return "(&(!pwdLastSet=0)(!pwdLastSet<=" & Today.AddDays(CInt(Value)).ToFileTimeUtc & "))"
                    Case Else
                        Dim DateValue As Date = Today.AddDays(CInt(Value))
                        Return "(!" & Me.LdapName & "<=" & Paths.GetLdapDateString(DateValue) & ")"
                End Select

            Case AdAttributeOperator.PropertyOperatorType.IsNotWithinTheLast
                Select Case Me.Type
                    Case AttributeType.AccountExpires
                        ' AccountExpires matches an expiry at or before midnight Value days ago,
                        ' or at or after midnight today, again excluding the never-expires
                        ' markers.
                        Return "(&(!accountExpires=0)(!accountExpires=" & Long.MaxValue & ")(|(accountExpires<=" & Today.Subtract(TimeSpan.FromDays(CInt(Value))).ToFileTimeUtc & ")(accountExpires>=" & Today.ToFileTimeUtc & ")))"
                    Case AttributeType.PasswordLastChanged
                        ' The negated >= matches every pwdLastSet before the window start,
                        ' including 0, because 0 is below any real FILETIME value.
                        Return "(!pwdLastSet>=" & Today.Subtract(TimeSpan.FromDays(CInt(Value))).ToFileTimeUtc & ")"
                    Case Else
                        Dim DateValue As Date = Today.Subtract(TimeSpan.FromDays(CInt(Value)))
                        ' Other dates match when at or before the window start, or at or after
                        ' today's midnight; a Value of 30 matches dates 30 or more days ago as
                        ' well as dates from today onwards.
                        Return "(|(" & Me.LdapName & "<=" & Paths.GetLdapDateString(DateValue) & ")(" & Me.LdapName & ">=" & Paths.GetLdapDateString(Today) & "))"
                End Select

            Case AdAttributeOperator.PropertyOperatorType.WithinTheLast
                Select Case Me.Type
                    Case AttributeType.AccountExpires
                        ' WithinTheLast is the inclusive range from midnight Value days ago to
                        ' midnight today. Times later today fall outside it, because the upper
                        ' bound is today's midnight.
                        Return "(&(!accountExpires=0)(!accountExpires=" & Long.MaxValue & ")(accountExpires>=" & Today.Subtract(TimeSpan.FromDays(CInt(Value))).ToFileTimeUtc & ")(accountExpires<=" & Today.ToFileTimeUtc & "))"
                    Case AttributeType.PasswordLastChanged
                        Return "(&(!pwdLastSet=0)(pwdLastSet>=" & Today.Subtract(TimeSpan.FromDays(CInt(Value))).ToFileTimeUtc & "))"
                    Case Else
                        Dim DateValue As Date = Today.Subtract(TimeSpan.FromDays(CInt(Value)))
                        Return "(&(" & Me.LdapName & "<=" & Paths.GetLdapDateString(Today) & ")(" & Me.LdapName & ">=" & Paths.GetLdapDateString(DateValue) & "))"
                End Select

            Case Else
                ' Operators without an LDAP form here, for example IsShorterThan and IsLongerThan,
                ' end in this exception.
                Throw New ApplicationException("The specified operator cannot be used in a plain LDAP query")
        End Select
    End Function

    ''' <summary>
    ''' Writes an XML representation of the passed List(Of AdAttribute) to the passed stream
    ''' </summary>
    ''' <param name="Attributes">The list of AD attributes to serialise</param>
    ''' <param name="StreamToWriteTo">The stream to write the XML contents to</param>
    ''' <remarks></remarks>
    Public Shared Sub ConvertListToXML(ByVal Attributes As List(Of AdAttribute), ByVal StreamToWriteTo As IO.Stream)
        ' XmlSerializer writes the public read/write properties of each item and skips XmlIgnore
        ' members; the DataMember markers play no part.
        Dim Serializer As New Xml.Serialization.XmlSerializer(GetType(List(Of AdAttribute)))
        Serializer.Serialize(StreamToWriteTo, Attributes)
    End Sub

    ''' <summary>
    ''' Reads in an instance of List(Of AdAttribute) via the passed file stream
    ''' </summary>
    ''' <param name="XmlFileStream"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertListFromXML(ByVal XmlFileStream As IO.Stream) As List(Of AdAttribute)
        Dim Serializer As New Xml.Serialization.XmlSerializer(GetType(List(Of AdAttribute)))
        ' Deserialization creates each AdAttribute through the parameterless constructor and then
        ' assigns its properties. The Type setter therefore runs, and a Custom attribute without a
        ' stored Guid receives a new one.
        Return DirectCast(Serializer.Deserialize(XmlFileStream), List(Of AdAttribute))
    End Function

    ''' <summary>
    ''' Reads and extracts a string value from a userParameters type string
    ''' </summary>
    ''' <param name="UserParametersText">The plain text user parameters value to read from</param>
    ''' <param name="PropertyName">The property to search for</param>
    ''' <returns>The read plain text value</returns>
    ''' <remarks></remarks>
    Public Shared Function GetUserParametersStringValue(ByVal UserParametersText As String, ByVal PropertyName As String) As String
        ' CStr leaves Nothing as Nothing, so a missing property gives Nothing rather than an empty
        ' string.
        Return CStr(GetUserParametersValue(UserParametersText, PropertyName, UserParametersType.String))
    End Function

    ''' <summary>
    ''' Gets attribute values from the MS custom user parameters AD attribute 
    ''' </summary>
    ''' <param name="UserParametersText">The raw userParameters attribute value</param>
    ''' <param name="PropertyName">userParameters uses a specific type of encoding where each 
    ''' property is preceeded by the property name.  This is the property 
    ''' whose value is to be looked for</param>
    ''' <param name="ValueType">As well as varying by attribute, the ValueType can also vary (as the 
    ''' value isn't set in the AD with the standard attribute modification method) between integer (32 bit and 
    ''' 8 bit) and string data</param>
    ''' <remarks></remarks>
    Private Shared Function GetUserParametersValue(ByVal UserParametersText As String, ByVal PropertyName As String, ByVal ValueType As UserParametersType) As Object
        ' Encoding.Unicode produces UTF-16 little-endian with two bytes per character, so
        ' character index i maps to byte index 2i. Every position computed below depends on that
        ' mapping.
        Dim UserParamBytes As Byte() = Encoding.Unicode.GetBytes(UserParametersText)
        Dim ArrayPosit As Integer
        ' The first occurrence of the name in the text is used; a name that does not occur returns
        ' Nothing before any byte is read.
        Dim PropertyPosit As Integer = UserParametersText.IndexOf(PropertyName)

        If PropertyPosit < 0 Then Return Nothing

        ' ValuePosit is the byte index just after the name: a 9-character name at character 20
        ' gives (20 + 9) * 2 = 58.
        Dim ValuePosit As Integer = (PropertyPosit + PropertyName.Length) * 2

        'Length is actually in the 4th byte (i.e. byte 3) from the beginning of the second section in terms of the array order, however this is 
        'then converted to the hex representation so actual array position is (Property position * 2) - 4
        Dim Length As UShort = Convert.ToUInt16(UserParamBytes(PropertyPosit * 2 - 4))
        ' With the name at character 20, the length comes from byte 20 * 2 - 4 = 36, the low byte
        ' of character 18. ArrayPosit counts output bytes, separately from ByteCount, which walks
        ' the input.
        ArrayPosit = 0

        ' For a 32-bit value, Length counts input bytes: Length 8 gives a 4-byte array filled from
        ' four input pairs, which BitConverter reads as a little-endian UInt32.
        If ValueType = UserParametersType.Integer32Bit Then
            'Integer - 32 bit (4 bytes)
            Dim ByteValue(CInt(Length / 2) - 1) As Byte
            Dim CharValue As String

            'Get the bytes
            For ByteCount As Integer = ValuePosit To ValuePosit + (Length - 1) Step 2
                ' Each step reads two consecutive bytes as two ASCII hex digits; for example,
                ' bytes &H31 and &H41 form "1A", which becomes &H1A.
                CharValue = Chr(UserParamBytes(ByteCount)) & Chr(UserParamBytes(ByteCount + 1))
                ByteValue(ArrayPosit) = CByte(Convert.ToInt32(CharValue, 16))
                ArrayPosit += 1
            Next

            'Convert the raw bytes to a 32 bit unsigned integer
            Return BitConverter.ToUInt32(ByteValue, 0)

        ElseIf ValueType = UserParametersType.Integer8Bit Then
            Throw New NotSupportedException("Reading 8 bit integer values from UserParameters attribute is currently not supported")

        ElseIf ValueType = UserParametersType.String Then
            ' For strings, the last pair of the value is a terminator and is dropped. Length 10
            ' gives a 4-byte array, and the loop reads four pairs, up to ValuePosit + 7.
            Dim ByteValue(CInt(Length / 2) - 2) As Byte
            Dim CharValue As String
            Dim IntValue As Integer

            'Get the bytes, skipping trailing 00 section that terminates string (as per MS docs on 
            'userParameters)
            For ByteCount As Integer = ValuePosit To ValuePosit + (Length - 3) Step 2
                CharValue = Chr(UserParamBytes(ByteCount)) & Chr(UserParamBytes(ByteCount + 1))
                ' Base-16 conversion throws FormatException for a pair that is not a valid hex
                ' number.
                IntValue = Convert.ToInt32(CharValue, 16)
                ByteValue(ArrayPosit) = CByte(IntValue)
                ArrayPosit += 1
            Next

            'Convert the raw bytes to a string
            Return System.Text.Encoding.ASCII.GetString(ByteValue)
        Else
            Throw New ArgumentException("Invalid value specified for ValueType argument", "ValueType")
        End If
    End Function

    ''' <summary>
    ''' Get a plain-text list of all attributes available for use in the Active Directory schema
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetAllAttributeNamesFromSchema(ByVal DomainName As String, ByVal Username As String, ByVal Password As String) As List(Of String)
        Dim ReturnList As New List(Of String)
        LogWriter.LogEvent("Attempting to get list of all available attributes from schema...")

        ' DomainInfo builds contexts first for the named domain and then for its forest, because
        ' the schema is reached through the Forest object; Using disposes both. FindAllProperties
        ' returns every schema attribute, and each name is added in collection order.
        Using DomainObject As Domain = Domain.GetDomain(DomainInfo.GetDomainContext(DomainName, Username, Password))
            Using ForestObject As Forest = Forest.GetForest(DomainInfo.GetForestContext(DomainObject.Forest.Name, Username, Password))

                Dim AllProperties As ReadOnlyActiveDirectorySchemaPropertyCollection = ForestObject.Schema.FindAllProperties

                For Each AdProperty As ActiveDirectorySchemaProperty In AllProperties
                    ' A failure reading one property's name is logged and skipped, so one bad
                    ' entry does not stop the list. If even the common name cannot be read, a
                    ' generic message is logged instead.
                    Try
                        ReturnList.Add(AdProperty.Name)
                    Catch ex As Exception
                        Try
                            LogWriter.LogEvent("Error getting LDAP name from attribute " & AdProperty.CommonName & " : " & ex.Message)
                        Catch exx As Exception
                            LogWriter.LogEvent("Unexpected error getting LDAP name or common name from attribute during schema lookup : " & exx.Message)
                        End Try
                    End Try
                Next

            End Using

        End Using

        Return ReturnList
    End Function

    ''' <summary>
    ''' Lookup attribute details from the schema for the attribute with the given LDAP name
    ''' </summary>
    ''' <param name="LdapName">The LDAP name of the attribute to lookup</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function LookupAttributeDetails(ByVal LdapName As String, ByVal DomainName As String, ByVal Username As String, ByVal Password As String) As AdAttribute
        Try
            ' Resolves the forest through the named domain, as GetAllAttributeNamesFromSchema
            ' does, then asks its schema for the single named attribute.
            Using DomainObject As Domain = Domain.GetDomain(DomainInfo.GetDomainContext(DomainName, Username, Password))
                Using ForestObject As Forest = Forest.GetForest(DomainInfo.GetForestContext(DomainObject.Forest.Name, Username, Password))

                    Using AdProperty As ActiveDirectorySchemaProperty = ForestObject.Schema.FindProperty(LdapName)
                        ' The initializer assigns Type before Guid, so the Type setter first
                        ' generates a GUID and the explicit NewGuid then replaces it. Either way,
                        ' each lookup produces a fresh UniqueId.
                        Dim NewAttribute As New AdAttribute With {.LdapName = LdapName, .Type = AttributeType.Custom, .Guid = System.Guid.NewGuid}

                        NewAttribute.IsMultiValued = Not AdProperty.IsSingleValued
                        ' Direct querying starts enabled and is switched off only for OctetString
                        ' syntax, whose values GetValue renders as hex strings.
                        NewAttribute.AllowDirectLdapQuery = True

                        ' Bool, DN, Int, Int64, Sid and OctetString syntaxes each get their own
                        ' value type. Every other syntax, including date syntaxes, becomes
                        ' PlainStringValue.
                        If AdProperty.Syntax = ActiveDirectorySyntax.Bool Then
                            NewAttribute.ValueType = AttributeValueType.BooleanValue

                        ElseIf AdProperty.Syntax = ActiveDirectorySyntax.DN Then
                            NewAttribute.ValueType = AttributeValueType.DistinguishedNameValue

                        ElseIf AdProperty.Syntax = ActiveDirectorySyntax.Int Then
                            NewAttribute.ValueType = AttributeValueType.IntegerValue

                        ElseIf AdProperty.Syntax = ActiveDirectorySyntax.Int64 Then
                            NewAttribute.ValueType = AttributeValueType.LargeIntegerValue

                        ElseIf AdProperty.Syntax = ActiveDirectorySyntax.Sid Then
                            NewAttribute.ValueType = AttributeValueType.SIDValue

                        ElseIf AdProperty.Syntax = ActiveDirectorySyntax.OctetString Then
                            NewAttribute.ValueType = AttributeValueType.ByteArrayValue
                            NewAttribute.AllowDirectLdapQuery = False

                        Else
                            NewAttribute.ValueType = AttributeValueType.PlainStringValue
                        End If

                        Return NewAttribute
                    End Using

                End Using
            End Using
        Catch ex As Exception
            ' Any failure, including an LDAP name the schema does not know, surfaces as an
            ' ApplicationException naming the attribute.
            Throw New ApplicationException("Error getting details for attribute " & LdapName & " from Active Directory schema: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns an AD attribute based on the passed system attribute type
    ''' </summary>
    ''' <param name="AttribType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FromType(ByVal AttribType As AttributeType) As AdAttribute
        ' AllGroupMembership is the first AttributeType member, so it equals the default value 0,
        ' and the code treats it as "no type specified".
        If AttribType = AttributeType.AllGroupMembership Then Throw New ArgumentException("No attribute type specified")

        ' Every type starts with AllowDirectLdapQuery True, and the cases switch it off where
        ' GetValue must compute the value. Setting Type here creates no GUID, because only Custom
        ' does that.
        Dim NewAttribute As New AdAttribute With {.AllowDirectLdapQuery = True, .Type = AttribType}

        With NewAttribute
            ' Cases with an empty body leave LdapName empty and ValueType and Category at Unknown.
            ' For those types GetValue skips the direct path, GetLdapQueryString throws, and
            ' AllowedOperators returns Nothing. Types with no Case at all, such as GPOName, reach
            ' the exception at the end.
            Select Case AttribType
                Case AttributeType.AccountExpires
                    .LdapName = "accountExpires"
                    .Category = AttributeCategory.Account
                    .DisplayName = "Expiration Date"
                    .ValueType = AttributeValueType.DateValue
                    ' The special-case flag keeps GetValue off its direct path so it can screen
                    ' the never-expires markers and adjust the date, while GetLdapQueryString
                    ' builds FILETIME filters for this type.
                    .DirectLdapQuerySpecialCase = True

                Case AttributeType.AllGroupMembers

                Case AttributeType.AllGroupMembership
                    .LdapName = "memberOf"
                    .AdditionalLdapAttributesRequired = New List(Of String) From {"distinguishedName", "primaryGroupId"}
                    .Category = AttributeCategory.GroupMembership
                    .DisplayName = "Group Membership (All)"
                    .LongRunning = True
                    .RequiresGlobalCatalog = True
                    .AllowDirectLdapQuery = False
                    .ValueType = AttributeValueType.DistinguishedNameValue
                    .IsMultiValued = True

                Case AttributeType.AllowLogOnTo
                    .LdapName = "userWorkstations"
                    .Category = AttributeCategory.Other
                    .DisplayName = "Allow Log On To"
                    .ValueType = AttributeValueType.PlainStringValue
                    .AllowDirectLdapQuery = False

                Case AttributeType.BadPasswordCount
                    .LdapName = "badPwdCount"
                    ' AdditionalLdapAttributesRequired names the extra properties to load
                    ' alongside LdapName; here that is badPasswordTime with badPwdCount.
                    .AdditionalLdapAttributesRequired = New List(Of String) From {"badPasswordTime"}
                    .Category = AttributeCategory.NonReplicated
                    .DisplayName = "Number Of Bad Password Logon Attempts"
                    ' NotReplicated and LongRunning are only recorded on the instance; GetValue
                    ' itself does not read either flag.
                    .NotReplicated = True
                    .LongRunning = True
                    .ValueType = AttributeValueType.IntegerValue
                    .AllowDirectLdapQuery = False

                Case AttributeType.BadPasswordTime
                    .LdapName = "badPasswordTime"
                    .Category = AttributeCategory.NonReplicated
                    .DisplayName = "Last Bad Password Logon Attempt Date"
                    .NotReplicated = True
                    .LongRunning = True
                    .ValueType = AttributeValueType.DateValue
                    .AllowDirectLdapQuery = False

                Case AttributeType.CannotChangePassword
                    ' An empty LdapName keeps this type off GetValue's direct path and makes
                    ' GetLdapQueryString reject it; the value comes from
                    ' DomainSearcher.UserCanChangePassword.
                    .LdapName = String.Empty
                    .Category = AttributeCategory.Account
                    .DisplayName = "User Cannot Change Password"
                    .ValueType = AttributeValueType.BooleanValue
                    .AllowDirectLdapQuery = False

                Case AttributeType.City
                    ' Plain text attributes like this keep direct querying on, so GetValue returns
                    ' the raw first value and GetLdapQueryString accepts every text operator.
                    .LdapName = "l"
                    .Category = AttributeCategory.Address
                    .DisplayName = "City"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.Cn
                    .LdapName = "cn"
                    .Category = AttributeCategory.General
                    .DisplayName = "Name"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.Company
                    .LdapName = "company"
                    .Category = AttributeCategory.Organization
                    .DisplayName = "Company"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.ContainsMemberFromExternalDomain

                Case AttributeType.Country
                    .LdapName = "co"
                    .Category = AttributeCategory.Address
                    .DisplayName = "Country"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.CreationDate
                    .LdapName = "whenCreated"
                    .Category = AttributeCategory.General
                    .AllowDirectLdapQuery = False
                    ' AllowDirectLdapQuery False combined with DirectLdapQuerySpecialCase True
                    ' means the value is parsed and converted to local time in GetValue, while
                    ' filters can still be built on whenCreated.
                    .DirectLdapQuerySpecialCase = True
                    .DisplayName = "Creation Date"
                    .ValueType = AttributeValueType.DateValue

                Case AttributeType.Custom

                Case AttributeType.Division
                    .LdapName = "division"
                    .Category = AttributeCategory.Organization
                    .DisplayName = "Division"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.Department
                    .LdapName = "department"
                    .Category = AttributeCategory.Organization
                    .DisplayName = "Department"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.Description
                    .LdapName = "description"
                    .Category = AttributeCategory.General
                    .DisplayName = "Description"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.DialInPermission
                    .LdapName = "msNPAllowDialin"
                    .Category = AttributeCategory.Other
                    .DisplayName = "Dial In Permissions"
                    .ValueType = AttributeValueType.DialInValue
                    ' DialInValue gives the Is/IsNot operator set, and GetValue returns one of
                    ' three texts rather than the stored Boolean.
                    .DirectLdapQuerySpecialCase = True
                    .AllowDirectLdapQuery = False

                Case AttributeType.DirectGroupMembership
                    .LdapName = "memberOf"
                    ' GetValue also resolves the primary group for this type, so primaryGroupID
                    ' and distinguishedName are listed to load with memberOf.
                    .AdditionalLdapAttributesRequired = New List(Of String) From {"primaryGroupID", "distinguishedName"}
                    .Category = AttributeCategory.GroupMembership
                    .LongRunning = True
                    .DisplayName = "Group Membership (Direct)"
                    .ValueType = AttributeValueType.DistinguishedNameValue
                    .IsMultiValued = True
                    ' Direct value reading is off, but the special-case flag lets
                    ' GetLdapQueryString build memberOf/primaryGroupId filters for Is, IsNot,
                    ' IsMemberOf and IsNotMemberOf.
                    .DirectLdapQuerySpecialCase = True
                    .AllowDirectLdapQuery = False
                    .RequiresGlobalCatalog = True

                Case AttributeType.DisplayName
                    .LdapName = "displayName"
                    .Category = AttributeCategory.General
                    .DisplayName = "Display Name"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.DistinguishedName
                    .LdapName = "distinguishedName"
                    .Category = AttributeCategory.General
                    .DisplayName = "Distinguished Name"
                    .ValueType = AttributeValueType.PlainStringValue
                    ' Both flags together send value reads to GetValue's built-in case.
                    ' AllowedPlainLdapOperators lists four operators (Is, IsNot, HasAnyValue,
                    ' HasNoValue), and AllowedOperators is not affected by that list.
                    .DirectLdapQuerySpecialCase = True
                    .AllowDirectLdapQuery = False
                    .AllowedPlainLdapOperators = New List(Of AdAttributeOperator) From {New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.Is), New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.IsNot), New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.HasAnyValue), New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.HasNoValue)}

                Case AttributeType.DisabledUserComputer
                    .LdapName = "userAccountControl"
                    ' accountExpires is listed as an extra attribute to load, but the value itself
                    ' comes only from the bit test on userAccountControl.
                    .AdditionalLdapAttributesRequired = New List(Of String) From {"accountExpires"}
                    .Category = AttributeCategory.Account
                    .DisplayName = "Disabled"
                    .ValueType = AttributeValueType.BooleanValue
                    .DirectLdapQuerySpecialCase = True
                    .AllowDirectLdapQuery = False

                Case AttributeType.DnsHostName
                    .LdapName = "dnsHostName"
                    .Category = AttributeCategory.General
                    .DisplayName = "DNS Host Name"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.DnsRecordExists
                    ' DnsHostName, DnsRecordExists and DnsTimeStamp all use dnsHostName. The last
                    ' two turn direct querying off, so GetValue performs the DNS lookup instead of
                    ' returning the name.
                    .LdapName = "dnsHostName"
                    .Category = AttributeCategory.General
                    .DisplayName = "DNS Record Exists"
                    .ValueType = AttributeValueType.BooleanValue
                    .AllowDirectLdapQuery = False

                Case AttributeType.DnsTimeStamp
                    .LdapName = "dnsHostName"
                    .Category = AttributeCategory.General
                    .DisplayName = "DNS Record Timestamp"
                    .ValueType = AttributeValueType.DateValue
                    .AllowDirectLdapQuery = False

                Case AttributeType.EmailAddress
                    .LdapName = "mail"
                    .Category = AttributeCategory.General
                    .DisplayName = "Email Address"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.EmployeeID
                    .LdapName = "employeeID"
                    .Category = AttributeCategory.General
                    .DisplayName = "Employee ID"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.ExchangeAlias
                    .LdapName = "mailNickname"
                    .Category = AttributeCategory.Exchange
                    .DisplayName = "Mailbox Alias"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.ExchangeAllSmtp
                    .LdapName = "proxyAddresses"
                    .Category = AttributeCategory.Exchange
                    .DisplayName = "All SMTP Addresses"
                    .ValueType = AttributeValueType.PlainStringValue
                    .IsMultiValued = True
                    ' proxyAddresses is multi-valued, but GetValue returns one joined string for
                    ' this type rather than a list.
                    .DirectLdapQuerySpecialCase = True
                    .AllowDirectLdapQuery = False

                Case AttributeType.ExchangeOwaEnabled
                    .LdapName = "protocolSettings"
                    ' Direct querying stays on, but the special-case flag keeps GetValue off its
                    ' direct path so the OWA rule applies. mailNickname is loaded too, because
                    ' that rule checks it.
                    .AdditionalLdapAttributesRequired = New List(Of String) From {"mailNickname"}
                    .Category = AttributeCategory.Exchange
                    .DisplayName = "OWA Enabled"
                    .ValueType = AttributeValueType.BooleanValue
                    .DirectLdapQuerySpecialCase = True

                Case AttributeType.ExchangeDeletedRetentionDays

                Case AttributeType.ExchangeDeletedRetentionUseDefaults

                Case AttributeType.ExchangeForwardTo
                    .LdapName = "altRecipient"
                    .Category = AttributeCategory.Exchange
                    .DisplayName = "Alternate Recipient (Forwarding)"
                    .ValueType = AttributeValueType.DistinguishedNameValue

                Case AttributeType.ExchangeHideFromGal
                    .LdapName = "msExchHideFromAddressLists"
                    .Category = AttributeCategory.Exchange
                    .DisplayName = "Hide From Address Lists"
                    ' A stored Boolean read straight from msExchHideFromAddressLists; a missing
                    ' value reads as False on the direct path.
                    .ValueType = AttributeValueType.BooleanValue

                Case AttributeType.ExchangeMailboxStore
                    .LdapName = "homeMDB"
                    .Category = AttributeCategory.Exchange
                    .DisplayName = "Mailbox Store"
                    .AllowDirectLdapQuery = False
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.ExchangePrimarySmtp
                    .LdapName = "proxyAddresses"
                    .Category = AttributeCategory.Exchange
                    .DisplayName = "Primary SMTP Address"
                    .ValueType = AttributeValueType.PlainStringValue
                    .DirectLdapQuerySpecialCase = True
                    .AllowDirectLdapQuery = False

                Case AttributeType.ExchangeStoragePreventSend

                Case AttributeType.ExchangeStoragePreventSendReceive

                Case AttributeType.ExchangeStorageUseDefaults

                Case AttributeType.ExchangeStorageWarning

                Case AttributeType.Fax
                    .LdapName = "facsimileTelephoneNumber"
                    .Category = AttributeCategory.Telephone
                    .DisplayName = "Fax Number"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.FirstName
                    .LdapName = "givenName"
                    .Category = AttributeCategory.General
                    .DisplayName = "First Name"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.GPOComputerVersion

                Case AttributeType.GPOFilePath

                Case AttributeType.GPOGUID

                Case AttributeType.GPOStatus

                Case AttributeType.GPOUserVersion

                Case AttributeType.GroupMembers
                    .LdapName = "objectSid"
                    .Category = AttributeCategory.General
                    .DisplayName = "Group Members (Direct)"
                    .ValueType = AttributeValueType.DistinguishedNameValue
                    .IsMultiValued = True
                    .LongRunning = True
                    .AllowDirectLdapQuery = False
                    .RequiresGlobalCatalog = True

                Case AttributeType.GroupMembersIndirect

                Case AttributeType.GroupNamePre2000

                Case AttributeType.GroupScope
                    .LdapName = "groupType"
                    .Category = AttributeCategory.General
                    .DisplayName = "Group Scope"
                    ' GroupScopeValue gives the Is/IsNot set, and GetValue translates the
                    ' groupType bits into "Global", "Domain Local" or "Universal".
                    .ValueType = AttributeValueType.GroupScopeValue
                    .AllowDirectLdapQuery = False

                Case AttributeType.GroupType

                Case AttributeType.GUID
                    ' The GUID is read as raw bytes and formatted by GetValue.
                    ' AllowedPlainLdapOperators lists the same four operators as for SID.
                    .LdapName = "objectGuid"
                    .Category = AttributeCategory.System
                    .DisplayName = "GUID"
                    .AllowDirectLdapQuery = False
                    .ValueType = AttributeValueType.PlainStringValue
                    .AllowedPlainLdapOperators = New List(Of AdAttributeOperator) From {New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.Is), New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.IsNot), New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.HasAnyValue), New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.HasNoValue)}

                Case AttributeType.HasGPOLinked

                Case AttributeType.HasThumbnailPhoto

                Case AttributeType.HomeDriveLetter
                    .LdapName = "homeDrive"
                    .Category = AttributeCategory.Profile
                    .DisplayName = "Home Folder Drive Letter"
                    ' DriveLetterValue limits AllowedOperators to HasAnyValue, HasNoValue, Is and
                    ' IsNot; the value itself is read directly.
                    .ValueType = AttributeValueType.DriveLetterValue

                Case AttributeType.HomeFolder
                    .LdapName = "homeDirectory"
                    .Category = AttributeCategory.Profile
                    .DisplayName = "Home Folder"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.HomePhone
                    .LdapName = "homePhone"
                    .Category = AttributeCategory.Telephone
                    .DisplayName = "Home Phone Number"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.IndirectGroupMembership
                    .LdapName = "memberOf"
                    .AdditionalLdapAttributesRequired = New List(Of String) From {"primaryGroupId", "distinguishedName"}
                    .Category = AttributeCategory.GroupMembership
                    .LongRunning = True
                    .DisplayName = "Group Membership (Indirect/Nested)"
                    .ValueType = AttributeValueType.DistinguishedNameValue
                    .IsMultiValued = True
                    .RequiresGlobalCatalog = True
                    .AllowDirectLdapQuery = False

                Case AttributeType.Initials
                    .LdapName = "initials"
                    .Category = AttributeCategory.General
                    .DisplayName = "Initials"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.IpPhone
                    .LdapName = "ipPhone"
                    .Category = AttributeCategory.Telephone
                    .DisplayName = "IP Phone"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.IsCriticalSystemObject
                    .LdapName = "isCriticalSystemObject"
                    .Category = AttributeCategory.System
                    .DisplayName = "Critical System Object"
                    .ValueType = AttributeValueType.BooleanValue

                Case AttributeType.IsDeleted
                    .LdapName = "isDeleted"
                    .Category = AttributeCategory.System
                    .DisplayName = "Deleted"
                    .ValueType = AttributeValueType.BooleanValue

                Case AttributeType.IsPrimaryGroup
                    ' The result comes from DomainSearcher.IsGroupUsedAsPrimaryGroup rather than
                    ' from objectSid's value.
                    .LdapName = "objectSid"
                    .Category = AttributeCategory.General
                    .DisplayName = "Is Primary Group"
                    .ValueType = AttributeValueType.BooleanValue
                    .LongRunning = True
                    .AllowDirectLdapQuery = False

                Case AttributeType.JobTitle
                    .LdapName = "title"
                    .Category = AttributeCategory.Organization
                    .DisplayName = "Job Title"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.LastKnownParent
                    .LdapName = "lastKnownParent"
                    .Category = AttributeCategory.System
                    .DisplayName = "Last Known Location (Deleted Objects)"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.LastLogon
                    .LdapName = "lastLogon"
                    ' LastLogon loads several account and time attributes in addition to
                    ' lastLogon. LastLogonDC below lists the same set without sAMAccountName.
                    .AdditionalLdapAttributesRequired = New List(Of String) From {"whenCreated", "sAMAccountName", "sAMAccountType", "lastLogon", "lastLogonTimeStamp", "pwdLastSet"}
                    .Category = AttributeCategory.NonReplicated
                    .LongRunning = True
                    .DisplayName = "Last Logon Date"
                    .ValueType = AttributeValueType.DateValue
                    .AllowDirectLdapQuery = False

                Case AttributeType.LastLogonDC
                    .LdapName = "lastLogon"
                    .AdditionalLdapAttributesRequired = New List(Of String) From {"whenCreated", "sAMAccountType", "lastLogon", "lastLogonTimeStamp", "pwdLastSet"}
                    .Category = AttributeCategory.NonReplicated
                    .LongRunning = True
                    .DisplayName = "Last Logon DC"
                    .ValueType = AttributeValueType.PlainStringValue
                    .AllowDirectLdapQuery = False

                Case AttributeType.LinkedGPONames

                Case AttributeType.LockedOut
                    ' LockedOut and LockoutDate share lockoutTime; only LockedOut also reads the
                    ' domain lockout duration.
                    .LdapName = "lockoutTime"
                    .Category = AttributeCategory.Account
                    .DisplayName = "Account Is Locked Out"
                    .ValueType = AttributeValueType.BooleanValue
                    .AllowDirectLdapQuery = False

                Case AttributeType.LockoutDate
                    .LdapName = "lockoutTime"
                    .Category = AttributeCategory.Account
                    .DisplayName = "Last Lockout Date"
                    .ValueType = AttributeValueType.DateValue
                    .AllowDirectLdapQuery = False

                Case AttributeType.LogonScript
                    .LdapName = "scriptPath"
                    .Category = AttributeCategory.Profile
                    .DisplayName = "Logon Script"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.ManagedObjects
                    .LdapName = "distinguishedName"
                    .Category = AttributeCategory.Organization
                    .DisplayName = "Managed Accounts"
                    .ValueType = AttributeValueType.DistinguishedNameValue
                    .IsMultiValued = True
                    .AllowDirectLdapQuery = False

                Case AttributeType.Manager
                    .LdapName = "manager"
                    ' Manager loads managedBy too, while the three Manager types below use
                    ' managedBy as LdapName and load manager. GetValue finds the DN through
                    ' DomainSearcher.GetManagerDistinguishedName for all four.
                    .AdditionalLdapAttributesRequired = New List(Of String) From {"managedBy"}
                    .Category = AttributeCategory.Organization
                    .DisplayName = "Manager"
                    .ValueType = AttributeValueType.DistinguishedNameValue
                    .AllowDirectLdapQuery = False

                Case AttributeType.ManagerDescription
                    .LdapName = "managedBy"
                    .AdditionalLdapAttributesRequired = New List(Of String) From {"manager"}
                    .Category = AttributeCategory.Organization
                    .DisplayName = "Manager Description"
                    .ValueType = AttributeValueType.DistinguishedNameValue
                    .AllowDirectLdapQuery = False

                Case AttributeType.ManagerLocation
                    .LdapName = "managedBy"
                    .AdditionalLdapAttributesRequired = New List(Of String) From {"manager"}
                    .Category = AttributeCategory.Organization
                    .DisplayName = "Manager Container"
                    .ValueType = AttributeValueType.DistinguishedNameValue
                    .AllowDirectLdapQuery = False

                Case AttributeType.ManagerObjectType
                    .LdapName = "managedBy"
                    .AdditionalLdapAttributesRequired = New List(Of String) From {"manager"}
                    .Category = AttributeCategory.Organization
                    .DisplayName = "Manager Account Type"
                    .ValueType = AttributeValueType.DistinguishedNameValue
                    .AllowDirectLdapQuery = False

                Case AttributeType.MobilePhone
                    .LdapName = "mobile"
                    .Category = AttributeCategory.Telephone
                    .DisplayName = "Mobile Phone Number"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.ModificationDate
                    .LdapName = "whenChanged"
                    .Category = AttributeCategory.General
                    .DirectLdapQuerySpecialCase = True
                    .AllowDirectLdapQuery = False
                    .DisplayName = "Modification Date"
                    .ValueType = AttributeValueType.DateValue

                Case AttributeType.MustChangePassword
                    ' pwdLastSet backs four types here: MustChangePassword, PasswordAge,
                    ' PasswordExpirationDate and PasswordLastChanged. Each computes its own result
                    ' in GetValue.
                    .LdapName = "pwdLastSet"
                    .Category = AttributeCategory.Account
                    .DisplayName = "Must Change Password"
                    .ValueType = AttributeValueType.BooleanValue
                    .AllowDirectLdapQuery = False
                    .AdditionalLdapAttributesRequired = New List(Of String) From {"userAccountControl"}

                Case AttributeType.Name
                    .LdapName = "name"
                    .Category = AttributeCategory.General
                    .DisplayName = "Name"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.Notes
                    .LdapName = "info"
                    .Category = AttributeCategory.General
                    .DisplayName = "Notes"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.NumberOfChildObjects

                Case AttributeType.NumberOfManagedObjects
                    .LdapName = "distinguishedName"
                    .Category = AttributeCategory.Organization
                    .DisplayName = "Number Of Managed Accounts"
                    .ValueType = AttributeValueType.DistinguishedNameValue
                    .AllowDirectLdapQuery = False

                Case AttributeType.NumberOfMembers
                    .LdapName = "objectSid"
                    .Category = AttributeCategory.GroupMembers
                    .DisplayName = "Number Of Direct Members"
                    .ValueType = AttributeValueType.IntegerValue
                    .AllowDirectLdapQuery = False
                    .LongRunning = True

                Case AttributeType.Office
                    .LdapName = "physicalDeliveryOfficeName"
                    .Category = AttributeCategory.General
                    .DisplayName = "Office"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.OperatingSystem
                    .LdapName = "operatingSystem"
                    .Category = AttributeCategory.General
                    .DisplayName = "Operating System"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.OperatingSystemVersionNumber
                    .LdapName = "operatingSystemVersion"
                    .Category = AttributeCategory.General
                    .DisplayName = "Operating System Version Number"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.ParentContainer
                    .LdapName = "distinguishedName"
                    .Category = AttributeCategory.General
                    .DisplayName = "Parent Container"
                    .ValueType = AttributeValueType.PlainStringValue
                    .AllowDirectLdapQuery = False

                Case AttributeType.PasswordAge
                    .LdapName = "pwdLastSet"
                    .Category = AttributeCategory.Account
                    .DisplayName = "Password Age (Days)"
                    .ValueType = AttributeValueType.IntegerValue
                    .AllowDirectLdapQuery = False

                Case AttributeType.PasswordExpirationDate
                    .LdapName = "pwdLastSet"
                    .AdditionalLdapAttributesRequired = New List(Of String) From {"userAccountControl"}
                    .Category = AttributeCategory.Account
                    .DisplayName = "Password Expiration Date"
                    .ValueType = AttributeValueType.DateValue
                    .AllowDirectLdapQuery = False

                Case AttributeType.PasswordLastChanged
                    .LdapName = "pwdLastSet"
                    .Category = AttributeCategory.Account
                    .DisplayName = "Password Last Changed"
                    .ValueType = AttributeValueType.DateValue
                    .AllowDirectLdapQuery = False
                    ' Of the four pwdLastSet types, only this one gets the special-case flag, so
                    ' it is the one GetLdapQueryString turns into FILETIME range filters.
                    .DirectLdapQuerySpecialCase = True

                Case AttributeType.PasswordNeverExpires
                    ' userAccountControl backs five flag types here. Each has direct querying off
                    ' and tests its own bit in GetValue.
                    .LdapName = "userAccountControl"
                    .Category = AttributeCategory.Account
                    .DisplayName = "Password Never Expires"
                    .ValueType = AttributeValueType.BooleanValue
                    .AllowDirectLdapQuery = False

                Case AttributeType.PasswordNotRequired
                    .LdapName = "userAccountControl"
                    .Category = AttributeCategory.Account
                    .DisplayName = "Password Not Required"
                    .ValueType = AttributeValueType.BooleanValue
                    .AllowDirectLdapQuery = False

                Case AttributeType.PingResponse
                    .LdapName = "dnsHostName"
                    .Category = AttributeCategory.General
                    .DisplayName = "Responds To Ping"
                    .ValueType = AttributeValueType.BooleanValue
                    .AllowDirectLdapQuery = False
                    .LongRunning = True

                Case AttributeType.PoBox
                    .LdapName = "postOfficeBox"
                    .Category = AttributeCategory.Address
                    .DisplayName = "P.O Box"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.PrimaryGroup
                    ' Stored as primaryGroupId but presented as a group. The special-case flag
                    ' lets Is and IsNot turn a group back into an ID through
                    ' DomainSearcher.GetPrimaryGroupLdapQuery.
                    .LdapName = "primaryGroupId"
                    .Category = AttributeCategory.GroupMembership
                    .DisplayName = "Primary Group"
                    .ValueType = AttributeValueType.DistinguishedNameValue
                    .LongRunning = True
                    .DirectLdapQuerySpecialCase = True
                    .AllowDirectLdapQuery = False

                Case AttributeType.PrinterComment

                Case AttributeType.PrinterDriverName

                Case AttributeType.PrinterLocation

                Case AttributeType.PrinterName

                Case AttributeType.PrinterPortName

                Case AttributeType.PrinterServerName

                Case AttributeType.PrinterShareName

                Case AttributeType.ProfilePath
                    .LdapName = "profilePath"
                    .Category = AttributeCategory.Profile
                    .DisplayName = "Profile Path"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.ProtectedFromDeletion
                    ' Empty LdapName, as for CannotChangePassword; the answer comes from
                    ' DomainSearcher.
                    .LdapName = String.Empty
                    .Category = AttributeCategory.System
                    .DisplayName = "Protected From Accidential Deletion"
                    .ValueType = AttributeValueType.BooleanValue
                    .AllowDirectLdapQuery = False

                Case AttributeType.RequireSmartCard
                    .LdapName = "userAccountControl"
                    .Category = AttributeCategory.Account
                    .DisplayName = "Smart Card Required For Logon"
                    .AllowDirectLdapQuery = False
                    .ValueType = AttributeValueType.BooleanValue

                Case AttributeType.ReversibleEncryption
                    .LdapName = "userAccountControl"
                    .Category = AttributeCategory.Account
                    .DisplayName = "Store Password Using Reversible Encryption"
                    .AllowDirectLdapQuery = False
                    .ValueType = AttributeValueType.BooleanValue

                Case AttributeType.SecurityGroupMembership

                Case AttributeType.ServicePack
                    .LdapName = "operatingSystemServicePack"
                    .Category = AttributeCategory.General
                    .DisplayName = "Service Pack"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.ShowInAdvancedViewOnly
                    .LdapName = "showInAdvancedViewOnly"
                    .Category = AttributeCategory.System
                    .DisplayName = "Show In Advanced View Only"
                    .ValueType = AttributeValueType.BooleanValue

                Case AttributeType.SID
                    .LdapName = "objectSid"
                    .Category = AttributeCategory.System
                    .DisplayName = "SID"
                    .ValueType = AttributeValueType.SIDValue
                    ' Filters convert text SIDs through DomainSearcher.GetSidLdapQuery, and direct
                    ' reading is off so that GetValue converts the binary value to a string.
                    .DirectLdapQuerySpecialCase = True
                    .AllowDirectLdapQuery = False
                    .AllowedPlainLdapOperators = New List(Of AdAttributeOperator) From {New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.Is), New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.IsNot), New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.HasAnyValue), New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.HasNoValue)}

                Case AttributeType.SIDHistory
                    .LdapName = "sidHistory"
                    .Category = AttributeCategory.System
                    .DisplayName = "SID History"
                    .ValueType = AttributeValueType.SIDValue
                    .DirectLdapQuerySpecialCase = True
                    .AllowDirectLdapQuery = False
                    ' GetValue returns all history SIDs as one string separated by "; " rather
                    ' than as a list.
                    .IsMultiValued = True
                    .AllowedPlainLdapOperators = New List(Of AdAttributeOperator) From {New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.Is), New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.IsNot), New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.HasAnyValue), New AdAttributeOperator(AdAttributeOperator.PropertyOperatorType.HasNoValue)}

                Case AttributeType.State
                    .LdapName = "st"
                    .Category = AttributeCategory.Address
                    .DisplayName = "State/Province"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.Street
                    .LdapName = "streetAddress"
                    .Category = AttributeCategory.Address
                    .DisplayName = "Street"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.Surname
                    .LdapName = "sn"
                    .Category = AttributeCategory.General
                    .DisplayName = "Surname"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.TelephoneNumber
                    .LdapName = "telephoneNumber"
                    .Category = AttributeCategory.Telephone
                    .DisplayName = "Telephone"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.TerminalServicesHomeFolderDriveLetter

                Case AttributeType.TerminalServicesHomeFolderPath
                    ' Four Terminal Services types share userParameters and extract different
                    ' named entries from it in GetValue. None can be used in a filter, because
                    ' direct querying is off and no special case is set.
                    .LdapName = "userParameters"
                    .Category = AttributeCategory.TerminalServices
                    .DisplayName = "TS/RDS Home Folder"
                    .ValueType = AttributeValueType.PlainStringValue
                    .AllowDirectLdapQuery = False

                Case AttributeType.TerminalServicesProfilePath
                    .LdapName = "userParameters"
                    .Category = AttributeCategory.TerminalServices
                    .DisplayName = "TS/RDS Profile Path"
                    .ValueType = AttributeValueType.PlainStringValue
                    .AllowDirectLdapQuery = False

                Case AttributeType.TerminalServicesRemoteControlEnabled
                    .LdapName = "userParameters"
                    .Category = AttributeCategory.TerminalServices
                    .DisplayName = "TS/RDS Remote Control Enabled"
                    .ValueType = AttributeValueType.BooleanValue
                    .AllowDirectLdapQuery = False

                Case AttributeType.TerminalServicesDenyLogon
                    .LdapName = "userParameters"
                    .Category = AttributeCategory.TerminalServices
                    .DisplayName = "TS/RDS Deny Logon"
                    .ValueType = AttributeValueType.BooleanValue
                    .AllowDirectLdapQuery = False

                Case AttributeType.Username
                    .LdapName = "userPrincipalName"
                    .Category = AttributeCategory.Account
                    .DisplayName = "Username"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.UsernamePre2000
                    .LdapName = "sAMAccountName"
                    .Category = AttributeCategory.Account
                    .DisplayName = "Username (pre 2000)"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.WebPage
                    .LdapName = "wWWHomePage"
                    .Category = AttributeCategory.General
                    .DisplayName = "Web Page"
                    .ValueType = AttributeValueType.PlainStringValue

                Case AttributeType.ZipCode
                    .LdapName = "postalCode"
                    .Category = AttributeCategory.Address
                    .DisplayName = "ZIP/Postal Code"
                    .ValueType = AttributeValueType.PlainStringValue

                Case Else
                    ' Any new AttributeType member needs a Case here before FromType can build it.
                    Throw New ApplicationException("Unrecognised attribute type " & AttribType.ToString)
            End Select
        End With

        Return NewAttribute
    End Function

    ''' <summary>
    ''' Compares the display name of the current attribute object to another
    ''' </summary>
    ''' <param name="other"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CompareTo(ByVal other As AdAttribute) As Integer Implements IComparable(Of AdAttribute).CompareTo
        ' String.Compare uses the current culture and is case-sensitive. A Nothing DisplayName
        ' sorts before any text.
        Try
            ' Sorting puts display names in ascending order. A null other throws inside the Try
            ' and is returned as -1.
            Return String.Compare(DisplayName, other.DisplayName)
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Checks whether the passed object is equal to the current one
    ''' </summary>
    ''' <param name="other"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function Equals(ByVal other As AdAttribute) As Boolean Implements IEquatable(Of AdAttribute).Equals
        ' Equality depends on UniqueId alone: built-ins of the same type are equal whatever their
        ' other properties, and custom attributes are equal only when their GUIDs match.
        If other Is Nothing Then Return False
        Return UniqueId = other.UniqueId
    End Function

    ''' <summary>
    ''' Unknown comes first, so a new attribute without a category shows "No Category".
    ''' </summary>
    Public Enum AttributeCategory
        Unknown
        General
        Account
        System
        Other
        NonReplicated
        GroupMembers
        GroupMembership
        Telephone
        Organization
        Address
        Exchange
        Custom
        Profile
        TerminalServices
    End Enum

    ''' <summary>
    ''' Unknown comes first, so an attribute whose ValueType was never set has no operators, and a
    ''' custom attribute of that kind is read as text.
    ''' </summary>
    Public Enum AttributeValueType
        Unknown
        DistinguishedNameValue 'String holding a distinguished name
        BooleanValue 'Boolean value such as on / off, yes / no, true / false
        ContainerValue 'String set to string value of container distinguished path
        DateValue 'Date value
        DriveLetterValue 'String holding the drive letter
        GroupScopeValue 'String holding the group scope
        GpoStatusValue
        PlainStringValue 'Any plain text value that doesn't fall into any of the above categories
        IntegerValue 'Number value
        DialInValue 'Value converted to plain text (Allow / Deny / Control via RAS as per UI)
        SIDValue 'SID
        LargeIntegerValue '8 byte long integer values
        ByteArrayValue 'Value is an array of bytes
    End Enum

    ''' <summary>
    ''' Numbers start at 1, so the default value 0 is not a member.
    ''' </summary>
    Public Enum GroupScopeValue
        DomainLocal = 1
        [Global] = 2
        Universal = 3
    End Enum

    ''' <summary>
    ''' Selects how GetUserParametersValue decodes a value; Integer8Bit is rejected there with
    ''' NotSupportedException.
    ''' </summary>
    Public Enum UserParametersType
        [String] = 1
        Integer32Bit = 2
        Integer8Bit = 3
    End Enum

    ''' <summary>
    ''' Three choices, matching the three texts GetValue returns for DialInPermission.
    ''' </summary>
    Public Enum DialInValue
        Allow = 1
        Deny = 2
        ControlViaRas = 3
    End Enum

    ''' <summary>
    ''' XmlSerializer and DataContractSerializer store member names as text, and built-in UniqueIds
    ''' use those names, so renaming a member breaks saved lists. Values are implicit and count from
    ''' 0 in declaration order, which makes AllGroupMembership the default value that FromType
    ''' rejects.
    ''' </summary>
    Public Enum AttributeType
        AllGroupMembership 'Complete (no account attribute yet created)
        AllGroupMembers
        AllowLogOnTo 'Complete
        AccountExpires 'Complete - can be searched for based on days (in last / in next), date (before / after / within the last / within the next) or unset
        BadPasswordCount 'Complete - can be searched on numerical value
        BadPasswordTime 'Complete - can be sorted by dates before / after etc
        CannotChangePassword
        City 'Complete
        Cn 'Complete
        Company 'Complete
        ContainsMemberFromExternalDomain
        Country 'Complete
        CreationDate 'Complete
        Custom 'Complete
        Department
        Description
        DialInPermission 'Complete
        DirectGroupMembership 'Complete
        DisabledUserComputer 'Complete
        DisplayName 'Complete
        DistinguishedName
        DistributionGroupMembership 'Complete
        Division 'Complete
        DnsHostName
        DnsRecordExists
        DnsTimeStamp
        EmailAddress 'Complete
        EmployeeID 'Complete
        ExchangeAlias 'Complete
        ExchangePrimarySmtp 'Complete
        ExchangeAllSmtp 'Complete
        ExchangeOwaEnabled 'Complete
        ExchangeMailboxStore
        ExchangeStorageUseDefaults 'Complete
        ExchangeStorageWarning 'Complete
        ExchangeStoragePreventSend 'Complete
        ExchangeStoragePreventSendReceive 'Complete
        ExchangeDeletedRetentionUseDefaults 'Complete
        ExchangeDeletedRetentionDays 'Complete
        ExchangeForwardTo 'Complete
        ExchangeHideFromGal 'Complete
        Fax 'Complete
        FirstName 'Complete
        GPOComputerVersion
        GPOFilePath
        GPOGUID
        GPOName
        GPOUserVersion
        GPOStatus
        GroupNamePre2000 'Complete
        GroupMembers 'Complete
        GroupMembersIndirect
        GroupScope 'Complete
        GroupType 'Complete
        GUID
        HasGPOLinked
        HasThumbnailPhoto
        HomeDriveLetter
        HomeFolder 'Complete
        HomePhone 'Complete
        IndirectGroupMembership 'Complete
        Initials 'Complete
        IpPhone 'Complete
        IsCriticalSystemObject 'Complete
        IsDeleted 'Complete
        IsPrimaryGroup 'Complete
        JobTitle 'Complete
        LastKnownParent
        LastLogon 'Complete
        LastLogonDC 'Complete
        LinkedGPONames
        LockedOut 'Complete
        LockoutDate 'Complete
        LogonScript 'Complete
        ManagedObjects 'Complete
        Manager 'Complete
        ManagerLocation 'Complete
        ManagerObjectType 'Complete
        ManagerDescription
        MobilePhone 'Complete
        ModificationDate 'Complete
        MustChangePassword 'Complete
        Name 'Complete
        Notes 'Complete
        NumberOfChildObjects
        NumberOfManagedObjects 'Complete
        NumberOfMembers
        Office 'Complete
        OperatingSystem 'Complete
        OperatingSystemVersionNumber 'Complete
        ParentContainer 'Complete
        PasswordAge 'Complete
        PasswordExpirationDate 'Complete
        PasswordLastChanged 'Complete
        PasswordNeverExpires 'Complete
        PasswordNotRequired 'Complete
        PingResponse 'Complete
        PoBox 'Complete
        PrimaryGroup 'Complete
        PrinterComment
        PrinterDriverName
        PrinterLocation
        PrinterName
        PrinterPortName
        PrinterServerName
        PrinterShareName
        ProfilePath 'Complete
        ProtectedFromDeletion
        RequireSmartCard 'Complete
        ReversibleEncryption 'Complete
        SecurityGroupMembership
        ServicePack 'Complete
        SID
        SIDHistory 'Complete
        ShowInAdvancedViewOnly 'Complete
        State 'Complete
        Street 'Complete
        Surname 'Complete
        TelephoneNumber 'Complete
        TerminalServicesProfilePath
        TerminalServicesHomeFolderPath
        TerminalServicesHomeFolderDriveLetter
        TerminalServicesRemoteControlEnabled
        TerminalServicesDenyLogon
        Username 'Complete
        UsernamePre2000 'Complete
        WebPage
        ZipCode 'Complete
    End Enum
End Class
