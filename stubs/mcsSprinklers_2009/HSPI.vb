' Stand-in for the sprinkler engine mcsSprinklers_2009.dll that the plug-in drives late-bound. Zones come from a
' settings file, one a line CODE=AREA,MINUTES,NAME; all device, page and log work goes through the plug-in object
' handed to RegisterCallback, never to HomeSeer directly. It drives no X10, IR, video or voice hardware: those
' members log the call and answer nothing.
Imports System.IO
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

''' <summary>
''' Zones are kept in memory in file order, and InitIO loads them and registers the page and event
''' callback. Every zone start and stop goes through StartZone and StopZone, whether it comes from
''' HSEvent value changes, SetIO and its Exec twins, TriggerAction or the zones page. StartZone
''' keeps at most one running zone per area. StopZone records the stopped code in a per-area table,
''' which ForceNewDay empties. NextSprinklerZone steps one place past the running zone of its area,
''' or else past that recorded zone, and wraps. With neither, FindIndex gives -1, so it returns the
''' area's first zone. Minutes left are the run's minutes less the whole minutes since start, never
''' below 0.
''' </summary>
<ProgId("hspi_mcsSprinklers.hspi")>
Public Class HSPI
    Private Class Zone
        Public Code, Name As String
        Public Area, Minutes, RunMinutes As Integer
        Public Running As Boolean
        Public Started As Date
    End Class

    ' The page link that the plug-in's RegisterLink reads.
    Public Class PageLink
        Public link, linktext, page_Title As String
    End Class

    Private frm As Object
    Private sParent As String = ""
    Private iTrace As Short
    Private colZones As New List(Of Zone)
    Private ReadOnly colPrevious As New Dictionary(Of Integer, String)

    Public Sub Parent(ByVal name As String)
        sParent = name
    End Sub

    Public Sub RegisterCallback(ByVal callback As Object)
        frm = callback
    End Sub

    Public ReadOnly Property PageTitle As String
        Get
            Return sParent & " Sprinklers"
        End Get
    End Property

    Public Sub trace(ByVal level As Short)
        iTrace = level
    End Sub

    Private Sub TraceLine(ByVal sLine As String)
        If iTrace > 0 Then frm.Writelog(sParent, sLine)
    End Sub

    Public Function InitIO(ByVal port As Integer) As String
        LoadSettings(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Config", "sprinklers.ini"))
        frm.RegisterLink(New PageLink With {.link = sParent, .linktext = "Sprinklers", .page_Title = PageTitle})
        frm.RegisterPage(sParent, sParent, "")
        frm.RegisterEventCB(0, Me)
        Return ""
    End Function

    Public Sub ShutdownIO()
        For Each oZone As Zone In colZones.Where(Function(z) z.Running).ToList
            StopZone(oZone)
        Next
    End Sub

    ' Replaces the zones by those of the file and gives each zone without a device its On/Off device.
    Public Function LoadSettings(ByVal sFile As String) As Boolean
        If Not File.Exists(sFile) Then Return False
        Dim colNew As New List(Of Zone)
        For Each sLine As String In File.ReadAllLines(sFile)
            Dim aParts() As String = sLine.Split(";"c)(0).Split(New Char() {"="c, ","c}, 4)
            If aParts.Length = 4 Then colNew.Add(New Zone With {.Code = aParts(0).Trim, .Area = CInt(Val(aParts(1))), .Minutes = CInt(Val(aParts(2))), .Name = aParts(3).Trim})
        Next
        ShutdownIO()
        colZones = colNew
        For Each oZone As Zone In colZones
            If frm.DeviceExistsCode(oZone.Code) = -1 Then
                Dim dv As Object = frm.GetDeviceByRef(frm.NewDeviceRef(oZone.Name))
                frm.Device_Code(dv) = oZone.Code
                frm.Device_Interface(dv) = sParent
                frm.Device_OnOff_Buttons(dv)
            End If
        Next
        Return True
    End Function

    Private Function FindZone(ByVal sCode As String) As Zone
        Return colZones.FirstOrDefault(Function(z) UCase(z.Code) = UCase(sCode))
    End Function

    ' Starting a zone stops the one running in its area.
    Private Sub StartZone(ByVal oZone As Zone, ByVal iMinutes As Integer)
        For Each oOther As Zone In colZones.Where(Function(z) z.Running AndAlso z.Area = oZone.Area AndAlso z IsNot oZone).ToList
            StopZone(oOther)
        Next
        oZone.Running = True
        oZone.RunMinutes = iMinutes
        oZone.Started = Now
        frm.SetDeviceStatus(oZone.Code, 100)
        frm.SetDeviceValue(oZone.Code, iMinutes)
        frm.SetDeviceString(oZone.Code, "Watering, " & iMinutes & " min")
    End Sub

    Private Sub StopZone(ByVal oZone As Zone)
        oZone.Running = False
        colPrevious(oZone.Area) = oZone.Code
        frm.SetDeviceStatus(oZone.Code, 0)
        frm.SetDeviceString(oZone.Code, "Off")
        frm.SetDeviceLastChange(oZone.Code, Now)
    End Sub

    ' Starts the zone for the minutes given; 0 stops it.
    Public Sub SetManualControl(ByVal sCode As String, ByVal iMinutes As Integer)
        Dim oZone As Zone = FindZone(sCode)
        If oZone Is Nothing Then
            frm.Writelog(sParent, "Unknown zone " & sCode)
        ElseIf iMinutes > 0 Then
            StartZone(oZone, iMinutes)
        ElseIf oZone.Running Then
            StopZone(oZone)
        End If
    End Sub

    ' Command 2 starts the zone housecode & devicecode for its minutes, 3 stops it.
    Public Sub SetIO(ByVal dv As Object, ByVal housecode As String, ByVal devicecode As String, ByVal command As Short, ByVal brightness As Short, ByVal data1 As Short, ByVal data2 As Short)
        TraceLine("SetIO " & housecode & devicecode & " command " & command)
        Dim oZone As Zone = FindZone(housecode & devicecode)
        If command = 2 Then
            SetManualControl(housecode & devicecode, If(oZone Is Nothing, 0, oZone.Minutes))
        ElseIf command = 3 Then
            SetManualControl(housecode & devicecode, 0)
        End If
    End Sub

    Public Sub Exec(ByVal dv As Object, ByVal housecode As String, ByVal devicecode As String, ByVal command As Short, ByVal brightness As Short, ByVal data1 As Short, ByVal data2 As Short)
        SetIO(dv, housecode, devicecode, command, brightness, data1, data2)
    End Sub

    Public Sub ExecWait(ByVal dv As Object, ByVal housecode As String, ByVal devicecode As String, ByVal command As Short, ByVal brightness As Short, ByVal data1 As Short, ByVal data2 As Short)
        SetIO(dv, housecode, devicecode, command, brightness, data1, data2)
    End Sub

    ' A zone's device set to 0 stops the zone, set to another value starts it.
    Public Sub HSEvent(ByVal parms() As Object)
        TraceLine("HSEvent " & String.Join(",", parms))
        If parms(0).ToString <> "VALUE_CHANGE" Then Return
        Dim oZone As Zone = FindZone(CStr(parms(1)))
        If oZone Is Nothing Then Return
        If CDbl(parms(2)) = 0 AndAlso oZone.Running Then
            StopZone(oZone)
        ElseIf CDbl(parms(2)) <> 0 AndAlso Not oZone.Running Then
            StartZone(oZone, oZone.Minutes)
        End If
    End Sub

    Public Function CurrentSprinklerZone(ByVal area As Short) As String
        Dim oZone As Zone = colZones.FirstOrDefault(Function(z) z.Running AndAlso z.Area = area)
        Return If(oZone Is Nothing, "", oZone.Code)
    End Function

    ' The zone after the running or else the previous one of the area, in file order, wrapping.
    Public Function NextSprinklerZone(ByVal area As Short) As String
        Dim colArea As List(Of Zone) = colZones.Where(Function(z) z.Area = area).ToList
        If colArea.Count = 0 Then Return ""
        Dim sAfter As String = CurrentSprinklerZone(area)
        If sAfter = "" Then sAfter = PreviousSprinklerZone(area)
        Return colArea((colArea.FindIndex(Function(z) z.Code = sAfter) + 1) Mod colArea.Count).Code
    End Function

    Public Function PreviousSprinklerZone(ByVal area As Short) As String
        Dim sCode As String = ""
        colPrevious.TryGetValue(area, sCode)
        Return If(sCode, "")
    End Function

    Public Sub ForceNewDay()
        colPrevious.Clear()
    End Sub

    Public Function ScheduledMinutes2(ByVal sCode As String) As Long
        Dim oZone As Zone = FindZone(sCode)
        If oZone Is Nothing Then Return 0
        Return If(oZone.Running, oZone.RunMinutes, oZone.Minutes)
    End Function

    Public Function RemainingMinutes2(ByVal sCode As String) As Long
        Dim oZone As Zone = FindZone(sCode)
        If oZone Is Nothing OrElse Not oZone.Running Then Return 0
        Return Math.Max(0, oZone.RunMinutes - CLng(Int((Now - oZone.Started).TotalMinutes)))
    End Function

    Public Function OverallStatus(ByVal bStripHTML As Boolean) As String
        Dim sStatus As String = String.Join("<br>" & vbLf, colZones.Where(Function(z) z.Running).Select(Function(z) "<b>" & z.Name & "</b> (" & z.Code & ") watering, " & RemainingMinutes2(z.Code) & " min left"))
        If sStatus = "" Then sStatus = "All zones idle"
        Return If(bStripHTML, RemoveHTML(sStatus), sStatus)
    End Function

    Public Function RemoveHTML(ByVal s As String) As String
        Return Regex.Replace(s, "<[^>]*>", "")
    End Function

    ' The zones page: zone with minutes (form or query) runs a zone, settings ("savedpath,originalname") loads a zone file.
    Public Function ControlSystemsAsp(ByVal request As Object, ByVal response As Object) As String
        Dim sPage As String = request.QueryString("Page")
        TraceLine("Page " & sPage)
        If sPage IsNot Nothing AndAlso UCase(sPage) <> UCase(sParent) Then Return "Unknown page " & sPage
        Dim sZone As String = If(request.Form("zone"), request.QueryString("zone"))
        If sZone IsNot Nothing Then SetManualControl(sZone, CInt(Val(If(request.Form("minutes"), request.QueryString("minutes")))))
        If request.Form("settings") IsNot Nothing Then LoadSettings(CStr(request.Form("settings")).Split(","c)(0))
        Dim sb As New Text.StringBuilder(CStr(frm.GetPageHeader(PageTitle, "", "", False, False, False, False, False)))
        sb.Append("<h1>" & PageTitle & "</h1><table><tr><th>Zone</th><th>Name</th><th>Area</th><th>State</th><th>Minutes left</th></tr>")
        For Each oZone As Zone In colZones
            sb.Append("<tr><td>" & oZone.Code & "</td><td>" & oZone.Name & "</td><td>" & oZone.Area & "</td><td>" & If(oZone.Running, "On", "Off") & "</td><td>" & RemainingMinutes2(oZone.Code) & "</td></tr>")
        Next
        Return sb.Append("</table></body></html>").ToString
    End Function

    ' Triggers are CODE, actions CODE,MINUTES (without minutes: the zone's own).
    Private Function ZoneSelect(ByVal sCode As String) As String
        Return "<select name=""zone"">" & String.Join("", colZones.Select(Function(z) "<option value=""" & z.Code & """" & If(z.Code = sCode, " selected", "") & ">" & z.Name & "</option>")) & "</select>"
    End Function

    Private Function ActionMinutes(ByVal sAction As String, ByVal oZone As Zone) As Integer
        Dim aParts() As String = sAction.Split(","c)
        Return If(aParts.Length > 1, CInt(Val(aParts(1))), oZone.Minutes)
    End Function

    Public Function TriggerUI(ByVal trig_str As String) As String
        Return ZoneSelect(trig_str)
    End Function

    Public Function TriggerUIFormat(ByVal trig As String) As String
        Dim oZone As Zone = FindZone(trig)
        Return If(oZone Is Nothing, ValidateTriggerUI(trig), "When " & oZone.Name & " starts watering")
    End Function

    Public Function ValidateTriggerUI(ByVal trigstr As String) As String
        Return If(FindZone(trigstr) Is Nothing, "Unknown zone " & trigstr, "")
    End Function

    Public Function ActionUI(ByVal action_str As String) As String
        Return ZoneSelect(action_str.Split(","c)(0))
    End Function

    Public Function ActionUIFormat(ByVal action As String) As String
        Dim oZone As Zone = FindZone(action.Split(","c)(0))
        Return If(oZone Is Nothing, ValidateActionUI(action), "Water " & oZone.Name & " for " & ActionMinutes(action, oZone) & " minutes")
    End Function

    Public Function ValidateActionUI(ByVal actionstr As String) As String
        Return ValidateTriggerUI(actionstr.Split(","c)(0))
    End Function

    Public Sub TriggerAction(ByVal actionstr As String)
        Dim oZone As Zone = FindZone(actionstr.Split(","c)(0))
        SetManualControl(actionstr.Split(","c)(0), If(oZone Is Nothing, 0, ActionMinutes(actionstr, oZone)))
    End Sub

    Public ReadOnly Property MaxDevices As Short
        Get
            Return colZones.Count
        End Get
    End Property

    Public ReadOnly Property MaxZones As Short
        Get
            Return colZones.Select(Function(z) z.Area).Distinct.Count
        End Get
    End Property

    ' The hardware this engine does not drive.
    Private Function NoHardware(ByVal sCall As String, ByVal oAnswer As Object) As Object
        frm.Writelog(sParent, sCall & ": no such hardware")
        Return oAnswer
    End Function

    Public Function InitX10(ByVal port As Integer) As String
        Return NoHardware("InitX10", "")
    End Function

    Public Sub ShutDownX10()
        NoHardware("ShutDownX10", Nothing)
    End Sub

    Public Function InitIR(ByVal port As Integer) As String
        Return NoHardware("InitIR", "")
    End Function

    Public Sub ShutDownIR()
        NoHardware("ShutDownIR", Nothing)
    End Sub

    Public ReadOnly Property MaxKeys As Short
        Get
            Return NoHardware("MaxKeys", 0)
        End Get
    End Property

    Public ReadOnly Property SupportsIRMatch As Boolean
        Get
            Return NoHardware("SupportsIRMatch", False)
        End Get
    End Property

    Public Function IsMatchable(ByVal loc As Integer) As Boolean
        Return NoHardware("IsMatchable", False)
    End Function

    Public Function KeyColor(ByVal loc As Integer) As Integer
        Return NoHardware("KeyColor", 0)
    End Function

    Public Function KeyLearnable(ByVal loc As Integer) As Boolean
        Return NoHardware("KeyLearnable", False)
    End Function

    Public Sub SetZone(ByVal zone As Integer)
        NoHardware("SetZone", Nothing)
    End Sub

    Public Sub PlayIR(ByVal loc As Integer)
        NoHardware("PlayIR", Nothing)
    End Sub

    Public Sub LearnIR2(ByVal loc As Integer)
        NoHardware("LearnIR2", Nothing)
    End Sub

    Public Sub SelectMenu(ByVal menu_name As String)
        NoHardware("SelectMenu", Nothing)
    End Sub

    Public Sub ButtonPressEx(ByVal button_name As String, ByVal dv As Object)
        NoHardware("ButtonPressEx", Nothing)
    End Sub

    Public Function VideoAsp(ByVal request As Object, ByVal response As Object) As String
        Return NoHardware("VideoAsp", "")
    End Function

    Public Sub VREvent()
        NoHardware("VREvent", Nothing)
    End Sub
End Class
