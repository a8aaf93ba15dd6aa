''' <summary>
''' Checks how Main joins a host and how it ends: with a reachable host it starts the engine, runs
''' InitIO and lists the plug-in, while with a host it cannot reach it prints a message and leaves
''' no host set.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub StartJoinsHomeSeerAndEndsWithIt()
        Dim sOut As String = RunMain("quit")
        Assert.Contains("InitIO: " & vbLf, sOut.Replace(vbCr, ""))
        Assert.IsType(Of MCSSPRINKLERS_2009.HSPI)(Main.plugin.omcsSprinklers)
        Assert.Contains("MCSSPRINKLERSP", Util.hs.GetPluginsList())
    End Sub

    <Fact>
    Public Sub ServerElsewhereEndsWithAMessage()
        Util.hs = Nothing
        Dim sOut As String = Output(Sub() Main.Main({"server=homeseer.invalid"}))
        Assert.StartsWith("Cannot connect to HomeSeer at homeseer.invalid", sOut)
        Assert.Null(Util.hs)
    End Sub
End Class
