' Stand-in for the remote-access service and the ASCII interface (gPISC_Ref): it logs what it is
' asked to do.
Public Class clsPISC
    Public Sub MyHSStartStop(start As Boolean)
        Console.WriteLine("Remote access " & If(start, "started", "stopped"))
    End Sub

    Public Sub StartASCII()
        Console.WriteLine("ASCII interface started")
    End Sub
End Class
