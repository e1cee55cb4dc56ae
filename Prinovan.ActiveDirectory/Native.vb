Imports System.Runtime.InteropServices

''' <summary>
''' Provides structures and interfaces for communicating with
''' native objects in COM land.
''' </summary>
''' <remarks></remarks>
Public Class Native

#Region " Interface - IADsLargeInteger "

    ''' <summary>
    ''' Represents the IADsLargeInteger COM interface.
    ''' </summary>
    ''' <remarks></remarks>
    <ComImport()>
    <GuidAttribute("9068270b-0939-11D1-8be1-00c04fd8d503")>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface IADsLargeInteger

        ''' <summary>
        ''' Contains the high 32 bits of the double integer. For example, the high 32 bits of (2^33 + 5) are 2.
        ''' </summary>
        Property HighPart As Integer

        ''' <summary>
        ''' Contains the low 32 bits of the double integer. For example, the low 32 bits of (2^33 + 5) are 5.
        ''' </summary>
        Property LowPart As Integer

    End Interface

#End Region

End Class
