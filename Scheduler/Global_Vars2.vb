''' <summary>
''' The program's folder (Config\, html\ and Data\ lie under it) and the services that its parts share.
''' </summary>
Public Module Global_Vars2
    Public gExePath As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)
    Public gPOPMail As New clsPOPMail
    Public gPISC_Ref As New clsPISC
    Public HSDB As New clsHSDB
End Module
