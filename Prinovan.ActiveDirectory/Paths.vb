Imports System.Text
Imports Prinovan.ActiveDirectory.DomainInfo

Public Class Paths

#Region " Public Shared Methods "

#Region " Active Directory Path / Object Naming"

    ''' <summary>
    ''' Replaces the DN special chars in the given path. If given a fully qualified LDAP
    ''' path, this function will only translate the special chars within the DN itself and
    ''' leave the LDAP server designation intact.
    ''' </summary>
    ''' <param name="OriginalString">A fully qualified LDAP path or a DN.</param>
    ''' <returns>a DN or a valid LDAP path for use with the ADSI provider in .NET/COM.</returns>
    ''' <remarks></remarks>
    Public Shared Function RemoveDnSpecialChars(OriginalString As String) As String
        ' Each escape pair is replaced on its own. Hex escapes such as \2C are left unchanged.
        Return OriginalString.Replace("\\", "\").
            Replace("\,", ",").
            Replace("\+", "+").
            Replace("\""", """").
            Replace("\<", "<").
            Replace("\>", ">").
            Replace("\;", ";").
            Replace("\=", "=").
            Replace("\#", "#")
    End Function

    ''' <summary>
    ''' Replaces the DN special chars in the given path. If given a fully qualified LDAP
    ''' path, this function will only translate the special chars within the DN itself and
    ''' leave the LDAP server designation intact.
    ''' </summary>
    ''' <param name="DistinguishedName"></param>
    ''' <returns>a DN or a valid LDAP path for use with the ADSI provider in .NET/COM.</returns>
    ''' <remarks></remarks>
    Public Shared Function ReplaceDnSpecialChars(ByVal DistinguishedName As String) As String
        ' The backslash must be doubled first, or the backslashes added for the other characters
        ' would be doubled too. Every comma and equals sign is escaped, so pass a single value,
        ' not a whole DN: "CN=x" becomes "CN\=x".
        Return DistinguishedName.Replace("\", "\\").
            Replace(",", "\,").
            Replace("+", "\+").
            Replace("""", "\""").
            Replace("<", "\<").
            Replace(">", "\>").
            Replace(";", "\;").
            Replace("=", "\=").
            Replace("#", "\#")
    End Function

    ''' <summary>
    ''' Replaces the DN special chars in the given path. If given a fully qualified LDAP
    ''' path, this function will only translate the special chars within the DN itself and
    ''' leave the LDAP server designation intact.
    ''' </summary>
    ''' <param name="DistinguishedName"></param>
    ''' <returns>a DN or a valid LDAP path for use with the ADSI provider in .NET/COM.</returns>
    ''' <remarks></remarks>
    Public Shared Function ReplaceDnSpecialChars(ByVal DistinguishedName As String, AdsiSafe As Boolean) As String
        ' AdsiSafe also escapes "/", which ADSI paths use as a separator.
        If AdsiSafe Then Return ReplaceDnSpecialChars(DistinguishedName).Replace("/", "\/")
        Return ReplaceDnSpecialChars(DistinguishedName)
    End Function

    ''' <summary>
    ''' The backslash goes first so the escapes added later are not escaped again. "*" is escaped so
    ''' text from the caller cannot act as a wildcard. Example: "a*b" becomes "a\2Ab".
    ''' </summary>
    Public Shared Function ReplaceLdapFilterValueSpecialChars(ByVal OriginalString As String) As String
        Return OriginalString.Replace("\", "\5C").
            Replace(",", "\2C").
            Replace("+", "\2B").
            Replace("""", "\22").
            Replace("<", "\3C").
            Replace(">", "\3E").
            Replace(";", "\3B").
            Replace("=", "\3D").
            Replace("/", "\2F").
            Replace("*", "\2A").
            Replace("(", "\28").
            Replace(")", "\29")
    End Function

#End Region

    ''' <summary>
    ''' Takes a distinguished name typically in the form;
    ''' CN=object,OU=container,OU=container,DC=sub,DC=domain,DC=tld
    ''' and transforms it into an equivalent domain name following DNS naming
    ''' standards e.g. sub.domain.tld.
    ''' </summary>
    ''' <param name="DistinguishedName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDomainFromDistinguishedName(DistinguishedName As String) As String
        ' Example: "CN=a,OU=b,DC=sub,DC=corp,DC=tld" gives "sub.corp.tld". The match on "DC=" is
        ' case-sensitive, so a DN without an upper-case "DC=" is returned unchanged.
        If String.IsNullOrEmpty(DistinguishedName) Then
            Return String.Empty
        Else
            Dim index As Integer = DistinguishedName.IndexOf("DC=")
            If index > -1 Then
                ' The inserted comma lets the first "DC=" match ",DC=" like the rest.
                Dim dnsName As String = DistinguishedName.Substring(index).Insert(0, ",").Replace(",DC=", ".")
                Return dnsName.Trim("."c)
            Else
                Return DistinguishedName
            End If
        End If
    End Function

    Public Shared Function GetCnFromDistinguishedName(ByVal DistinguishedName As String) As String
        If String.IsNullOrEmpty(DistinguishedName) Then
            Return String.Empty
        End If
        If DistinguishedName.StartsWith("LDAP://", StringComparison.OrdinalIgnoreCase) Then
            DistinguishedName = DistinguishedName.Remove(0, 7)
        End If
        'if there is no OU= or CN= then this is a path to a domain.
        'convert it to DNS format and send it back.
        If (DistinguishedName.StartsWith("DC=", StringComparison.OrdinalIgnoreCase) AndAlso Not DistinguishedName.Contains(",CN=")) AndAlso Not DistinguishedName.Contains(",OU=") Then Return DistinguishedName.Remove(0, 3).Replace(",DC=", ".")
        ' Assumes a three-character type prefix such as CN= or OU=.
        Dim LocalLDAP As String = DistinguishedName.Remove(0, 3)
        ' With no unescaped comma the whole value is kept.
        Dim SearchIndex As Integer = LocalLDAP.Length
        For index As Integer = 1 To LocalLDAP.Length - 1
            If LocalLDAP(index) = ","c Then
                ' An escaped comma belongs to the value, not the RDN boundary.
                If LocalLDAP(index - 1) = "\"c Then Continue For
                SearchIndex = index
                Exit For
            End If
        Next
        LocalLDAP = LocalLDAP.Remove(SearchIndex)
        Return RemoveDnSpecialChars(LocalLDAP)
    End Function

    Public Shared Function GetCnFromDistinguishedNameAsDistinguishedName(ByVal DistinguishedName As String) As String
        If String.IsNullOrEmpty(DistinguishedName) Then
            Return String.Empty
        End If
        Dim LocalDN As String = DistinguishedName.Replace("LDAP://", String.Empty)
        Dim SearchIndex As Integer = LocalDN.Length
        For index As Integer = 1 To LocalDN.Length - 1
            If LocalDN(index) = ","c Then
                If LocalDN(index - 1) = "\"c Then Continue For
                SearchIndex = index
                Exit For
            End If
        Next
        LocalDN = LocalDN.Remove(SearchIndex)
        Return LocalDN
    End Function

    ''' <summary>
    ''' Gets the first node in a distinguished name string after a specified index & returns
    ''' return the position of the comma found starting at the new startindex so that
    ''' this method can be recursively called to iterate through the distinguished
    ''' name to retrieve nodes.
    ''' </summary>
    ''' <param name="StartIndex"></param>
    ''' <param name="DistinguishedName"></param>
    ''' <param name="OutLastIndex"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetNodeAtIndexFromDn(StartIndex As Integer, DistinguishedName As String, ByRef OutLastIndex As Integer) As String
        ' Call it first with StartIndex 0, then pass the returned OutLastIndex as the next
        ' StartIndex. Example: for "CN=a,OU=b\,c,DC=x", start 0 gives "CN=a" and OutLastIndex 5.
        ' Start 5 gives "OU=b\,c" and OutLastIndex 13.
        If String.IsNullOrEmpty(DistinguishedName) Then
            Return String.Empty
        End If
        Dim CommaIndex As Integer = DistinguishedName.IndexOf(","c, StartIndex)
        ' When no unescaped comma follows StartIndex, the last node is returned and OutLastIndex
        ' is set to the DN's length.
        If CommaIndex = -1 Then
            OutLastIndex = DistinguishedName.Length
            Return DistinguishedName.Substring(StartIndex)
        End If
        Do While DistinguishedName(CommaIndex - 1) = "\"c
            CommaIndex = DistinguishedName.IndexOf(","c, CommaIndex + 1)
            If CommaIndex = -1 Then
                OutLastIndex = DistinguishedName.Length
                Return DistinguishedName.Substring(StartIndex)
            End If
        Loop
        OutLastIndex = CommaIndex + 1
        Return DistinguishedName.Substring(StartIndex, CommaIndex - StartIndex)
    End Function

    ''' <summary>
    ''' Gets the parent container of the given LDAP path and returns it as a dn.
    ''' </summary>
    ''' <param name="FullDistinguishedName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetParentContainerFromPathAsDistinguishedName(FullDistinguishedName As String) As String
        ' Returns everything after the first unescaped comma with escaping kept. Example:
        ' "CN=a\,b,OU=c,DC=x" gives "OU=c,DC=x".
        If String.IsNullOrWhiteSpace(FullDistinguishedName) Then
            Return String.Empty
        End If
        ' With no unescaped comma the parent is empty.
        Dim FirstCommaIndex As Integer = FullDistinguishedName.Length - 1
        For index = 1 To FullDistinguishedName.Length - 1
            If FullDistinguishedName(index) = ","c Then
                If FullDistinguishedName(index - 1) = "\"c Then
                    Continue For
                Else
                    FirstCommaIndex = index
                    Exit For
                End If
            End If
        Next
        Return FullDistinguishedName.Substring(FirstCommaIndex + 1)
    End Function

    ''' <summary>
    ''' Gets the parent container path of the given LDAP path, for example
    ''' CN=object,OU=Child Container,OU=Parent Container,DC=sub,DC=domain,DC=tld will become "Child Container/Parent Container/sub.domain.tld"
    ''' </summary>
    ''' <param name="FullDistinguishedName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetParentContainerFromPath(FullDistinguishedName As String) As String
        ' Escaped commas are carried into the builder as "\," and unescaped only at the end, so
        ' they are not taken as separators. Parent CN= components also become path segments.
        If String.IsNullOrWhiteSpace(FullDistinguishedName) Then
            Return String.Empty
        End If
        Dim ContainerDnsIndex As Integer = 0
        Dim SB As New StringBuilder
        Dim FirstDcCommaIndex As Integer = 0
        For index = 1 To FullDistinguishedName.Length - 1
            If FullDistinguishedName(index) = ","c Then
                If FullDistinguishedName(index - 1) = "\"c Then
                    Continue For
                Else
                    FirstDcCommaIndex = index
                    Exit For
                End If
            End If
        Next
        'if there is no OU or CN then this is a path to a domain.
        'convert it to DNS format and send it back.
        If FullDistinguishedName.Substring(FirstDcCommaIndex).StartsWith(",DC=") AndAlso FullDistinguishedName.IndexOf(",CN=", FirstDcCommaIndex) <= -1 Then
            ' Skips the comma and "DC=". Example: "OU=x,DC=a,DC=b" gives "a.b". The ",DC=" test is
            ' case-sensitive.
            SB.Append(FullDistinguishedName.Remove(0, FirstDcCommaIndex + 4).Replace(",DC=", "."))
        Else
            'otherwise they specified a parent container on the path
            'find the COMMA which ends the last OU= parent container
            FirstDcCommaIndex += 4
            ' Starts after the first comma plus a three-character prefix such as "OU=", so the
            ' parent's value is the first thing copied.
            For index = FirstDcCommaIndex To FullDistinguishedName.Length - 1
                If FullDistinguishedName(index) = ","c Then
                    If FullDistinguishedName(index - 1) = "\"c Then
                        'this comma is escaped so keep it
                        SB.Append(FullDistinguishedName(index))
                    Else
                        ' A ",DC=" ends the container part only when no ",CN=" follows it.
                        ' Otherwise it is treated as another path segment.
                        If (FullDistinguishedName(index + 1) = "D"c AndAlso FullDistinguishedName(index + 2) = "C"c AndAlso FullDistinguishedName(index + 3) = "="c) AndAlso FullDistinguishedName.IndexOf(",CN=", index) <= -1 Then
                            ContainerDnsIndex = index + 4
                            Exit For
                        Else
                            SB.Append("/")
                            ' Together with the loop step, this skips the next three-character
                            ' type prefix, so the next character read is that component's value.
                            index += 3
                        End If
                    End If
                Else
                    SB.Append(FullDistinguishedName(index))
                End If
            Next
            ' Appends the domain part in dotted form after a final slash.
            SB.Append("/" & FullDistinguishedName.Remove(0, ContainerDnsIndex).Replace(",DC=", "."))
        End If
        ' Unescaping happens last so escaped commas copied above stay distinct from separators.
        Return RemoveDnSpecialChars(SB.ToString)
    End Function

    ''' <summary>
    ''' Builds an LDAP filter capable of searching for objects of the given type.
    ''' </summary>
    ''' <param name="Type"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetLdapFilterFromObjectType(Type As AdObjectType) As String
        ' Managed and group managed service accounts share the computer samAccountType, so they
        ' are excluded explicitly from Computer. Unsupported types throw NotImplementedException.
        Select Case Type
            Case AdObjectType.Computer
                Return "(&(samAccountType=805306369)(!objectClass=msDS-GroupManagedServiceAccount)(!objectClass=msDS-ManagedServiceAccount))"
            Case AdObjectType.Group
                Return "(objectClass=group)"
            Case AdObjectType.User
                Return "(samAccountType=805306368)"
            Case AdObjectType.ManagedServiceAccount
                Return "(objectClass=msDS-ManagedServiceAccount)"
            Case AdObjectType.GroupManagedServiceAccount
                Return "(objectClass=msDS-GroupManagedServiceAccount)"
            Case AdObjectType.Contact
                Return "(objectClass=contact)"
            Case AdObjectType.WellKnown
                Return "(objectClass=foreignSecurityPrincipal)"
            Case Else
                Throw New NotImplementedException("Unsupported AD object type")
        End Select
    End Function

    ''' <summary>
    ''' Builds an LDAP filter capable of searching for an object based on the given name.
    ''' </summary>
    ''' <param name="Name">The name of the user, group or computer object to look for.</param>
    ''' <param name="Type"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetLdapFilterFromObjectType(Name As String, Type As AdObjectType) As String
        ' Name is escaped first, so "*", "(" and ")" in it match literally. Each term is wrapped
        ' in "*...*" for a substring match. A Nothing Name throws.
        Dim cleanName As String = ReplaceLdapFilterValueSpecialChars(Name)
        Select Case Type
            Case AdObjectType.Computer
                Return "(&(samAccountType=805306369)(cn=*" & cleanName & "*)(!objectClass=msDS-GroupManagedServiceAccount)(!objectClass=msDS-ManagedServiceAccount))"
            Case AdObjectType.Group
                Return "(&(objectClass=group)(cn=*" & cleanName & "*))"
            Case AdObjectType.User
                ' Users match on sAMAccountName, cn or displayName.
                Return "(&(samAccountType=805306368)(|(sAMAccountName=*" & cleanName & "*)(cn=*" & cleanName & "*)(displayName=*" & cleanName & "*)))"
            Case AdObjectType.ManagedServiceAccount
                Return "(&(objectClass=msDS-ManagedServiceAccount)(|(sAMAccountName=*" & cleanName & "*)(name=*" & cleanName & "*)))"
            Case AdObjectType.GroupManagedServiceAccount
                Return "(&(objectClass=msDS-GroupManagedServiceAccount)(|(sAMAccountName=*" & cleanName & "*)(name=*" & cleanName & "*)))"
            Case AdObjectType.Contact
                Return "(&(objectClass=contact)(|(cn=*" & cleanName & "*)(displayName=*" & cleanName & "*)))"
            Case AdObjectType.WellKnown
                Return "(&(objectClass=foreignSecurityPrincipal)(cn=*" & cleanName & "*))"
            Case Else
                Throw New NotImplementedException("Unsupported AD object type")
        End Select
    End Function

    ''' <summary>
    ''' Builds the LDAP Date string from a DateTime instance.
    ''' </summary>
    ''' <param name="OriginalDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetLdapDateString(OriginalDate As Date) As String
        ' Produces "yyyyMMdd000000.0Z" with the time fixed at midnight. The Date's own components
        ' are used as given: Kind is ignored and there is no UTC conversion.
        Dim SB As New StringBuilder
        SB.Append(OriginalDate.Year.ToString)
        SB.Append(OriginalDate.Month.ToString.PadLeft(2, "0"c))
        SB.Append(OriginalDate.Day.ToString.PadLeft(2, "0"c))
        SB.Append("000000.0Z")
        Return SB.ToString
    End Function

#End Region

End Class
