''' <summary>
''' Drives Main through console lines fed by RunMain and checks what each command does to the engine
''' and the zone devices. The commands covered are page requests, form posts, an uploaded zone file,
''' control and value commands, script calls by member name, and quit. Expected rows come from the
''' zone file the start loads: A1 Front lawn and A2 Side beds in area 1, with 10 and 15 minutes, and
''' B1 Back lawn in area 2.
''' </summary>
Public Class ConsoleTests
    <Fact>
    Public Sub PagesReachTheEngineWithNameAndQuery()
        ' %31 is the URL escape of 1, so the engine gets zone A1 with 3 minutes; the row shows
        ' twice, once for page and again for genpage, since the zone keeps running.
        Dim sOut As String = RunMain("page MCSSPRINKLERSP zone=A%31&minutes=3", "genpage /MCSSPRINKLERSP", "page Other")
        Assert.Equal(2, UBound(Split(sOut, "<td>A1</td><td>Front lawn</td><td>1</td><td>On</td><td>3</td>")))
        ' The engine answers this text for a page name other than the plug-in's own.
        Assert.Contains("Unknown page Other", sOut)
    End Sub

    <Fact>
    Public Sub FormPostsChangeTheEngine()
        ' minutes=0 stops B1, so the Off row must come after the On row in the output.
        Dim sOut As String = RunMain("post MCSSPRINKLERSP zone=B1&minutes=5", "pageput zone=B1&minutes=0")
        Dim iOn As Integer = sOut.IndexOf("<td>B1</td><td>Back lawn</td><td>2</td><td>On</td><td>5</td>")
        Assert.True(iOn > 0)
        Assert.True(sOut.IndexOf("<td>B1</td><td>Back lawn</td><td>2</td><td>Off</td>", iOn) > iOn)
    End Sub

    <Fact>
    Public Sub UploadedZoneFileIsSavedAndLoaded()
        Dim sBody As String = Path.GetTempFileName
        ' A multipart body holding a plain note field and a settings file part; the file is saved
        ' under its given name in the html Cache folder and then loaded in place of the zones.
        File.WriteAllText(sBody, String.Join(vbCrLf, "----------abc", "Content-Disposition: form-data; name=""note""", "", "hello",
                                             "----------abc", "Content-Disposition: form-data; name=""settings""; filename=""zones.ini""",
                                             "Content-Type: text/plain", "", "C1=3,7,Hedge", "----------abc--", ""))
        Dim sOut As String = RunMain("post MCSSPRINKLERSP @" & sBody)
        ' C1=3,7,Hedge parses as code C1, area 3, 7 minutes and name Hedge; nothing started it, so
        ' its row shows Off.
        Assert.Contains("<td>C1</td><td>Hedge</td><td>3</td><td>Off</td>", sOut)
        Assert.Equal("C1=3,7,Hedge", File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "html", "Cache", "zones.ini")))
    End Sub

    <Fact>
    Public Sub ControlSetsTwoDevicesThroughSetIO()
        ' control sets device 1 to 100 and device 3 to 0: A1 starts for its own 10 minutes, since
        ' a start through SetIO takes the zone's minutes, and B1, running since the call before,
        ' stops.
        Dim sOut As String = RunMain("call SetManualControl B1 5", "control 1 100 3 0")
        Assert.Contains("1 | A1 | Front lawn | MCSSPRINKLERSP | 100 | Watering, 10 min", sOut)
        Assert.Contains("3 | B1 | Back lawn | MCSSPRINKLERSP | 0 | Off", sOut)
    End Sub

    <Fact>
    Public Sub ValueChangeStartsAndStopsTheZone()
        ' A value change on device 2 starts A2 for its own 15 minutes, and a change back to 0
        ' stops it.
        Dim sOut As String = RunMain("value 2 100", "value 2 0")
        Assert.Contains("2 | A2 | Side beds | MCSSPRINKLERSP | 100 | Watering, 15 min", sOut)
        Assert.Contains("2 | A2 | Side beds | MCSSPRINKLERSP | 0 | Off", sOut)
    End Sub

    <Fact>
    Public Sub ScriptCallsReachMembersByName()
        Dim sOut As String = RunMain("call SetManualControl A2 4", "call OverallStatus True", "get MaxDevices", "set ActionAdvancedMode True", "get ActionAdvancedMode")
        ' The output lines in order are the status with HTML stripped, MaxDevices 3 for three
        ' zones, an empty line from the set, and then the property read back.
        Assert.Contains("Side beds (A2) watering, 4 min left" & vbLf & "3" & vbLf & vbLf & "True", sOut.Replace(vbCr, ""))
        ' Unknown member names give Nothing for both functions and property reads.
        Assert.Null(Main.plugin.PluginFunction("NoSuch", Nothing))
        Assert.Null(Main.plugin.PluginPropertyGet("NoSuch", Nothing))
    End Sub

    <Fact>
    Public Sub QuitStopsRunningZonesAndEnds()
        ' Lines after quit are not run: A1 is stopped on the way out, while A2's device keeps its
        ' empty string.
        RunMain("call SetManualControl A1 5", "quit", "call SetManualControl A2 5")
        Assert.Equal("Off", Util.hs.DeviceString(1))
        Assert.Equal("", Util.hs.DeviceString(2))
    End Sub
End Class
