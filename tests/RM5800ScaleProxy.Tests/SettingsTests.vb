''' <summary>
''' Checks that SaveSettings writes the settings file and an identical backup. LoadSettings must
''' fall back to the backup when the main file is missing or not XML, and to defaults when neither
''' file can be read. The constructor deletes both files, and xunit makes a new instance for each
''' test, so each test starts without them.
''' </summary>
Public Class SettingsTests

    Public Sub New()
        File.Delete(SettingsContainer.SettingsFile)
        File.Delete(SettingsContainer.SettingsBackupFile)
    End Sub

    Private Shared Sub SaveSample()
        Dim scSettings As New SettingsContainer With {.OutputComPort = "/dev/ttyS7", .OutputFormat = OutputFormat.SingleLine, .Enabled = True}
        scSettings.SaveSettings()
    End Sub

    Private Shared Sub AssertSample(scSettings As SettingsContainer)
        Assert.Equal("/dev/ttyS7", scSettings.OutputComPort)
        Assert.Equal(OutputFormat.SingleLine, scSettings.OutputFormat)
        Assert.True(scSettings.Enabled)
    End Sub

    <Fact>
    Public Sub SaveSettingsWritesMainAndBackupFile()
        SaveSample()

        Assert.Equal(File.ReadAllText(SettingsContainer.SettingsFile), File.ReadAllText(SettingsContainer.SettingsBackupFile))
        AssertSample(SettingsContainer.LoadSettings())
    End Sub

    <Fact>
    Public Sub LoadSettingsTakesTheBackupWhenTheMainFileIsMissingOrUnreadable()
        SaveSample()
        File.Delete(SettingsContainer.SettingsFile)

        AssertSample(SettingsContainer.LoadSettings())
        ' Loading from the backup writes the main file again.
        Assert.True(File.Exists(SettingsContainer.SettingsFile))

        File.WriteAllText(SettingsContainer.SettingsFile, "not xml")
        AssertSample(SettingsContainer.LoadSettings())
    End Sub

    <Fact>
    Public Sub LoadSettingsGivesDefaultsWhenNoFileCanBeRead()
        Dim scLoaded As SettingsContainer = SettingsContainer.LoadSettings()
        Assert.Equal(String.Empty, scLoaded.OutputComPort)
        Assert.False(scLoaded.Enabled)

        ' With both files unreadable, the defaults are the Standard format and disabled.
        File.WriteAllText(SettingsContainer.SettingsFile, "not xml")
        File.WriteAllText(SettingsContainer.SettingsBackupFile, "not xml")
        scLoaded = SettingsContainer.LoadSettings()
        Assert.Equal(OutputFormat.Standard, scLoaded.OutputFormat)
        Assert.False(scLoaded.Enabled)
    End Sub

End Class
