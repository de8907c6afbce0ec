<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program as its start sets it up, once for all tests (with no saved settings), and what it logs.
''' </summary>
Friend Module Host
    Private ReadOnly Started As New Lazy(Of Boolean)(
        Function()
            If Directory.Exists(FixPath(gExePath & "\Config")) Then Directory.Delete(FixPath(gExePath & "\Config"), True)
            SyvoNia.Start.Init()
            Return True
        End Function)

    Function Run(line As String) As String
        Return If(Started.Value, SyvoNia.Start.Handle(line), "")
    End Function

    ''' <summary>What the program and its stand-ins log while the action runs, and until the log
    ''' holds the text given.</summary>
    Function Logged(action As Action, Optional until As String = "") As String
        Dim log As New StringWriter, console As TextWriter = System.Console.Out
        System.Console.SetOut(TextWriter.Synchronized(log))
        Try
            action()
            WaitFor(Function() log.ToString().Contains(until))
        Finally
            System.Console.SetOut(console)
        End Try
        Return log.ToString()
    End Function

    ''' <summary>Waits up to ten seconds for the condition.</summary>
    Function WaitFor(condition As Func(Of Boolean)) As Boolean
        Dim limit As Date = Now.AddSeconds(10)
        Do Until condition() OrElse Now > limit
            Threading.Thread.Sleep(50)
        Loop
        Return condition()
    End Function
End Module
