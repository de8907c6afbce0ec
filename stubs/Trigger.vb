' Stand-in for the script engine: it logs the script call that it is given.
Public Class Trigger
    Public Shared Sub TriggerRunScript(script As String, ParamArray options() As Object)
        Console.WriteLine("Script run: " & script)
    End Sub
End Class
