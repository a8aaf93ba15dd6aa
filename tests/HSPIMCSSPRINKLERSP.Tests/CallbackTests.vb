''' <summary>
''' Checks the callback side of the plug-in, which the sprinkler engine calls back into. It covers
''' reading and writing device status, value, string and last change by device code, and setting
''' device properties on host devices. It also covers start-up styling, interface renaming and the
''' link and page registration services. Each test takes a plug-in from Joined, so the three zone
''' devices exist before it acts, and devices the test adds sit beside them on the same host.
''' </summary>
Public Class CallbackTests
    <Fact>
    Public Sub DevicesAreReachedByCode()
        Dim p As HSPI = Joined()
        ' Q9 is the code of no device; the test pins the status, last change and string the
        ' plug-in answers for it.
        Assert.Equal(17, p.DeviceStatus("Q9"))
        Assert.Equal(#1/1/2000#, p.DeviceLastChange("Q9"))
        Assert.Equal("", p.DeviceString("Q9"))
        ' On zone device A1 a new value leaves the status at 0, while on X1 below, a device of
        ' another interface, the same call moves the status with the value.
        p.SetDeviceValue("A1", 7)
        Assert.Equal(7, p.DeviceValue("A1"))
        Assert.Equal(0, p.DeviceStatus("A1"))
        Dim dv As Scheduler.Classes.DeviceClass = Util.hs.GetDeviceByRef(Util.hs.NewDeviceRef("Garden light"))
        dv.Code(Nothing) = "X1"
        dv.Interface(Nothing) = "Lights"
        p.SetDeviceValue("X1", 9)
        p.SetDeviceString("X1", "Dim")
        p.SetDeviceLastChange("X1", #6/1/2026#)
        Assert.Equal(9, p.DeviceValue("X1"))
        Assert.Equal(9, p.DeviceStatus("X1"))
        Assert.Equal("Dim", p.DeviceString("X1"))
        Assert.Equal(#6/1/2026#, p.DeviceLastChange("X1"))
        ' UBound of Split equals the number of matches, so 3 means one log line for each of the
        ' three writes to the unknown code.
        Dim sLog As String = Output(Sub()
                                        p.SetDeviceStatus("Q9", 1)
                                        p.SetDeviceString("Q9", "Dry")
                                        p.SetDeviceLastChange("Q9", Now)
                                    End Sub)
        Assert.Equal(3, UBound(Split(sLog, "MCSSPRINKLERSP: Device Q9 not recognized by HS")))
    End Sub

    <Fact>
    Public Sub DevicePropertiesLandOnTheHostDevice()
        Dim p As HSPI = Joined()
        Dim iRef As Integer = Util.hs.NewDeviceRef("Valve")
        Dim dv As Scheduler.Classes.DeviceClass = Util.hs.GetDeviceByRef(iRef)
        p.Device_Name(dv) = "Drip valve"
        p.Device_Code(dv) = "D1"
        ' The plug-in's default property writes the device location, as the host-side check
        ' against Location shows.
        p(dv) = "Garden"
        p.Device_TypeString(dv) = "Valve"
        p.Device_Interface(dv) = "MCSSPRINKLERSP"
        ' IOMisc is read back only through the plug-in; the host-side list checks Interface in its
        ' place.
        p.Device_IOMisc(dv) = "relay 4"
        Assert.Equal({"Drip valve", "D1", "Garden", "Valve", "MCSSPRINKLERSP"}, {dv.Name(Nothing), dv.Code(Nothing), dv.Location(Nothing), dv.Device_Type_String(Nothing), dv.Interface(Nothing)})
        Assert.Equal({"Drip valve", "D1", "Garden", "Valve", "relay 4"}, {p.Device_Name(dv), p.Device_Code(dv), p(dv), p.Device_TypeString(dv), p.Device_IOMisc(dv)})
        Assert.Equal(iRef, p.Device_Ref(dv))
        ' Both ways of giving controls are checked: On/Off buttons on Valve and two value pairs
        ' added on Pump, and each device must end with controls at 0 and 100.
        p.Device_OnOff_Buttons(dv)
        Dim iPump As Integer = Util.hs.NewDeviceRef("Pump")
        p.DeviceVSP_Add(iPump, "OFF", 0, HomeSeerAPI.ePairStatusControl.Both, True)
        p.DeviceVSP_Add(iPump, "ON", 100, HomeSeerAPI.ePairStatusControl.Both, True)
        Dim dvPump As Scheduler.Classes.DeviceClass = Util.hs.GetDeviceByRef(iPump)
        ' With Pump's extra data set to Nothing, IOMisc reads back as an empty string.
        dvPump.PlugExtraData_Set(Nothing) = Nothing
        Assert.Equal("", p.Device_IOMisc(dvPump))
        For Each iDevice As Integer In {iRef, iPump}
            Assert.Equal({0.0, 100.0}, CType(p.CAPIGetControl(iDevice), HomeSeerAPI.CAPI.CAPIControl()).Select(Function(c) c.ControlValue))
        Next
    End Sub

    <Fact>
    Public Sub StartUpStylesPagesRenamesInterfacesAndListsNames()
        Dim sCss As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "html", "css", "hs.css")
        ' The sheet starts with no table header classes, so any .tableheader rules afterwards come
        ' from the plug-in.
        File.WriteAllText(sCss, "body { }")
        ' The engine object is cleared before each of the two starts, RunMain here and Joined
        ' below.
        Main.plugin.omcsSprinklers = Nothing
        RunMain()
        Main.plugin.omcsSprinklers = Nothing
        Dim p As HSPI = Joined()
        Dim sStyles As String = File.ReadAllText(sCss)
        ' After two starts there is exactly one .tableheader1 rule, so a second start does not add
        ' the rules again.
        Assert.Equal(1, UBound(Split(sStyles, ".tableheader1")))
        Assert.Contains(".tableheader8", sStyles)
        ' A device still bearing the older interface name is renamed by RestartPlugin, while the
        ' X10 device is left alone.
        Dim dvOld As Scheduler.Classes.DeviceClass = Util.hs.GetDeviceByRef(Util.hs.NewDeviceRef("Lamp"))
        dvOld.Interface(Nothing) = "mcsSprinklers 2009"
        Dim dvOther As Scheduler.Classes.DeviceClass = Util.hs.GetDeviceByRef(Util.hs.NewDeviceRef("Lamp"))
        dvOther.Interface(Nothing) = "X10"
        p.RestartPlugin()
        Assert.Equal("MCSSPRINKLERSP", dvOld.Interface(Nothing))
        Assert.Equal("X10", dvOther.Interface(Nothing))
        ' Two devices are named Lamp, but the expected list holds that name once, after the three
        ' zones.
        Assert.Equal({"Front lawn", "Side beds", "Back lawn", "Lamp"}, p.GetDeviceNames())
    End Sub

    <Fact>
    Public Sub HostServicesAnswer()
        Dim p As HSPI = Joined()
        Assert.NotNull(p.GetEventEnumerator())
        Dim oLink As New MCSSPRINKLERS_2009.HSPI.PageLink With {.link = "zones_config", .linktext = "Zones", .page_Title = "Zone setup"}
        Dim sOut As String = Output(Sub()
                                        p.RegisterMenu("zones_menu", "Zones", "1.0")
                                        p.RegisterConfigLink(oLink)
                                        p.RegisterHelpLink(oLink)
                                    End Sub)
        ' RegisterMenu is logged as a RegisterLink whose link text appears twice, the second time
        ' in the title position.
        Assert.Contains("RegisterLink MCSSPRINKLERSP zones_menu Zones Zones 1.0", sOut)
        Assert.Contains("RegisterConfigLink MCSSPRINKLERSP zones_config Zones Zone setup", sOut)
        ' The config and help links share the link zones_config, and RegisterPage for it is logged
        ' twice, matching the two registrations.
        Assert.Equal(2, UBound(Split(sOut, "RegisterPage zones_config MCSSPRINKLERSP")))
    End Sub
End Class
