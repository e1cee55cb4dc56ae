Imports System.IO
Imports Prinovan.ActiveDirectory
Imports Prinovan.ActiveDirectory.DomainInfo
Imports Xunit

''' <summary>
''' The tests call the Prinovan.ActiveDirectory helpers directly and check their exact string
''' output, so a change to any format must be made here as well.
''' </summary>
Public Class ActiveDirectoryTests

    <Fact>
    Public Sub DnSpecialCharsAreEscapedAndUnescaped()
        Dim Escaped As String = Paths.ReplaceDnSpecialChars("Smith, John\#1=a/b")
        ' Comma, backslash, hash and equals are each escaped with a backslash; the slash is left
        ' alone by the one-argument call.
        Assert.Equal("Smith\, John\\\#1\=a/b", Escaped)
        Assert.Equal("Smith, John\#1=a/b", Paths.RemoveDnSpecialChars(Escaped))
        Assert.Equal("a\,b/c", Paths.ReplaceDnSpecialChars("a,b/c", False))
        ' Passing True also escapes the slash, as ADsPath strings need.
        Assert.Equal("a\,b\/c", Paths.ReplaceDnSpecialChars("a,b/c", True))
        ' The container picker names each node by its first RDN, unescaped.
        Assert.Equal("Smith, John", Paths.GetCnFromDistinguishedName("LDAP://CN=Smith\, John,OU=Staff,DC=corp,DC=tld"))
        ' A DN made only of DC parts comes back as its components joined with dots.
        Assert.Equal("corp.tld", Paths.GetCnFromDistinguishedName("DC=corp,DC=tld"))
    End Sub

    ''' <summary>
    ''' The mailbox store column reads a DN node by node, up to its last one.
    ''' </summary>
    <Fact>
    Public Sub DistinguishedNamesAreReadNodeByNode()
        Dim Dn As String = "CN=Store,CN=Group\, One,O=Org"
        Dim Index As Integer = 0
        ' The same variable is passed as the start and the by-reference end, so each call resumes
        ' where the previous one stopped; the escaped comma in "Group\, One" does not split a
        ' node.
        Assert.Equal("CN=Store", Paths.GetNodeAtIndexFromDn(Index, Dn, Index))
        Assert.Equal("CN=Group\, One", Paths.GetNodeAtIndexFromDn(Index, Dn, Index))
        Assert.Equal("O=Org", Paths.GetNodeAtIndexFromDn(Index, Dn, Index))
        ' After the last node, the end index equals the DN's length.
        Assert.Equal(Dn.Length, Index)
    End Sub

    ''' <summary>
    ''' whenCreated holds generalized time, so both bounds of the window are written in it.
    ''' </summary>
    <Fact>
    Public Sub DateWindowsOnGeneralizedTimeAttributesUseGeneralizedTime()
        Dim Midnight = Function(Day As Date) Day.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & "000000.0Z"
        ' For WithinTheLast with a value of 7, the upper bound is today's midnight and the lower
        ' bound is midnight seven days earlier.
        Assert.Equal("(&(whenCreated<=" & Midnight(Today) & ")(whenCreated>=" & Midnight(Today.AddDays(-7)) & "))",
                     AdAttribute.FromType(AdAttribute.AttributeType.CreationDate).GetLdapQueryString(7, AdAttributeOperator.PropertyOperatorType.WithinTheLast, Nothing))
    End Sub

    <Fact>
    Public Sub LdapFiltersFollowTheObjectType()
        Assert.Equal("(objectClass=foreignSecurityPrincipal)", Paths.GetLdapFilterFromObjectType(AdObjectType.WellKnown))
        Assert.Equal("(&(objectClass=foreignSecurityPrincipal)(cn=*Everyone*))", Paths.GetLdapFilterFromObjectType("Everyone", AdObjectType.WellKnown))
        ' The search term is wrapped in wildcards, and *, ( and ) are hex-escaped as \2A, \28 and
        ' \29.
        Assert.Equal("(&(objectClass=group)(cn=*a\2A\28b\29*))", Paths.GetLdapFilterFromObjectType("a*(b)", AdObjectType.Group))
        Assert.Contains("(samAccountType=805306368)", Paths.GetLdapFilterFromObjectType("jsmith", AdObjectType.User))
        ' Types without a mapping throw rather than return an empty filter.
        Assert.Throws(Of NotImplementedException)(Function() Paths.GetLdapFilterFromObjectType(AdObjectType.OrgUnit))
    End Sub

    <Fact>
    Public Sub AttributeListIsSavedAndLoadedAsXml()
        Dim Custom As New AdAttribute With {.Type = AdAttribute.AttributeType.Custom, .LdapName = "extensionAttribute1", .DisplayName = "Extension 1"}
        Dim Attributes As New List(Of AdAttribute) From {AdAttribute.FromType(AdAttribute.AttributeType.DistinguishedName), Custom}
        Dim Loaded As List(Of AdAttribute)
        Using Stream As New MemoryStream
            AdAttribute.ConvertListToXML(Attributes, Stream)
            ' Writing leaves the stream at its end, so it must be rewound before reading.
            Stream.Position = 0
            Loaded = AdAttribute.ConvertListFromXML(Stream)
        End Using
        ' This comparison relies on AdAttribute's own equality, so the loaded list must match item
        ' by item.
        Assert.Equal(Attributes, Loaded)
        Assert.Equal("distinguishedName", Loaded(0).LdapName)
        Assert.Equal(4, Loaded(0).AllowedPlainLdapOperators.Count)
        Assert.Equal(Custom.Guid, Loaded(1).Guid)
        Assert.Equal("Extension 1", Loaded(1).DisplayName)
    End Sub

    <Fact>
    Public Sub AttributesSortByDisplayNameAscending()
        Dim Attributes As New List(Of AdAttribute) From {AdAttribute.FromType(AdAttribute.AttributeType.Description),
                                                         AdAttribute.FromType(AdAttribute.AttributeType.Department),
                                                         AdAttribute.FromType(AdAttribute.AttributeType.DisplayName)}
        Attributes.Sort()
        ' Display names sort ordinally: "Description" comes before "Display Name" because e
        ' precedes i.
        Assert.Equal({"Department", "Description", "Display Name"}, Attributes.Select(Function(a) a.DisplayName))
    End Sub

End Class
