Public Class StartTests
    <Fact>
    Public Sub StartJoinsHomeSeerAndEndsWithIt()
        Dim sOut As String = RunMain("quit")
        Assert.Contains("InitIO: " & vbLf, sOut.Replace(vbCr, ""))
        Assert.IsType(Of MCSSPRINKLERS_2009.HSPI)(HSPI_MCSSPRINKLERSP.Main.plugin.omcsXAP)
        Assert.Contains("MCSSPRINKLERSP", HSPI_MCSSPRINKLERSP.Util.hs.GetPluginsList())
    End Sub

    <Fact>
    Public Sub ServerElsewhereEndsWithAMessage()
        HSPI_MCSSPRINKLERSP.Util.hs = Nothing
        Dim sOut As String = Output(Sub() HSPI_MCSSPRINKLERSP.Main.Main({"server=homeseer.invalid"}))
        Assert.StartsWith("Cannot connect to HomeSeer at homeseer.invalid", sOut)
        Assert.Null(HSPI_MCSSPRINKLERSP.Util.hs)
    End Sub
End Class
