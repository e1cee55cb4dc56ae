Imports NtfsStandardLibrary
Imports Prinovan.NtfsPermissions
Imports Xunit

Public Class SettingsTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test writes its own temporary file, and
    ''' Dispose deletes it afterwards.
    ''' </summary>
    Private ReadOnly FilePath As String = Path.Combine(Path.GetTempPath(), "settings-" & Guid.NewGuid.ToString("N") & ".xml")

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(FilePath)
    End Sub

    ''' <summary>A filter as the editor builds it, with a simple, an advanced and an expanded principal item.</summary>
    Private Shared Function NewSettings() As ReportSettings
        ' Three items joined into one group: a simple permission, a single advanced right, and a
        ' principal name with nested group expansion that is joined to the previous item with Or.
        Dim Settings = WalkRun.NewSettings(
            New FilterItem With {.TargetProperty = New FilterTargetProperty(FilterTargetProperty.TargetPropertyType.PermissionSimple),
                .PropertyOperator = New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.Contains),
                .Value = New FilterValue With {.RawValue = PermissionsReporter.SimplePermission.Modify}},
            New FilterItem With {.TargetProperty = New FilterTargetProperty(FilterTargetProperty.TargetPropertyType.PermissionAdvanced),
                .PropertyOperator = New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.Contains),
                .Value = New FilterValue With {.RawValue = New AdvancedPermission(FileSystemRights.Delete)}},
            New FilterItem With {.TargetProperty = New FilterTargetProperty(FilterTargetProperty.TargetPropertyType.PrincipalName),
                .PropertyOperator = New FilterPropertyOperator(FilterPropertyOperator.PropertyOperatorType.IsOperator),
                .Value = New FilterValue With {.RawValue = "CORP\jsmith", .Options = FilterValue.ValueOption.ExpandNestedGroupMembership},
                .OperatorToPrevious = FilterItem.FilterCombinationOperator.OrOperator})
        Settings.ExcludedDirectories.Add(New ExcludedDirectory With {.Path = "Temp", .Type = ExcludedDirectory.ExcludedDirectoryType.DirectoryName})
        Settings.ExcludedDirectories.Add(New ExcludedDirectory With {.Path = "C:\Data\Old", .Type = ExcludedDirectory.ExcludedDirectoryType.Path})
        Settings.ExcludedAccounts.Add("CORP\svc")
        Settings.LimitLevels = 3
        Settings.AltCredentialsUsername = "CORP\admin"
        Settings.AltCredentialsPassword = "s3cret!"
        Return Settings
    End Function

    Private Shared Sub AssertSameSettings(Loaded As ReportSettings)
        ' The items sit one level down, inside the first child group of the filter root.
        Dim Items = Loaded.Filter.Children(0).Children
        ' Compared as Object, so the enum boxed in RawValue is matched by value.
        Assert.Equal(Of Object)(PermissionsReporter.SimplePermission.Modify, Items(0).Value.RawValue)
        Assert.Equal(FileSystemRights.Delete, CType(Items(1).Value.RawValue, AdvancedPermission).RawValue)
        ' DisplayText is built from the target, the operator, the value and the expansion option
        ' together.
        Assert.Equal("Account name is CORP\jsmith (also check direct and nested group members)", Items(2).DisplayText)
        Assert.Equal(FilterItem.FilterCombinationOperator.OrOperator, Items(2).OperatorToPrevious)
        Assert.Equal({"Any directory named Temp", "C:\Data\Old"}, Loaded.ExcludedDirectories.Select(Function(d) d.ToString))
        Assert.Equal({"CORP\svc"}, Loaded.ExcludedAccounts)
        Assert.Equal(3, Loaded.LimitLevels)
        Assert.Equal("s3cret!", Loaded.AltCredentialsPassword)
    End Sub

    <Fact>
    Public Sub ReportSettingsAndFiltersSurviveSaveAndLoad()
        NewSettings().SaveToFile(FilePath)
        Assert.DoesNotContain("s3cret!", File.ReadAllText(FilePath))
        AssertSameSettings(ReportSettings.LoadFromFile(FilePath))

        ' Saving the filter alone overwrites the same file.
        NewSettings().Filter.SaveToFile(FilePath)
        Dim Filter = FilterItem.LoadFromFile(FilePath)
        ' After FixParents, the third item's Parent is the same group object that holds it.
        Filter.FixParents()
        Assert.Same(Filter.Children(0), Filter.Children(0).Children(2).Parent)
        Assert.Equal(3, Filter.Children(0).Children.Count)
    End Sub

    <Fact>
    Public Sub CommandLineConfigFilesSurviveSaveAndLoad()
        Dim Config As New CommandLineConfigFile With {.RunReport = True, .RunReportSettings = NewSettings(), .TargetPaths = New List(Of String) From {"C:\Data"},
            .ExportFilePath = "C:\out.csv", .SendEmail = True, .EmailSettings = New SmtpSettings With {.Server = "mail.example.com", .Sender = "a@example.com", .EncryptedPassword = Crypto.EncryptString("pw")},
            .ExportOptions = New ExportSettings With {.SelectedFormat = ExportSettings.ExportFormat.HtmlTree, .LegacySelectedColumns = New List(Of String) From {"Path", "SID"}}}
        Config.SaveToFile(FilePath)
        Dim Loaded = CommandLineConfigFile.LoadFromFile(FilePath)
        ' The loaded config records the path it was read from.
        Assert.Equal(FilePath, Loaded.FilePath)
        AssertSameSettings(Loaded.RunReportSettings)
        Assert.Equal({"C:\Data"}, Loaded.TargetPaths)
        ' A password stored through Crypto.EncryptString reads back as plain text through
        ' Password.
        Assert.Equal("pw", Loaded.EmailSettings.Password)
        Assert.Equal(ExportSettings.ExportFormat.HtmlTree, Loaded.ExportOptions.SelectedFormat)
        ' The legacy headers "Path" and "SID" come back as the FullPath and PrincipalSid column
        ' types.
        Assert.Equal(New List(Of PermissionsColumnType) From {PermissionsColumnType.FullPath, PermissionsColumnType.PrincipalSid}, Loaded.ExportOptions.SelectedColumnTypes)

        ' A compare-only config sets no export options, and they load back as Nothing.
        Dim CompareOnly As New CommandLineConfigFile With {.CompareReports = True, .ComparisonInitialFile = "a.ntpr", .ComparisonLaterFile = "b.ntpr"}
        CompareOnly.SaveToFile(FilePath)
        Loaded = CommandLineConfigFile.LoadFromFile(FilePath)
        Assert.True(Loaded.CompareReports)
        Assert.Equal("b.ntpr", Loaded.ComparisonLaterFile)
        Assert.Null(Loaded.ExportOptions)

        ' A required command-line version of 999.0 makes LoadFromFile throw ApplicationException
        ' instead of returning the config.
        CompareOnly.RequiredCmdVersionString = "999.0"
        CompareOnly.SaveToFile(FilePath)
        Assert.Throws(Of ApplicationException)(Sub() CommandLineConfigFile.LoadFromFile(FilePath))
    End Sub

End Class
