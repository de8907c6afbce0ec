''' <summary>
''' The configuration database: the devices, kept in an XML file.
''' </summary>
Public Class clsHSDB
    Public Devices As New List(Of Classes.DeviceClass)

    ''' <summary>
    ''' Loads the devices of a database file; a bare file name is looked up in Data\. False when the
    ''' file is missing or is not a database.
    ''' </summary>
    Public Function LoadConfig(file As String) As Boolean
        Dim path As String = FixPath(file)
        If IO.Path.GetFileName(path) = path Then path = FixPath(gExePath & "\Data\" & path)
        Try
            Using s As IO.Stream = IO.File.OpenRead(path)
                Devices = New Xml.Serialization.XmlSerializer(GetType(List(Of Classes.DeviceClass)), New Xml.Serialization.XmlRootAttribute("Devices")).Deserialize(s)
            End Using
            Return True
        Catch ex As Exception
            WriteMon("Error", "Loading configuration database " & path & ": " & ex.Message)
            Return False
        End Try
    End Function
End Class
