''' <summary>
''' Provides functionality related to AD integrated DNS Zones.
''' </summary>
''' <remarks></remarks>
Public Class IntegratedDnsZone

#Region " Enum - Dns Replication Types "

    ''' <summary>
    ''' Enumerates the different types of active directory integrated dns zones.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum DnsZoneReplicationType
        Unknown = 0
        DomainWide = 1
        ForestWide = 2
    End Enum

#End Region

#Region " Private Shared Fields "

    ''' <summary>
    ''' The timestamp occupies bytes 20 to 23 of the record, which is why at least 24 bytes are
    ''' required.
    ''' </summary>
    Private Const TimeStampByteOffset As Integer = 20

    ''' <summary>
    ''' Record timestamps count whole hours from this base.
    ''' </summary>
    Private Shared BaseDate As Date = Date.Parse("1601,01,01")

#End Region

#Region " Public Shared Methods "

    ''' <summary>
    ''' Extracts and returns the raw timestamp from an active directory integrated DNS record.
    ''' </summary>
    ''' <param name="DnsRecord">The byte array containing the dns record. Must be 24 bytes at minimum.</param>
    ''' <returns>Returns a Date structure representing the date when the record was last modified.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetTimeStamp(ByVal DnsRecord As Byte()) As Date
        ' A Nothing array fails here with a NullReferenceException, not an ArgumentException.
        If DnsRecord.Length < 24 Then
            Throw New ArgumentException("DNS record structure was not in the expected format. Must be at least 24 bytes long")
        End If
        Try
            Dim RawTimeStamp As Integer = BitConverter.ToInt32(DnsRecord, TimeStampByteOffset)
            ' A raw value of 24 adds one day to the base. BaseDate has Kind Unspecified, so
            ' ToLocalTime treats the sum as UTC.
            Return BaseDate.AddHours(RawTimeStamp).ToLocalTime
        Catch ex As Exception
            ' Only the message text of the original error is kept.
            Throw New ApplicationException("Error getting timestamp from DNS record: " & ex.Message)
        End Try
    End Function

#End Region

End Class
