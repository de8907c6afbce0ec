Imports System
Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Web.HttpUtility
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Collections.Specialized


''' <summary>
''' Keeps INI file contents in memory as ordered, case-insensitive dictionaries of sections and
''' keys, serving reads from memory and rewriting the whole file after every change. Setting INIFile
''' normalises the path and calls ReadINI, which reuses a cache shared by all instances when the
''' file's last write time is unchanged, and otherwise parses the file and replaces the cached
''' entry. GetFile, GetSection and GetSectionDict only read the dictionaries. WriteFile,
''' DeleteSetting and ClearSection edit them and then call SaveSettings, which serialises them and
''' records the new write time. Every access to the dictionaries and shared lists runs inside the
''' one shared SettingsLock, and INIFile must be set before any other member is used.
''' </summary>
Public Class CiniFile
    ''' <summary>
    ''' SyncLock uses Monitor, which the owning thread can re-enter, so ReadINI can call WriteFile
    ''' while already holding this lock.
    ''' </summary>
    Shared SettingsLock As New Object 'A lock object servers to sychronized access to the settings

    ''' <summary>
    ''' Shared cache keyed by the normalised path, holding each loaded file's section dictionary;
    ''' instances that load the same unchanged file get the same dictionary objects and so see each
    ''' other's edits.
    ''' </summary>
    Shared INIFiles As SortedList = New SortedList
    ''' <summary>
    ''' Holds, per path, the map from lowercase section name to original spelling that belongs with
    ''' the INIFiles entry.
    ''' </summary>
    Shared INISections As SortedList = New SortedList 'OrderedDictionaries are not thread safe
    ''' <summary>
    ''' Last write time of each cached file as seen at load or save; ReadINI compares it with the
    ''' disk to decide whether the cache is still current.
    ''' </summary>
    Shared INIFileDates As SortedList = New SortedList 'Dates are thread safe

    ''' <summary>
    ''' Maps each lowercase section name to its spelling as first seen, in file order; SaveSettings
    ''' writes headers from this, so a section listed here is saved even with no keys.
    ''' </summary>
    Private AllSections As OrderedDictionary
    ''' <summary>
    ''' Maps each lowercase section name to an OrderedDictionary keyed by lowercase trimmed setting
    ''' name, whose values are the original key text, Chr(2), then the raw value, e.g. "Port = 80"
    ''' is stored under "port" as "Port " &amp; Chr(2) &amp; " 80".
    ''' </summary>
    Private AllSectionsKeyPairs As OrderedDictionary

    Private iniFilePath As String



    Private strInI As String = ""
    ''' <summary>
    ''' Set when the file could not be opened for reading; SaveSettings then refuses to write, so
    ''' the empty dictionaries left by a failed load never overwrite the file.
    ''' </summary>
    Private LoadFailed As Boolean = False


    ''' <summary>
    ''' Counts a file as empty when it does not exist, holds only whitespace, or cannot be read for
    ''' any reason, so a file locked by another process also returns True.
    ''' </summary>
    Private Function FileIsEmptyOrMissing(fpath As String) As Boolean
        Try
            If Not File.Exists(fpath) Then Return True
            Dim sData As String = File.ReadAllText(fpath)
            If sData.Trim() = "" Then Return True
        Catch ex As Exception
            Return True
        End Try
        Return False
    End Function


    Sub ReadINI()
        Dim TmpStr As String
        Dim ss0() As String = Nothing
        Dim ss1() As String = Nothing
        Dim ss2() As String = Nothing
        Dim aLine As String
        Dim secName As String = ""
        Dim sData As String
        Dim strRW As String
        Dim st As DateTime
        Dim xi As Integer
        Dim Attempts As Integer



        iniFilePath = strInI


        SyncLock SettingsLock
            LoadFailed = False

            ' A cached copy is reused only when the file still exists and its last write time
            ' equals the recorded one; a deleted file loses its cache entries and falls through to
            ' a fresh load.
            If INIFileDates.ContainsKey(INIFile) = True Then

                If Not File.Exists(INIFile) Then
                    INIFileDates.Remove(INIFile)
                    INIFiles.Remove(INIFile)
                Else
                    st = File.GetLastWriteTime(INIFile)

                    If st <> INIFileDates.Item(INIFile) Then
                        'ini file has been modified
                    Else
                        If INIFiles.ContainsKey(INIFile) Then
                            AllSectionsKeyPairs = INIFiles.Item(INIFile)
                            AllSections = INISections.Item(INIFile)
                            ' Leaves early with the shared cached dictionaries, so nothing is
                            ' parsed.
                            Exit Sub
                        End If
                    End If
                End If

            End If


            ' Fresh dictionaries are created before any reading, so a failed read leaves the
            ' instance with empty settings rather than the previous ones.
            AllSectionsKeyPairs = New OrderedDictionary
            AllSections = New OrderedDictionary

            'restore from backup if the file has become empty - a serious error
            If FileIsEmptyOrMissing(strInI) AndAlso File.Exists(strInI & ".bak") AndAlso Not FileIsEmptyOrMissing(strInI & ".bak") Then
                ' The backup is copied over the main file only when the main file is empty or
                ' missing and the backup has content; a failed copy is ignored and loading
                ' continues with whatever is on disk.
                Try
                    File.Copy(strInI & ".bak", strInI, True)
                    WriteMon("Warning", "INI file " & strInI & " was empty or missing, restored from backup", "", 0, "HomeSeer", 0, True)
                Catch ex As Exception

                End Try
            End If

            If File.Exists(strInI) Then
                Try

                    ' Retries opening with shared read access every 50 ms; after 100 failures,
                    ' about five seconds, LoadFailed is set and the method exits without touching
                    ' the shared cache.
                    Do
                        Try
                            Dim fs As FileStream = New FileStream(strInI, FileMode.Open, FileAccess.Read, FileShare.Read)
                            Dim reader As StreamReader
                            reader = New StreamReader(fs)

                            sData = reader.ReadToEnd()
                            reader.Close()
                            fs.Close()
                            Exit Do
                        Catch ex As Exception
                            Thread.Sleep(50)
                            Attempts = Attempts + 1
                            If Attempts >= 100 Then
                                LoadFailed = True
                                Exit Sub
                            End If

                        End Try
                    Loop

                    If sData <> "" Then
                        ' Splitting on CR and LF separately turns each CRLF into a line plus an
                        ' empty string; empty strings, like other lines without "=", are dropped
                        ' by the later checks.
                        ss2 = sData.Split(ControlChars.CrLf.ToCharArray)
                        For xi = 0 To ss2.Count - 1
                            aLine = ss2(xi)

                            ' Lines are not trimmed, so an indented header or comment is handled
                            ' as an ordinary line. The name is the text between "[" and the first
                            ' "]", trimmed, e.g. "[ Web ]" gives "Web" under "web"; a repeated
                            ' header keeps the first spelling and its keys merge into the same
                            ' section.
                            If aLine.StartsWith("[") And aLine.EndsWith("]") Then
                                'this is a section header
                                secName = aLine.Substring(1, aLine.IndexOf("]") - 1).Trim()
                                If AllSections.Contains(secName.ToLower) = False Then
                                    AllSections.Add(secName.ToLower, secName)
                                End If

                            ElseIf aLine.StartsWith(";") Or aLine.StartsWith("'") Or aLine.StartsWith("#") Then
                            ElseIf secName <> "" Then
                                ' process line as key-keyvalue pair
                                Dim MySettings As OrderedDictionary
                                ' A key line needs "=" after at least one character, so a line
                                ' starting with "=" or lacking one is skipped; lines before the
                                ' first header are skipped too because secName is still empty.
                                Dim iPos As Integer = aLine.IndexOf("=")
                                If iPos > 0 Then
                                    If AllSectionsKeyPairs.Contains(secName.ToLower) Then
                                        MySettings = AllSectionsKeyPairs.Item(secName.ToLower)
                                    Else
                                        ' A section gets a key dictionary only when its first key
                                        ' line appears, so a header with no keys exists in
                                        ' AllSections but not here.
                                        MySettings = New OrderedDictionary
                                        Try
                                            AllSectionsKeyPairs.Add(secName.ToLower, MySettings)
                                        Catch ex As Exception

                                        End Try
                                    End If
                                    Try
                                        ' Only the first "=" splits the line, so the value may
                                        ' itself contain "="; a later line with the same lowercase
                                        ' trimmed key makes Add throw, which is ignored, so the
                                        ' first occurrence wins.
                                        MySettings.Add(aLine.Substring(0, iPos).ToLower.Trim, aLine.Substring(0, iPos) & Chr(2) & aLine.Substring(iPos + 1))
                                    Catch ex As Exception

                                    End Try
                                End If
                            End If
                        Next

                    End If

                    'Remove last known good values from central structures
                    If INIFiles.ContainsKey(INIFile) Then
                        Try
                            INIFiles.Remove(INIFile)
                        Catch ex As Exception

                        End Try
                    End If

                    If INISections.ContainsKey(INIFile) Then
                        Try
                            INISections.Remove(INIFile)
                        Catch ex As Exception

                        End Try
                    End If


                    'Put new values into central structures
                    Try
                        ' If adding fails, both shared lists are replaced by empty ones,
                        ' discarding the cache of every file, not just this one.
                        INIFiles.Add(INIFile, AllSectionsKeyPairs)
                        INISections.Add(INIFile, AllSections)
                    Catch ex As Exception
                        INIFiles = New SortedList
                        INISections = New SortedList
                    End Try

                    Try
                        ' Recording the write time after parsing lets the next ReadINI for this
                        ' path reuse the cache until the file changes on disk.
                        Dim st2 As Date = File.GetLastWriteTime(INIFile)
                        If INIFileDates.ContainsKey(INIFile) Then
                            'Remove last known good values from central structures
                            Try
                                INIFileDates.Remove(INIFile)
                            Catch ex As Exception
                                INIFileDates = New SortedList
                            End Try
                        End If
                        INIFileDates.Add(INIFile, st2)
                    Catch ex As Exception

                    End Try


                Catch ex As Exception
                    ' Any other failure while parsing or caching is logged, and the instance keeps
                    ' whatever was parsed up to that point.
                    WriteMon("Error", "In ReadINI:" & ex.Message, "", 0, "HomeSeer", 0, True)
                End Try
            Else
                ' When the main settings file is still absent after the backup check, WriteFile
                ' adds one setting and saves, which creates the file.
                If strInI.EndsWith("Config\settings.ini") Or strInI.EndsWith("Config/settings.ini") Then
                    WriteFile("Settings", "gWebSvrPort", "80")  'force creation of settings.ini with default port setting.
                End If

            End If
        End SyncLock


    End Sub

    Sub New()
    End Sub

    ''' <summary>
    ''' Setting the path is the only place the dictionaries are loaded, so changes made to the file
    ''' by other programs are picked up only when INIFile is set again.
    ''' </summary>
    Public Property INIFile As String
        Get
            Return strInI
        End Get
        Set(value As String)
            strInI = FixPath(value)
            ReadINI()
        End Set
    End Property


    ''' <summary>
    ''' Looks the setting up case-insensitively (setting name trimmed, section name not), takes the
    ''' text after Chr(2), trims it and strips surrounding double quotes, so a stored ' "abc" '
    ''' returns abc. A missing section or key, or a call before INIFile is set, when the
    ''' dictionaries are Nothing and the exception is swallowed, returns "".
    ''' </summary>
    Public Function GetFile(ByVal sectionName As String, ByVal settingName As String) As String
        Dim retVal As String = ""
        Dim aLine As String
        Dim Parts() As String
        Dim MySettings As OrderedDictionary

        SyncLock SettingsLock
            Try

                If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
                    MySettings = AllSectionsKeyPairs.Item(sectionName.ToLower)
                    Try
                        aLine = MySettings.Item(settingName.ToLower.Trim())
                        If aLine IsNot Nothing Then
                            Parts = aLine.Split(Chr(2))
                            If Parts IsNot Nothing Then
                                retVal = Parts(1).Trim()
                                If retVal.StartsWith("""") And retVal.EndsWith("""") Then
                                    ' TrimStart and TrimEnd remove every leading and trailing
                                    ' quote, so a value written as ""x"" also comes back as x.
                                    retVal = retVal.TrimStart(Chr(34))
                                    retVal = retVal.TrimEnd(Chr(34))
                                End If
                                Return retVal
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Catch ex As Exception
            End Try
        End SyncLock

        Return ""
    End Function


    ''' <summary>
    ''' Returns each setting of the section as "Key=value", rebuilt from the original key and
    ''' untrimmed value so it matches the source line, e.g. "Port = 80"; order is the order keys
    ''' were first added, and an unknown section gives an empty array.
    ''' </summary>
    Public Function GetSection(ByVal sectionName As String) As String()
        Dim AllSettings As New ArrayList
        Dim Parts() As String
        Dim MySettings As OrderedDictionary

        SyncLock SettingsLock
            Try

                If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
                    MySettings = AllSectionsKeyPairs.Item(sectionName.ToLower)
                    Try
                        For Each Setting As DictionaryEntry In MySettings
                            Dim aLine As String = Setting.Value
                            If aLine IsNot Nothing Then
                                Parts = aLine.Split(Chr(2))
                                AllSettings.Add(Parts(0) & "=" & Parts(1))
                            End If
                        Next
                    Catch ex As Exception
                    End Try
                End If
            Catch ex As Exception
            End Try
        End SyncLock
        Return AllSettings.ToArray(GetType(String))
    End Function


    ''' <summary>
    ''' Walks the section like GetSection but returns a Dictionary keyed by the original, untrimmed,
    ''' case-preserved key text, so lookups on it are case-sensitive and values keep their
    ''' surrounding spaces.
    ''' </summary>
    Public Function GetSectionDict(ByVal sectionName As String) As Dictionary(Of String, String)
        Dim AllSettings As New Dictionary(Of String, String)
        Dim Parts() As String
        Dim MySettings As OrderedDictionary

        SyncLock SettingsLock
            Try
                If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
                    MySettings = AllSectionsKeyPairs.Item(sectionName.ToLower)
                    Try
                        For Each Setting As DictionaryEntry In MySettings
                            Dim aLine As String = Setting.Value
                            If aLine IsNot Nothing Then
                                Parts = aLine.Split(Chr(2))
                                AllSettings.Add(Parts(0), Parts(1))
                            End If
                        Next
                    Catch ex As Exception
                    End Try
                End If
            Catch ex As Exception
            End Try
        End SyncLock
        Return AllSettings
    End Function


    ''' <summary>
    ''' Updates the in-memory setting, then always saves the whole file, even if the edit threw. For
    ''' an existing key, an empty string deletes it, Nothing leaves it unchanged, and any other
    ''' value replaces it along with the new name spelling. A missing key is added for a non-empty
    ''' value or Nothing, creating section entries if needed; an empty string for a missing key does
    ''' nothing.
    ''' </summary>
    Public Sub WriteFile(ByVal sectionName As String, ByVal settingName As String, ByVal settingValue As String)
        Dim line As String
        Dim MySettings As OrderedDictionary

        Try

            SyncLock SettingsLock

                If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
                    MySettings = AllSectionsKeyPairs.Item(sectionName.ToLower)
                Else
                    MySettings = New OrderedDictionary
                End If
                line = MySettings.Item(settingName.ToLower.Trim)
                If line IsNot Nothing Then
                    If settingValue IsNot Nothing AndAlso settingValue = "" Then
                        MySettings.Remove(settingName.ToLower.Trim)
                    ElseIf settingValue IsNot Nothing Then
                        MySettings.Item(settingName.ToLower.Trim) = settingName & Chr(2) & settingValue
                    End If
                Else
                    ' In VB, Nothing compares equal to "", so the explicit Is Nothing test is what
                    ' lets AddSetting's Nothing through; concatenating Nothing adds no text, so
                    ' the stored value ends right after Chr(2) and is saved as "Key=".
                    If settingValue <> "" OrElse settingValue Is Nothing Then
                        line = settingName & Chr(2) & settingValue
                        MySettings.Add(settingName.ToLower.Trim, line)
                        ' A new section is registered under its trimmed name in both dictionaries;
                        ' if the header already exists without keys, only the key dictionary is
                        ' attached.
                        If Not AllSections.Contains(sectionName.ToLower.Trim) Then
                            AllSections.Add(sectionName.ToLower.Trim, sectionName.Trim)
                            AllSectionsKeyPairs.Add(sectionName.ToLower.Trim, MySettings)
                        Else
                            If Not AllSectionsKeyPairs.Contains(sectionName.ToLower.Trim) Then
                                AllSectionsKeyPairs.Add(sectionName.ToLower.Trim, MySettings)
                            End If
                        End If
                    End If
                End If
            End SyncLock

        Catch ex As Exception
        End Try
        SaveSettings()

    End Sub

    ''' <summary>
    ''' Passes Nothing so a missing key is created with an empty value while an existing key keeps
    ''' its value.
    ''' </summary>
    Sub AddSetting(ByVal sectionName As String, ByVal settingName As String)
        WriteFile(sectionName, settingName, Nothing)
    End Sub

    ''' <summary>
    ''' Removes one key, matched case-insensitively after trimming, and saves only when a key was
    ''' actually removed; the section header stays even if it becomes empty.
    ''' </summary>
    Sub DeleteSetting(ByVal sectionName As String, ByVal settingName As String)
        Dim MySettings As OrderedDictionary
        Dim SettingFound As Boolean

        SyncLock SettingsLock

            Try

                If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
                    MySettings = AllSectionsKeyPairs.Item(sectionName.ToLower)

                    If MySettings.Contains(settingName.Trim.ToLower) Then
                        MySettings.Remove(settingName.Trim.ToLower)
                        SettingFound = True
                    End If
                End If
            Catch ex As Exception

            End Try
        End SyncLock

        If SettingFound Then SaveSettings()

    End Sub


    ''' <summary>
    ''' Drops a section that has keys together with its header, then saves in every case; errors
    ''' from the removal or the save are logged with the file path.
    ''' </summary>
    Public Sub ClearSection(ByRef sectionName As String)
        Try
            SyncLock SettingsLock

                If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
                    AllSectionsKeyPairs.Remove(sectionName.ToLower)

                    If AllSections.Contains(sectionName.ToLower) Then
                        AllSections.Remove(sectionName.ToLower)
                    End If
                End If
            End SyncLock
            SaveSettings()
        Catch ex As Exception
            WriteMon("Error", "In ClearSection:" & ex.Message & " INI:" & INIFile, "", 0, "HomeSeer", 0, True)
        End Try
    End Sub


    ''' <summary>
    ''' Rebuilds the whole file text: each section in AllSections order as "[Name]" with its
    ''' first-seen spelling, followed by its keys as "Key=value" in insertion order, all joined with
    ''' CRLF. Comments, blank lines and lines before the first header are not kept.
    ''' </summary>
    Private Sub SaveSettings()
        Dim section As String = ""
        Dim key As String = ""
        Dim value As String = ""
        Dim sValue As String
        Dim ss() As String
        Dim s As New StringBuilder()
        Dim MySettings As OrderedDictionary

        Try
            SyncLock SettingsLock

                If LoadFailed Then
                    WriteMon("Warning", "Not saving INI file " & INIFile & " because it could not be read earlier", "", 0, "HomeSeer", 0, True)
                    Exit Sub
                End If

                For Each Sectdict As DictionaryEntry In AllSections
                    section = Sectdict.Value
                    s.Append("[" & section & "]" & ControlChars.CrLf)
                    section = section.ToLower

                    If AllSectionsKeyPairs.Contains(section) Then
                        MySettings = AllSectionsKeyPairs.Item(section)

                        For Each pair As DictionaryEntry In MySettings
                            sValue = pair.Value

                            If sValue IsNot Nothing Then
                                If sValue <> "" Then
                                    ss = sValue.Split(Chr(2))
                                    s.Append(ss(0) & "=" & ss(1) & ControlChars.CrLf)
                                End If
                            End If

                        Next
                    End If
                Next


                Try
                    ' A failed write is only logged; the edits stay in memory and the next save
                    ' writes them again.
                    WriteAllTextAtomic(strInI, s.ToString)
                Catch ex As Exception
                    WriteMon("Warning", "Could not write to INI file " & INIFile & ":" & ex.Message, "", 0, "HomeSeer", 0, True)

                End Try

                Try
                    ' Storing the new write time marks the cache as current, so a later ReadINI of
                    ' this path reuses these dictionaries instead of reparsing the file just
                    ' written.
                    Dim st As Date = File.GetLastWriteTime(INIFile)
                    If INIFileDates.ContainsKey(INIFile) Then
                        'Remove last known good values from central structures
                        Try
                            INIFileDates.Remove(INIFile)
                        Catch ex As Exception
                            INIFileDates = New SortedList
                        End Try
                    End If
                    INIFileDates.Add(INIFile, st)
                Catch ex As Exception

                End Try

            End SyncLock
        Catch ex As Exception

            WriteMon("Error", "Saving INI file: " & ex.Message & " File:" & INIFile, "", 0, "HomeSeer", 0, True)
        End Try
    End Sub

End Class
