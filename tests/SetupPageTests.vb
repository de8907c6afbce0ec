''' <summary>
''' Drives the setup page handlers through Run, which sends "post Handler setting value" or "state
''' Handler setting" lines to the started program and returns its answer text: a result line, then
''' any propertySet and pageCommands lines. Each test posts changes, then checks the answer, the
''' saved config setting, the globals involved and, through state lines, whether a field is
''' currently enabled. All tests share one started program and its settings, so values posted in one
''' test remain for the later ones. The network and time zone tests write under /etc and first pass
''' the environment check in Connection.
''' </summary>
Public Class SetupPageTests
    ''' <summary>
    ''' Keyfile folder; names such as "Wired connection 1" are appended to it.
    ''' </summary>
    Private Const CONNECTIONS As String = "/etc/NetworkManager/system-connections/"

    ''' <summary>A NetworkManager keyfile, read where stubs/run-private.sh made /etc private.</summary>
    Private Shared Function Connection(name As String) As CiniFile
        ' Fails the test unless SYVONIA_PRIVATE is "1", before any keyfile path is used;
        ' Connection("") is called just for this check.
        Assert.Equal("1", Environment.GetEnvironmentVariable("SYVONIA_PRIVATE"))
        Return New CiniFile With {.INIFile = CONNECTIONS & name}
    End Function

    <Fact>
    Sub EmailPostsSwitchBetweenGmailAndSmtpPop()
        ' Turning Gmail on removes the disabled attribute from the Gmail fields and adds it to the
        ' POP/SMTP ones; each propertySet line names its field after SETRESET_.
        Dim answer As String = Run("post PostEmailChange gEmailUseGmail True")
        Assert.Contains("propertySet: SETRESET_gGmailUser_ID598385=removeattr=disabled", answer)
        Assert.Contains("propertySet: SETRESET_gPOPPassword_ID598385=addattr=disabled=disabled", answer)
        ' A state query answers True for a field the current choice enables and False for one it
        ' disables.
        Assert.Equal("result: True", Run("state PostEmailChange gGmailPass"))
        Assert.Equal("result: False", Run("state PostEmailChange gSMTPServer"))

        answer = Run("post PostEmailChange gEmailUseGmail False")
        Assert.Contains("propertySet: SETRESET_gGmailUser_ID598385=addattr=disabled=disabled", answer)
        Assert.Contains("propertySet: SETRESET_gSMTPServer_ID598385=removeattr=disabled", answer)
        Assert.Equal("result: False", Run("state PostEmailChange gGmailUser"))
        Assert.Equal("result: True", Run("state PostEmailChange gPOPPort"))
    End Sub

    <Fact>
    Sub ThePopClientTakesTheSavedEmailSettings()
        Run("post PostEmailChange gPOPServer pop.example.com")
        ' The password contains a space, so everything after the setting name is kept as one value
        ' rather than split.
        Run("post PostEmailChange gPOPPassword pass word")

        Assert.Equal("pass word", GetConfigSetting("HomeSeer", "Settings", "gPOPPassword", ""))
        ' The POP client object already holds both posted values, with no settings reload in
        ' between.
        Assert.Equal({"pop.example.com", "pass word"}, {gPOPMail.Server, gPOPMail.Password})
    End Sub

    <Fact>
    Sub AListedLocationSetsTheCoordinatesAndTheSunsTimes()
        ' The selection is name, state, longitude and latitude separated by commas; the last two
        ' become gLongitude and gLatitude.
        Dim answer As String = Run("post PostLocationChange gLocationSelection Atlanta,GA,-84.39,33.75")
        Assert.Equal({-84.39, 33.75}, {gLongitude, gLatitude})
        Assert.Equal("33.75", GetConfigSetting("HomeSeer", "Settings", "gLatitude", ""))
        ' A listed location disables manual coordinate entry and tells the page to reload /setup.
        Assert.Contains("propertySet: SETRESET_gLongitude_ID598385=addattr=disabled=disabled", answer)
        Assert.Contains("pageCommands: newpage=/setup", answer)
        Assert.Equal("result: False", Run("state PostLocationChange gLatitude"))
        ' Solar noon in Atlanta is within 20 minutes of 17:37 UTC all year, and a day lasts 9.5 to 14.5 hours.
        Assert.InRange(gSunrise.ToUniversalTime().AddTicks((gSunset - gSunrise).Ticks \ 2).TimeOfDay.TotalMinutes, 1037, 1077)
        ' 17:37 UTC is 1057 minutes after midnight, so the window above is 1037 to 1077; this line
        ' checks the day length.
        Assert.InRange((gSunset - gSunrise).TotalHours, 9.5, 14.5)

        ' Choosing manual entry enables the coordinate fields again.
        answer = Run("post PostLocationChange gLocationSelection Manually Enter Longitude and Latitude")
        Assert.Contains("propertySet: SETRESET_gLatitude_ID598385=removeattr=disabled", answer)
        Assert.Equal("result: True", Run("state PostLocationChange gLatitude"))
        Run("post PostLocationChange gLongitude -80.5")
        Assert.Equal("-80.5", GetConfigSetting("HomeSeer", "Settings", "gLongitude", ""))
        ' The manually posted longitude reaches the config file, but the globals still hold the
        ' listed location's values.
        Assert.Equal({-84.39, 33.75}, {gLongitude, gLatitude})
    End Sub

    <Fact>
    Sub RemoteAccessAndTheAsciiInterfaceAreStartedAndStopped()
        ' Logged redirects Console.Out while Run executes, so these texts are what the program
        ' writes to the console.
        Assert.Contains("Remote access started", Logged(Sub() Run("post PostMyHomeSeerChanged gRemoteAccess True")))
        Assert.Contains("Remote access stopped", Logged(Sub() Run("post PostMyHomeSeerChanged gRemoteAccess False")))
        ' Changing the title restarts remote access; [^$]* also spans newlines, so "stopped" must
        ' appear somewhere before "started".
        Assert.Matches("stopped[^$]*started", Logged(Sub() Run("post PostHomePageTitleChanged gHomePageTitle My Home")))
        Assert.Contains("ASCII interface started", Logged(Sub() Run("post PostASCIIEnabledChanged gASCIIEnabled True")))
    End Sub

    <Fact>
    Sub AConfigurationDatabaseIsChosenOrThePreviousOneRestored()
        ' The later asserts expect this database to have "Hall Temperature" as device 1 and two
        ' devices in all.
        Dim database As String = FixPath(gExePath & "\Data\Home.xml")
        Assert.Equal("result: True", Run("post PostConfigFileChange gConfigFilename " & database))
        Assert.Equal(database, gConfigFilename)
        Assert.Equal("Hall Temperature", HSDB.Devices(1).Name)

        ' An empty file name is refused with result False and a popup message.
        Assert.Equal("result: False" & vbLf & "pageCommands: popmessage=A configuration database file must be chosen.", Run("post PostConfigFileChange gConfigFilename "))
        Assert.Contains("file chosen no longer exists", Run("post PostConfigFileChange gConfigFilename /nowhere/Home.xml"))
        ' The temp file exists but holds plain text, not a database, which drives the restore
        ' path.
        Dim notADatabase As String = Path.GetTempFileName()
        File.WriteAllText(notADatabase, "plain text")
        Assert.Contains("NOT successful in changing to the configuration database " & Path.GetFileName(notADatabase) & ". The previous one has been restored.",
                        Run("post PostConfigFileChange gConfigFilename " & notADatabase))
        ' After the failed load, the global and the saved setting hold only the file name Home.xml
        ' rather than the full path posted first, and the two earlier devices are back.
        Assert.Equal("Home.xml", gConfigFilename)
        Assert.Equal("Home.xml", GetConfigSetting("HomeSeer", "Settings", "gConfigFilename", ""))
        Assert.Equal(2, HSDB.Devices.Count)
    End Sub

    <Fact>
    Sub RegistrationShowsATrialBehindTheRefusingLicenceServer()
        ' With the licence server refusing, registration reports a trial with 0 days left and a
        ' button that posts registerhs3 back to /setup.
        Assert.Equal("result: <b>Trial with 0 days left</b><button type='button' id='registerhs3' onclick=""$.post('/setup', {id: 'registerhs3'})"">Register Online</button>",
                     Run("post PostHSRegistrationChange gRegistration "))
    End Sub

    <Fact>
    Sub TheIconSetOfTheChosenNameIsCopiedOverTheStatusImages()
        ' Makes status, Classic and Modern folders, each with an on.png whose text is the folder
        ' name, so the copied file can be told apart by its content.
        Dim images As String = FixPath(gExePath & "\html\images\HomeSeer\")
        For Each folder As String In {"status", "Classic", "Modern"}
            Directory.CreateDirectory(images & folder)
            File.WriteAllText(images & folder & "/on.png", folder)
        Next
        ' setname.txt holds each set's display name; the post below sends "modern SET", which
        ' differs in case from "Modern Set", and the Modern set is still the one copied.
        File.WriteAllText(images & "Classic/setname.txt", "Classic Set")
        File.WriteAllText(images & "Modern/setname.txt", "Modern Set")
        Try
            Assert.Contains("pageCommands: popmessage=You may need to clear your browser cache", Run("post PostIconSetChanged gIconSet modern SET"))
            Assert.Equal("Modern", File.ReadAllText(images & "status/on.png"))
        Finally
            ' Removed even when an assert fails, since StatusTests also looks for images under
            ' html.
            Directory.Delete(FixPath(gExePath & "\html"), True)
        End Try
    End Sub

    <Fact>
    Sub ATimeZoneIsWrittenAndOneOutsideTheZonesRejected()
        ' Called only for its environment check before /etc is written.
        Connection("")
        ' Reference bytes from the zoneinfo database for comparison with /etc/localtime.
        Dim zone() As Byte = File.ReadAllBytes("/usr/share/zoneinfo/America/New_York")
        Assert.Contains("popmessage=The system will need to be restarted", Run("post PostTimeZoneChange gLocationTimeZone America/New_York"))
        Assert.Equal("America/New_York", File.ReadAllText("/etc/timezone"))
        Assert.Equal(zone, File.ReadAllBytes("/etc/localtime"))

        ' A relative path that climbs out of the zone tree is answered True but writes neither
        ' file, so both still hold New York.
        Assert.Equal("result: True", Run("post PostTimeZoneChange gLocationTimeZone ../../etc/passwd"))
        Assert.Equal("America/New_York", File.ReadAllText("/etc/timezone"))
        Assert.Equal(zone, File.ReadAllBytes("/etc/localtime"))
    End Sub

    <Fact>
    Sub WifiSettingsToggleTheStaticFieldsAndLandInTheirKeyfile()
        Connection("")
        ' The wired keyfile's text, or empty if it is absent, is kept to show that the Wi-Fi posts
        ' leave it unchanged.
        Dim wired As String = If(File.Exists(CONNECTIONS & "Wired connection 1"), File.ReadAllText(CONNECTIONS & "Wired connection 1"), "")
        For Each setting As String In {"gWIFISSID home", "gWIFIPhrase secret phrase", "gWIFIIPAddress 192.168.1.60", "gWIFIIPSubnetMask 255.255.255.0", "gWIFIIPGateway 192.168.1.1", "gWIFIIPDNS 192.168.1.2"}
            Run("post PostWIFISettingsChange " & setting)
        Next
        ' Turning DHCP off answers result False and enables the static fields such as gWIFIIPDNS.
        Dim answer As String = Run("post PostWIFISettingsChange gWIFIDHCP False")
        Assert.StartsWith("result: False", answer)
        Assert.Contains("propertySet: SETRESET_gWIFIIPDNS_ID598385=removeattr=disabled", answer)
        Assert.Contains("pageCommands: popmessage=The system will need to be restarted before any WIFI settings will take effect.", answer)
        Dim wifi As CiniFile = Connection("Wi-Fi connection 1")
        Assert.Equal({"manual", "192.168.1.60/24,192.168.1.1", "192.168.1.2", "home", "secret phrase"},
                     {wifi.GetFile("ipv4", "method"), wifi.GetFile("ipv4", "address1"), wifi.GetFile("ipv4", "dns"), wifi.GetFile("802-11-wireless", "ssid"), wifi.GetFile("802-11-wireless-security", "psk")})
        Assert.Equal("result: True", Run("state PostWIFISettingsChange gWIFIIPAddress"))

        ' Turning DHCP back on disables the static fields again and sets the method to auto.
        Assert.Contains("propertySet: SETRESET_gWIFIIPAddress_ID598385=addattr=disabled=disabled", Run("post PostWIFISettingsChange gWIFIDHCP True"))
        Assert.Equal("auto", Connection("Wi-Fi connection 1").GetFile("ipv4", "method"))
        Assert.Equal("result: False", Run("state PostWIFISettingsChange gWIFIIPAddress"))
        Assert.Equal("result: False", Run("state PostWIFISettingsChange gWIFISSID"))
        Assert.Equal(wired, If(File.Exists(CONNECTIONS & "Wired connection 1"), File.ReadAllText(CONNECTIONS & "Wired connection 1"), ""))
    End Sub

    <Fact>
    Sub EthernetSettingsToggleTheStaticFieldsAndLandInTheirKeyfile()
        Connection("")
        ' Starting from DHCP on, the three address posts below are saved before the False post
        ' switches to manual.
        Run("post PostEthernetSettingsChange gEthDHCP True")
        For Each setting As String In {"gIPAddress 10.0.0.5", "gIPSubnetMask 255.255.240.0", "gIPGateway 10.0.0.1"}
            Run("post PostEthernetSettingsChange " & setting)
        Next
        Dim answer As String = Run("post PostEthernetSettingsChange gEthDHCP False")
        Assert.StartsWith("result: False", answer)
        Assert.Contains("propertySet: SETRESET_gIPDNS_ID598385=removeattr=disabled", answer)
        Assert.Contains("pageCommands: popmessage=The system will need to be restarted before any Ethernet settings will take affect.", answer)
        ' DNS is posted after the switch to manual and still lands in the keyfile's dns key.
        Run("post PostEthernetSettingsChange gIPDNS 10.0.0.2")
        Dim wired As CiniFile = Connection("Wired connection 1")
        Assert.Equal({"manual", "10.0.0.5/20,10.0.0.1", "10.0.0.2"}, {wired.GetFile("ipv4", "method"), wired.GetFile("ipv4", "address1"), wired.GetFile("ipv4", "dns")})
        Assert.Equal("result: True", Run("state PostEthernetSettingsChange gIPDNS"))

        Assert.Contains("propertySet: SETRESET_gIPAddress_ID598385=addattr=disabled=disabled", Run("post PostEthernetSettingsChange gEthDHCP True"))
        Assert.Equal("auto", Connection("Wired connection 1").GetFile("ipv4", "method"))
        Assert.Equal("result: False", Run("state PostEthernetSettingsChange gIPDNS"))
        ' gEthDHCP itself stays enabled in both modes, unlike the static fields.
        Assert.Equal("result: True", Run("state PostEthernetSettingsChange gEthDHCP"))
    End Sub
End Class
