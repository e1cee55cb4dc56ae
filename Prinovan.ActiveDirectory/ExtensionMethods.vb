' Adds an extension on Domain that reads msDS-Behavior-Version from the domain's directory entry
' and maps it onto DomainInfo.DomainFunctionalLevel.
Imports System.Runtime.CompilerServices
Imports System.DirectoryServices.ActiveDirectory

Public Module ExtensionMethods

    <Extension>
    Public Function GetFunctionalLevel(Domain As Domain) As DomainInfo.DomainFunctionalLevel
        ' Using disposes the DirectoryEntry once the level has been read.
        Using localDomainEntry = Domain.GetDirectoryEntry
            ' When the attribute is absent, the result stays Windows2000.
            Dim FunctionalLevel As DomainInfo.DomainFunctionalLevel = DomainInfo.DomainFunctionalLevel.Windows2000
            If localDomainEntry.Properties.Contains("msDS-Behavior-Version") Then
                Dim FunctionalLevelValue As Integer = CInt(localDomainEntry.Properties("msDS-Behavior-Version").Value)
                ' Any value above Windows2012R2 collapses to AboveWindows2012R2. Lower values are
                ' converted straight to the enum.
                If FunctionalLevelValue > DomainInfo.DomainFunctionalLevel.Windows2012R2 Then
                    'Deals with Server 2016? Or greater
                    FunctionalLevel = DomainInfo.DomainFunctionalLevel.AboveWindows2012R2
                Else
                    FunctionalLevel = FunctionalLevelValue
                End If

            End If
            Return FunctionalLevel
        End Using
    End Function

End Module
