''' <summary>
''' Sets and reads the settings: the Global_Vars field of each name, saved in Config\settings.ini.
''' </summary>
Public Class SettingsManager
    ''' <summary>
    ''' Saves name=value under [section]; unless iniOnly, the Global_Vars field of that name is set too.
    ''' </summary>
    Public Shared Sub setVar(section As String, name As String, value As Object, Optional iniOnly As Boolean = False)
        If Not iniOnly Then SetGlobal(name, CStr(value))
        SettingsINI().WriteFile(section, name, CStr(value))
    End Sub

    ''' <summary>
    ''' The Global_Vars field of that name, or Nothing.
    ''' </summary>
    Public Shared Function getVar(name As String) As Object
        Return GetType(Global_Vars).GetField(name)?.GetValue(Nothing)
    End Function

    ''' <summary>
    ''' Loads the saved [Settings] into the Global_Vars fields.
    ''' </summary>
    Public Shared Sub LoadSettings()
        For Each setting As KeyValuePair(Of String, String) In SettingsINI().GetSectionDict("Settings")
            SetGlobal(setting.Key, setting.Value)
        Next
    End Sub

    Private Shared Sub SetGlobal(name As String, value As String)
        Dim field As Reflection.FieldInfo = GetType(Global_Vars).GetField(name)
        If field IsNot Nothing Then field.SetValue(Nothing, CTypeDynamic(value, field.FieldType))
    End Sub
End Class
