' Runs the program as its user does: Main joined to the HomeSeer stand-in, with console lines on its input.
Module Program
    ' What the action printed.
    Function Output(ByVal action As Action) As String
        Dim oOut As TextWriter = Console.Out
        Dim sOut As New StringWriter
        Console.SetOut(sOut)
        Try
            action()
        Finally
            Console.SetOut(oOut)
        End Try
        Return sOut.ToString
    End Function

    ' What Main printed, given these console lines and then the end of input.
    Function RunMain(ByVal ParamArray lines() As String) As String
        Console.SetIn(New StringReader(String.Join(vbLf, lines)))
        Return Output(Sub() Main.Main({"server=127.0.0.1"}))
    End Function

    ' The plug-in after a start that ran to the end of its input, still joined to that host.
    Function Joined() As HSPI
        RunMain()
        Return Main.plugin
    End Function
End Module
