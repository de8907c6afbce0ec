''' <summary>
''' The settings that the setup page reads, under their setting names (SettingsManager sets and
''' loads them), and the sun's times that GetSunRiseSunSet computes.
''' </summary>
Public Module Global_Vars
    Public gEmailUseGmail As Boolean
    Public gLongitude As Double
    Public gLatitude As Double
    Public gConfigFilename As String = "Home.xml"
    Public gLocationTimeZone As String = ""
    Public gWIFIDHCP As Boolean
    Public gWIFISSID As String = ""
    Public gWIFIPhrase As String = ""
    Public gWIFISecurity As String = ""
    Public gWIFIIPAddress As String = ""
    Public gWIFIIPSubnetMask As String = ""
    Public gWIFIIPGateway As String = ""
    Public gWIFIIPDNS As String = ""
    Public gEthDHCP As Boolean
    Public gIPAddress As String = ""
    Public gIPSubnetMask As String = ""
    Public gIPGateway As String = ""
    Public gSunrise As Date
    Public gSunset As Date
End Module
