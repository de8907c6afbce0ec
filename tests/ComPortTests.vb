Imports System.IO.Ports

''' <summary>
''' Drives clsComPorts with lines of the "com Method arg ..." form and checks "result: " answers,
''' against port n's device at /dev/ttyUSBn.
''' </summary>
Public Class ComPortTests
    ''' <summary>The other end of a COM port's stand-in device.</summary>
    Private Shared Function Peer(port As Integer) As SerialPort
        Dim device As New SerialPort("/dev/ttyUSB" & port & ".peer", 9600)
        device.Open()
        Return device
    End Function

    <Fact>
    Sub ARawPortSendsAndReceives()
        Using device As SerialPort = Peer(100)
            ' The arguments are port 100, settings "baud,parity,data bits,stop bits", and 0, which
            ' the test names tie to a raw port.
            Assert.Equal("result: ", Run("com OpenComPort 100 9600,n,8,1 0"))
            Try
                ' Handle unescapes \r\n into CR LF, so 7 bytes plus "AB" give the 9 that are
                ' awaited.
                Run("com SendToComPort 100 hello\r\n")
                Run("com SendToComPortBytes 100 AB")
                Assert.True(WaitFor(Function() device.BytesToRead = 9))
                Assert.Equal("hello" & vbCrLf & "AB", device.ReadExisting())

                device.Write("from the device")
                ' The port receives on its own thread, so the count of 15 characters is polled
                ' for.
                Assert.True(WaitFor(Function() Run("com GetComPortCount 100") = "result: 15"))
                Assert.Equal("result: from the device", Run("com GetComPortData 100"))
                ' GetComPortData empties the buffer, so the count returns to 0.
                Assert.Equal("result: 0", Run("com GetComPortCount 100"))
                Assert.Equal("result: ", Run("com SetComPortRTSDTR 100 True False"))
            Finally
                Run("com CloseComPort 100")
            End Try
            ' A send on a closed port is refused and only logged.
            Assert.Contains("Attempt to send to COM port 100, port is not open", Logged(Sub() Run("com SendToComPort 100 late")))
        End Using
    End Sub

    <Fact>
    Sub ATerminatorPortRunsItsScriptOncePerLine()
        Using device As SerialPort = Peer(1)
            Run("com OpenComPort 1 9600,n,8,1 1 lines.vb OnLine")
            Try
                ' "thr" has no line end, so it stays buffered (count 3) and runs no script until
                ' the next write completes "three".
                Dim log As String = Logged(Sub() device.Write("one" & vbCrLf & "two" & vbCrLf & "thr"), "two")
                Assert.Contains("Script run: lines.vb(""OnLine"",""one"")", log)
                Assert.Contains("Script run: lines.vb(""OnLine"",""two"")", log)
                Assert.DoesNotContain("thr", log)
                Assert.Equal("result: 3", Run("com GetComPortCount 1"))

                log = Logged(Sub() device.Write("ee" & vbCrLf), "three")
                Assert.Contains("Script run: lines.vb(""OnLine"",""three"")", log)
                Assert.Single(log.Split({"Script run"}, StringSplitOptions.None).Skip(1))

                log = Logged(Sub() device.Write("say ""hi""" & vbCrLf), "say")
                ' Quotes in a line are doubled inside the script's quoted argument.
                Assert.Contains("Script run: lines.vb(""OnLine"",""say """"hi"""""")", log)
            Finally
                Run("com CloseComPort 1")
            End Try
        End Using
    End Sub

    <Fact>
    Sub APortMustBeFreeWithinTheLimitAndHaveADevice()
        Run("com OpenComPort 0 9600,n,8,1 0")
        Try
            ' A second open of an open port answers with the error text as its result, not as an
            ' error line.
            Assert.Equal("result: Error: Port in use", Run("com OpenComPort 0 9600,n,8,1 0"))
        Finally
            Run("com CloseComPort 0")
        End Try
        Assert.Equal("result: Invalid port number given, max number is 100", Run("com OpenComPort 101 9600,n,8,1 0"))
        ' Port 7 has no device, so the OS's open failure comes back as the result.
        Assert.Equal("result: Error: No such file or directory", Run("com OpenComPort 7 9600,n,8,1 0"))
    End Sub
End Class
