Imports NtfsPermissionsReporterWpf
Imports Prinovan.NtfsPermissions
Imports Xunit

' The tests share the registry that SettingsEditor keeps, and Core's state, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ProgramTests

    ''' <summary>
    ''' The registry gives back a list's items in an order of its own, so the columns are compared
    ''' sorted.
    ''' </summary>
    <Fact>
    Public Sub OptionsSavedThroughSettingsEditorAreReadBackAtStart()
        ' Every option is set here and then flipped before loading, so each assert below can pass
        ' only if LoadSettings reads the saved value back.
        Core.ThrottleCpuUsage = True
        Core.CheckForUpdatesOnLaunch = False
        Core.LocalMachineSidLookups = True
        Core.DoNotCheckOpenWindowsOnClose = True
        Core.AddDriveLettersOnLaunch = False
        Core.VisibleColumns = New List(Of PermissionsColumnType) From {PermissionsColumnType.FullPath, PermissionsColumnType.PrincipalSid}
        Core.RememberedUsernames = New List(Of String) From {"CORP\jsmith"}
        ' Clearing first stops directories left by an earlier test from being saved with these
        ' two.
        Core.TargetDirectoryList.Clear()
        Core.TargetDirectoryList.Add(New CheckableItem With {.DisplayText = "D:\Shares", .Checked = True})
        Core.TargetDirectoryList.Add(New CheckableItem With {.DisplayText = "C:\Data"})
        Core.SaveSettings()

        ' SettingsEditor keeps some of them under its own names.
        Assert.True(SettingsEditor.ThrottleCpu)
        Assert.False(SettingsEditor.CheckForUpdates)
        Assert.True(SettingsEditor.LocalMachineSidLookup)

        ' AddDriveLettersOnLaunch is not flipped, so its assert shows only that the saved False
        ' survives.
        Core.ThrottleCpuUsage = False
        Core.CheckForUpdatesOnLaunch = True
        Core.LocalMachineSidLookups = False
        Core.DoNotCheckOpenWindowsOnClose = False
        Core.VisibleColumns.Clear()
        Core.RememberedUsernames.Clear()
        Core.TargetDirectoryList.Clear()
        Core.LoadSettings()

        Assert.True(Core.ThrottleCpuUsage)
        Assert.False(Core.CheckForUpdatesOnLaunch)
        Assert.True(Core.LocalMachineSidLookups)
        Assert.True(Core.DoNotCheckOpenWindowsOnClose)
        Assert.False(Core.AddDriveLettersOnLaunch)
        Assert.Equal(New List(Of PermissionsColumnType) From {PermissionsColumnType.FullPath, PermissionsColumnType.PrincipalSid},
                     Core.VisibleColumns.OrderBy(Function(column) column).ToList)
        Assert.Equal({"CORP\jsmith"}, Core.RememberedUsernames)
        ' The directories come back as C:\Data then D:\Shares, the reverse of the order they were
        ' added.
        Assert.Equal({"C:\Data", "D:\Shares"}, Core.TargetDirectoryList.Select(Function(item) item.DisplayText))
    End Sub

    <Fact>
    Public Sub ColumnsKeptByAnEarlierVersionAreReadByTheirHeaderTexts()
        SettingsEditor.AddDriveLettersOnLaunch = False
        ' An empty new-style column list makes LoadSettings fall back to the legacy list of header
        ' texts.
        SettingsEditor.VisibleColumns = New List(Of PermissionsColumnType)
        SettingsEditor.LegacyVisibleColumns = New List(Of String) From {"Account", "Inherited"}
        Core.LoadSettings()
        ' The header "Account" maps to PrincipalName and "Inherited" maps to IsInherited.
        Assert.Equal(New List(Of PermissionsColumnType) From {PermissionsColumnType.PrincipalName, PermissionsColumnType.IsInherited},
                     Core.VisibleColumns.OrderBy(Function(column) column).ToList)

        ' With both lists empty, loading gives every column in the key order of AllColumns.
        SettingsEditor.LegacyVisibleColumns = New List(Of String)
        Core.LoadSettings()
        Assert.Equal(PermissionsColumn.AllColumns.Keys.ToList, Core.VisibleColumns)
    End Sub

    <Fact>
    Public Sub AnActivationAttemptLeavesTheFreeEdition()
        ' A made-up key is rejected, and the program stays in the free edition.
        Assert.False(Activation.Activate("ABCDE-12345-FGHIJ-67890"))
        Assert.True(Activation.IsFreeEdition)
    End Sub

End Class
