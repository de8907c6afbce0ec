''' <summary>
''' setVar with its last argument True writes the config file but leaves gLatitude alone until
''' LoadSettings reads the file back.
''' </summary>
Public Class SettingsManagerTests
    <Fact>
    Sub ASettingSavedToTheIniOnlyReachesItsGlobalWhenTheSettingsAreLoaded()
        SettingsManager.setVar("Settings", "gLatitude", "12.5", True)
        Assert.Equal("12.5", GetConfigSetting("HomeSeer", "Settings", "gLatitude", ""))
        Assert.NotEqual(12.5, gLatitude)

        SettingsManager.LoadSettings()

        Assert.Equal(12.5, SettingsManager.getVar("gLatitude"))
    End Sub
End Class
