''' <summary>
''' Tests CiniFile on real files in a random temp folder, which xUnit makes anew for each test
''' because it builds a new class instance per test. Most checks read through a second CiniFile on
''' the same path, so a value must come back from the file rather than from the writer's memory. The
''' tests cover case-insensitive names, the CRLF layout, comments and quotes, rereading after a
''' changed write time, removal, restoring from .bak and the default settings.ini.
''' </summary>
Public Class CiniFileTests
    ''' <summary>
    ''' Not created here: WriteFile creates it, and the test that writes the file directly creates
    ''' it first.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Private Function OpenIni(name As String) As CiniFile
        Return New CiniFile With {.INIFile = Path.Combine(Folder, name)}
    End Function

    <Fact>
    Sub WrittenKeysComeBackFromANewCiniFileOnTheFile()
        OpenIni("a.ini").WriteFile("One", "Key", "1")
        ' A second object writes another section, and section One must survive, so each write
        ' merges with what is on disk.
        OpenIni("a.ini").WriteFile("Two", "Other", "2")

        Dim ini As CiniFile = OpenIni("a.ini")
        Assert.Equal("1", ini.GetFile("one", "KEY"))
        Assert.Equal({"Other=2"}, ini.GetSection("Two"))
        Assert.Equal("2", ini.GetSectionDict("two")("Other"))
        Assert.Equal("[One]" & vbCrLf & "Key=1" & vbCrLf & "[Two]" & vbCrLf & "Other=2" & vbCrLf, File.ReadAllText(Path.Combine(Folder, "a.ini")))
    End Sub

    <Fact>
    Sub AFileIsParsedAndReadAgainWhenItsWriteTimeChanges()
        Dim file As String = Path.Combine(Folder, "b.ini")
        Directory.CreateDirectory(Folder)
        ' Lines starting with ";" or "#" are skipped, spaces around "=" are trimmed, quotes are
        ' dropped and LF-only line ends are read.
        IO.File.WriteAllText(file, "; comment" & vbLf & "[Main]" & vbLf & "# Name=no" & vbLf & "Name = ""quoted""" & vbLf)
        Assert.Equal("quoted", OpenIni("b.ini").GetFile("Main", "name"))

        IO.File.WriteAllText(file, "[Main]" & vbLf & "Name=changed" & vbLf)
        ' Moves the write time a minute ahead so the second read sees a changed file even if both
        ' writes fall on the same timestamp.
        IO.File.SetLastWriteTime(file, Now.AddMinutes(1))
        Assert.Equal("changed", OpenIni("b.ini").GetFile("Main", "Name"))
    End Sub

    <Fact>
    Sub SettingsAreAddedAndRemoved()
        Dim ini As CiniFile = OpenIni("c.ini")
        ini.WriteFile("S", "A", "1")
        ini.WriteFile("S", "B", "2")
        ini.WriteFile("S", "C", "3")
        ini.WriteFile("T", "D", "4")

        ini.DeleteSetting("S", "A")
        ' An empty value removes B, as the expected section shows; AddSetting keeps C's 3 and adds
        ' E with no value.
        ini.WriteFile("S", "B", "")
        ini.ClearSection("T")
        ini.AddSetting("S", "C")
        ini.AddSetting("S", "E")

        Assert.Equal({"C=3", "E="}, OpenIni("c.ini").GetSection("S"))
        Assert.Empty(OpenIni("c.ini").GetSection("T"))
        Assert.DoesNotContain("[T]", File.ReadAllText(Path.Combine(Folder, "c.ini")))
    End Sub

    <Fact>
    Sub AnEmptiedFileIsRestoredFromItsBackup()
        Dim file As String = Path.Combine(Folder, "d.ini")
        OpenIni("d.ini").WriteFile("S", "First", "1")
        OpenIni("d.ini").WriteFile("S", "Second", "2")

        ' The emptied file falls back to .bak, which holds only First, the content before the last
        ' write, and the file is rewritten from it.
        IO.File.WriteAllText(file, "")
        IO.File.SetLastWriteTime(file, Now.AddMinutes(1))

        Assert.Equal("1", OpenIni("d.ini").GetFile("S", "First"))
        Assert.Equal("", OpenIni("d.ini").GetFile("S", "Second"))
        Assert.Contains("First=1", IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Sub AMissingSettingsIniIsCreatedWithTheWebPort()
        ' Only setting INIFile creates the missing file with gWebSvrPort=80; FixPath lets the
        ' Windows-style path work on this OS.
        OpenIni(FixPath("Config\settings.ini"))

        Assert.Equal("[Settings]" & vbCrLf & "gWebSvrPort=80" & vbCrLf, File.ReadAllText(Path.Combine(Folder, "Config", "settings.ini")))
    End Sub
End Class
