''' <summary>
''' Checks the engine as the plug-in reaches it after a start. It covers the zone devices and page
''' made by InitIO, the script functions that run and report a zone, the trigger and action strings,
''' and the hardware members that only log. The first test reads the console's device listing, and
''' the others take a plug-in from Joined and call it directly.
''' </summary>
Public Class EngineTests
    <Fact>
    Public Sub InitIOMakesZoneDevicesAndRegistersThePage()
        Dim sOut As String = RunMain("devices")
        ' Each zone device gets the Off=0 and On=100 pairs, the plug-in's interface name and
        ' status 0, since no zone has run yet.
        Assert.Contains("1 | A1 | Front lawn | MCSSPRINKLERSP | 0 |  |  | Off=0,On=100", sOut)
        Assert.Contains("3 | B1 | Back lawn | MCSSPRINKLERSP | 0 |  |  | Off=0,On=100", sOut)
        ' The page link carries the plug-in name as link, Sprinklers as text, and the name
        ' followed by Sprinklers as title.
        Assert.Contains("RegisterLink MCSSPRINKLERSP MCSSPRINKLERSP Sprinklers MCSSPRINKLERSP Sprinklers", sOut)
    End Sub

    <Fact>
    Public Sub ScriptFunctionsRunAZoneAndTellItsState()
        Dim p As HSPI = Joined()
        Dim iRef As Integer = Util.hs.DeviceExistsCode("A1")
        ' Clears the previous zone of every area, so this test starts with none recorded.
        p.ForceNewDay()
        p.SetManualControl("A1", 5)
        Assert.Equal(100, Util.hs.DeviceValue(iRef))
        Assert.Equal("Watering, 5 min", Util.hs.DeviceString(iRef))
        Assert.Equal("A1", p.CurrentSprinklerZone(1))
        ' Area 1 holds A1 then A2 in file order; A1 runs at index 0, so the next is (0 + 1) Mod 2
        ' = 1, which is A2.
        Assert.Equal("A2", p.NextSprinklerZone(1))
        Assert.Equal(5L, p.ScheduledMinutes("A1"))
        ' Less than a minute has passed and the elapsed minutes are truncated to 0, so all 5
        ' remain.
        Assert.Equal(5L, p.RemainingMinutes("A1"))
        Assert.Equal("<b>Front lawn</b> (A1) watering, 5 min left", p.OverallStatus(False))
        Assert.Equal("Front lawn (A1) watering, 5 min left", p.OverallStatus(True))
        p.SetManualControl("A1", 0)
        Assert.Equal("", p.CurrentSprinklerZone(1))
        ' Stopping A1 records it as area 1's previous zone until ForceNewDay clears the record.
        Assert.Equal("A1", p.PreviousSprinklerZone(1))
        Assert.Equal("Off", Util.hs.DeviceString(iRef))
        Assert.Equal("All zones idle", p.OverallStatus(True))
        p.ForceNewDay()
        Assert.Equal("", p.PreviousSprinklerZone(1))
        Assert.Equal("bold", p.RemoveHTML("<b>bold</b>"))
        ' A settings file that does not exist gives False.
        Assert.False(p.LoadSettings("missing.ini"))
        ' With tracing on, the SetIO line is logged under the plug-in name, and command 2 starts
        ' A1 for its own minutes.
        p.Trace = 1
        Assert.Contains("MCSSPRINKLERSP: SetIO A1 command 2", Output(Sub() p.Exec(Nothing, "A", "1", 2, 0, 0, 0)))
        p.Trace = 0
        Assert.Equal("A1", p.CurrentSprinklerZone(1))
        ' Command 3 stops the zone, here through ExecWait with tracing off.
        p.ExecWait(Nothing, "A", "1", 3, 0, 0, 0)
        Assert.Equal("", p.CurrentSprinklerZone(1))
    End Sub

    <Fact>
    Public Sub TriggerAndActionStringsNameTheZones()
        Dim p As HSPI = Joined()
        Assert.Contains("<option value=""A2"" selected>Side beds</option>", p.TriggerUI("A2"))
        Assert.Equal("When Side beds starts watering", p.TriggerUIFormat("A2"))
        Assert.Equal("", p.ValidateTriggerUI("A2"))
        Assert.Equal("Unknown zone Z9", p.ValidateTriggerUI("Z9"))
        ' In the action string B1,7 the first part selects the zone and the second gives 7
        ' minutes, which replace the zone's own.
        Assert.Contains("<option value=""B1"" selected>Back lawn</option>", p.ActionUI("B1,7"))
        Assert.Equal("Water Back lawn for 7 minutes", p.ActionUIFormat("B1,7"))
        Assert.Equal("Unknown zone Z9", p.ValidateActionUI("Z9,3"))
        p.TriggerAction("B1,7")
        Assert.Equal("B1", p.CurrentSprinklerZone(2))
        ' B1 has just started for 7 minutes, so all 7 remain.
        Assert.Equal(7L, p.RemainingMinutes("B1"))
    End Sub

    <Fact>
    Public Sub HardwarePassThroughsAnswerNothing()
        Dim p As HSPI = Joined()
        Dim sLog As String = Output(Sub()
                                        Assert.Equal("", p.InitX10(1))
                                        Assert.Equal("", p.InitIR(1))
                                        Assert.Equal("", p.VideoAsp(Nothing, Nothing))
                                        Assert.Equal(0, p.MaxKeys + p.KeyColor(1))
                                        ' Or, not OrElse, makes all three members run and log, so
                                        ' the block makes 16 calls and each logs once.
                                        Assert.False(p.SupportsIRMatch Or p.IsMatchable(1) Or p.KeyLearnable(1))
                                        p.ShutDownX10()
                                        p.ShutDownIR()
                                        p.SetZone(1)
                                        p.PlayIR(1)
                                        p.LearnIR2(1)
                                        p.SelectMenu("Zones")
                                        p.ButtonPressEx("On", Nothing)
                                        p.VREvent()
                                    End Sub)
        Assert.Equal(16, UBound(Split(sLog, ": no such hardware")))
        Assert.Equal(3, p.MaxDevices)
        ' Three zones spread over two distinct areas.
        Assert.Equal(2, p.MaxZones)
    End Sub
End Class
