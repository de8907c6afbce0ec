Imports System.Reflection
Imports Scheduler

Namespace SyvoNia
    ''' <summary>
    ''' The start: loads the settings and the configuration database, creates the COM ports and the
    ''' setup page, then does the host's part, one request a line on standard input until it ends:
    '''   post Handler field value   a setup field post: the handler with post True
    '''   state Handler field        a field-state query: the handler with post False
    '''   com Method arg ...         a public clsComPorts method with its arguments; the last one takes
    '''                              the rest of the line, and escapes such as \r\n stand for their characters
    ''' Each answer is the result, then the page's propertySet and pageCommands, which are then cleared.
    ''' </summary>
    Friend Module Start
        Friend ComPorts As clsComPorts
        Friend SetupPage As WebUISetup

        Sub Main()
            Init()
            Dim line As String = Console.ReadLine()
            Do While line IsNot Nothing
                Console.WriteLine(Handle(line))
                line = Console.ReadLine()
            Loop
            ' The COM port threads run for the life of the program.
            Environment.Exit(0)
        End Sub

        Sub Init()
            SettingsManager.LoadSettings()
            HSDB.LoadConfig(gConfigFilename)
            ComPorts = New clsComPorts
            SetupPage = New WebUISetup(WebUISetup.PAGE_NAME)
        End Sub

        Function Handle(line As String) As String
            Try
                Dim kind As String = line.Split(" "c)(0)
                Dim target As Object = If(kind = "com", CObj(ComPorts), SetupPage)
                Dim method As MethodInfo = target.GetType().GetMethod(line.Split(" "c)(1))
                Dim params() As ParameterInfo = method.GetParameters()
                Dim args As List(Of String) = line.Split({" "c}, If(kind = "com", params.Length, 2) + 2).Skip(2).ToList()
                If kind = "com" Then
                    args = args.ConvertAll(AddressOf Text.RegularExpressions.Regex.Unescape)
                Else
                    If args.Count < 2 Then args.Add("")
                    args.Add(CStr(kind = "post"))
                End If
                Dim values(params.Length - 1) As Object
                For i As Integer = 0 To params.Length - 1
                    If i >= args.Count Then
                        values(i) = If(params(i).IsOptional, params(i).DefaultValue, Nothing)
                    ElseIf params(i).ParameterType Is GetType(Byte()) Then
                        values(i) = Text.Encoding.Default.GetBytes(args(i))
                    Else
                        values(i) = CTypeDynamic(args(i), params(i).ParameterType)
                    End If
                Next
                Return "result: " & CStr(method.Invoke(target, values)) & Taken("propertySet", SetupPage.propertySet) & Taken("pageCommands", SetupPage.pageCommands)
            Catch ex As Exception
                Return "error: " & If(ex.InnerException, ex).Message
            End Try
        End Function

        Private Function Taken(name As String, list As Specialized.NameValueCollection) As String
            Dim text As String = String.Concat(list.AllKeys.Select(Function(key) vbLf & name & ": " & key & "=" & list(key)))
            list.Clear()
            Return text
        End Function
    End Module
End Namespace
