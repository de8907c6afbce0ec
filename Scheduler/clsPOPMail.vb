''' <summary>
''' The POP mail client's settings.
''' </summary>
Public Class clsPOPMail
    Public Server As String = ""
    Public Port As Integer
    Public UserName As String = ""
    Public Password As String = ""

    ''' <summary>
    ''' Takes the current email settings into the client.
    ''' </summary>
    Public Sub InitPOPClient()
        Server = GetConfigSetting("HomeSeer", "Settings", "gPOPServer", "")
        Port = CInt(GetConfigSetting("HomeSeer", "Settings", "gPOPPort", "110"))
        UserName = GetConfigSetting("HomeSeer", "Settings", "gPOPUsername", "")
        Password = GetConfigSetting("HomeSeer", "Settings", "gPOPPassword", "")
    End Sub
End Class
