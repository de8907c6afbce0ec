''' <summary>
''' Helpers that the program's parts share: paths, the log, settings, text and the sun's times.
''' </summary>
Public Module Global_Utils
    ''' <summary>
    ''' A path written the Windows way (or this OS's way) as this OS's path.
    ''' </summary>
    Public Function FixPath(path As String) As String
        Return path.Replace("\"c, IO.Path.DirectorySeparatorChar).Replace("/"c, IO.Path.DirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' Writes a log line of a type such as Error or Warning; the further details that callers give
    ''' (colour, priority, source, codes) are not logged.
    ''' </summary>
    Public Sub WriteMon(logType As String, message As String, ParamArray details() As Object)
        Console.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & logType & ": " & message)
    End Sub

    Public Sub WriteMon(logType As HomeSeer.PluginSdk.Logging.ELogType, source As String, message As String)
        WriteMon(logType.ToString(), source & ": " & message)
    End Sub

    ''' <summary>
    ''' Writes a file beside the old one, then puts it in place, keeping the old file as .bak.
    ''' </summary>
    Public Sub WriteAllTextAtomic(path As String, text As String)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        IO.File.WriteAllText(path & ".tmp", text)
        If IO.File.Exists(path) Then
            IO.File.Replace(path & ".tmp", path, path & ".bak")
        Else
            IO.File.Move(path & ".tmp", path)
        End If
    End Sub

    Friend Function SettingsINI() As CiniFile
        Return New CiniFile With {.INIFile = gExePath & "\Config\settings.ini"}
    End Function

    ''' <summary>
    ''' A setting of Config\settings.ini, or the default where it has none.
    ''' </summary>
    Public Function GetConfigSetting(app As String, section As String, key As String, defaultValue As String) As String
        Dim value As String = SettingsINI().GetFile(section, key)
        Return If(value = "", defaultValue, value)
    End Function

    ''' <summary>
    ''' The n-th field (from 1) of text split at the delimiter, or "" past the last.
    ''' </summary>
    Public Function MidString(text As String, n As Integer, delimiter As String) As String
        Dim fields() As String = Split(text, delimiter)
        Return If(n >= 1 AndAlso n <= fields.Length, fields(n - 1), "")
    End Function

    ''' <summary>
    ''' A latitude or longitude as a number: its digits, sign and point, without other characters.
    ''' </summary>
    Public Function stripLatLong(text As String) As Double
        Return Val(New String(text.Where(Function(c) Char.IsDigit(c) OrElse c = "-"c OrElse c = "."c).ToArray()))
    End Function

    ''' <summary>
    ''' Computes today's sunrise and sunset (local time) at the saved gLatitude and gLongitude, by
    ''' the NOAA solar equations, into gSunrise and gSunset.
    ''' </summary>
    Public Sub GetSunRiseSunSet()
        Dim lat As Double = CDbl(GetConfigSetting("HomeSeer", "Settings", "gLatitude", "0")) * Math.PI / 180
        Dim lon As Double = CDbl(GetConfigSetting("HomeSeer", "Settings", "gLongitude", "0"))
        Dim g As Double = 2 * Math.PI / 365 * (Today.DayOfYear - 1)
        Dim eqTime As Double = 229.18 * (0.000075 + 0.001868 * Math.Cos(g) - 0.032077 * Math.Sin(g) - 0.014615 * Math.Cos(2 * g) - 0.040849 * Math.Sin(2 * g))
        Dim decl As Double = 0.006918 - 0.399912 * Math.Cos(g) + 0.070257 * Math.Sin(g) - 0.006758 * Math.Cos(2 * g) + 0.000907 * Math.Sin(2 * g) - 0.002697 * Math.Cos(3 * g) + 0.00148 * Math.Sin(3 * g)
        ' The hour angle of the sun at the horizon, in degrees; polar day and night clamp to 180 and 0.
        Dim cosHa As Double = Math.Cos(90.833 * Math.PI / 180) / (Math.Cos(lat) * Math.Cos(decl)) - Math.Tan(lat) * Math.Tan(decl)
        Dim ha As Double = Math.Acos(Math.Max(-1, Math.Min(1, cosHa))) * 180 / Math.PI
        Dim noon As Date = Date.SpecifyKind(Today, DateTimeKind.Utc).AddMinutes(720 - 4 * lon - eqTime)
        gSunrise = noon.AddMinutes(-4 * ha).ToLocalTime()
        gSunset = noon.AddMinutes(4 * ha).ToLocalTime()
    End Sub

    ''' <summary>
    ''' The text without its HTML tags and, with decode, with its entities (such as &amp;#37;) decoded.
    ''' </summary>
    Public Function StripHTML(html As String, decode As Boolean) As String
        html = System.Text.RegularExpressions.Regex.Replace(html, "<[^>]*>", "")
        Return If(decode, Net.WebUtility.HtmlDecode(html), html)
    End Function

    ''' <summary>
    ''' A device's name; the options change nothing.
    ''' </summary>
    Public Function DeviceName(dv As Classes.DeviceClass, ParamArray options() As Boolean) As String
        Return dv.Name
    End Function

    ''' <summary>
    ''' The date and time for a thread's name.
    ''' </summary>
    Public Function ThreadDate() As String
        Return Now.ToString("yyyyMMdd-HHmmss")
    End Function
End Module
