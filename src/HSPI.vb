Option Explicit On

Imports System.IO
Imports System.Security.AccessControl
Imports System.Text
Imports System.Threading.Thread


''' <summary>
''' Adapter between the plugin host and a late-bound inner object held in omcsSprinklers. Host calls
''' through IPlugInAPI are mostly either answered with fixed values here or forwarded to that
''' object. The public helper members further down wrap Util.hs and Util.callback so the inner
''' object can reach host services. InitIO passes this instance as frm, and RegisterCallback hands
''' it on to the inner object.
''' </summary>
<Serializable()>
Public Class HSPI
    Inherits HSCF.Communication.ScsServices.Service.ScsService
    Implements HomeSeerAPI.IPlugInAPI
    '----------------------------------------------------------------
    ' mcssprinklers
    '----------------------------------------------------------------''

    Public OurInstanceFriendlyName As String = "" ' the instance name this instance is currently running under, if supported and if one was specified

    Public Shared bShutDown As Boolean = False 'general shutdown flag (not presently used)
    Private Const PLUGIN_DEBUG = "mcsSprinklers Debug"

    Dim AlreadyDisplayedError As Boolean ' TRUE if message box has been displayed already

    ''' <summary>
    ''' Stays Nothing until RegisterCallback creates the inner object. InitIO tests for Nothing to
    ''' decide whether to register. Every forwarding member calls it late-bound without a check, so
    ''' a call made before registration raises NullReferenceException.
    ''' </summary>
    Public omcsSprinklers As Object = Nothing 'this will be the mcsSprinklers instance to which calls are made.
#Region "Constants from controlsystems"
    ' Used to determine what type of devices/SSM on the HSI will be used.
    Const CA_X10 As Short = &H1S         ' device interface type is X10
    Const CA_IR As Short = &H2S          ' device interface type is Infrared
    Const CA_IO As Short = &H4S          ' device interface type is Digital I/O
    Const CA_THERM As Short = &H10S      ' device interface type is thermostat
    Const CA_MUSIC As Short = &H20S      ' device interface type is music

    ' these are possible event types that can be raised

    Const EV_TYPE_X10 As Short = &H1S               ' an X10 style event
    Const EV_TYPE_LOG As Short = &H2S               ' a log entry
    Const EV_TYPE_STATUS_CHANGE As Short = &H4S     ' a status change
    Const EV_TYPE_AUDIO As Short = &H8S             ' a request for audio notification
    Const EV_TYPE_X10_TRANSMIT As Short = &H10S
    Const EV_TYPE_CONFIG_CHANGE As Short = &H20S
    Const EV_TYPE_STRING_CHANGE As Short = &H40S
#End Region
#Region "HomeSeer Specific Code"
    Const Slash = "\"
    Public link As String
    Public linktext As String
    ''' <summary>
    ''' Set in RegisterCallback from the inner object's PageTitle. It keeps its default of Nothing
    ''' if that read fails under On Error Resume Next.
    ''' </summary>
    Public page_title As String
    ''' <summary>
    ''' Backing store for ActionAdvancedMode. Nothing else in this class reads it.
    ''' </summary>
    Private mvarActionAdvanced As Boolean

    ''' <summary>
    ''' Returning Nothing gives the host no search results for any query.
    ''' </summary>
    Public Function Search(ByVal SearchString As String, ByVal RegEx As Boolean) As HomeSeerAPI.SearchReturn() Implements HomeSeerAPI.IPlugInAPI.Search
        Return Nothing
    End Function


    ''' <summary>
    ''' Looks up a public method of this runtime type by name and invokes it on this instance with
    ''' parms. GetMethod(name) matches case-sensitively and throws AmbiguousMatchException for
    ''' overloaded names such as ConfigDevicePost. That exception, an unknown name, or parms that
    ''' don't fit the target's signature all end with Nothing being returned: the unknown name
    ''' returns directly, and the rest fall through after being logged.
    ''' </summary>
    Function PluginFunction(ByVal proc As String, ByVal parms() As Object) As Object Implements HomeSeerAPI.IPlugInAPI.PluginFunction
        Try
            Dim ptype As Type = [GetType]()
            Dim pmethod As System.Reflection.MethodInfo = ptype.GetMethod(proc)
            If pmethod Is Nothing Then
                Return Nothing
            Else
                Return pmethod.Invoke(Me, parms)
            End If
        Catch ex As Exception
            Console.WriteLine("PluginProc " & ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Reads a property by name and ignores parms. GetValue is called with no index, so indexed
    ''' properties such as NextSprinklerZone throw. That exception is logged, and the function then
    ''' returns Nothing, which is the same result as an unknown name.
    ''' </summary>
    Function PluginPropertyGet(ByVal proc As String, ByVal parms() As Object) As Object Implements HomeSeerAPI.IPlugInAPI.PluginPropertyGet
        Try
            Dim ptype As Type = [GetType]()
            Dim pproperty As System.Reflection.PropertyInfo = ptype.GetProperty(proc)
            If pproperty Is Nothing Then
                Return Nothing
            Else

                Return pproperty.GetValue(Me, Nothing)
            End If
        Catch ex As Exception
            Console.WriteLine("PluginPropertyGet " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' An unknown name leaves pproperty as Nothing, so SetValue raises NullReferenceException.
    ''' ReadOnly and indexed properties also throw from SetValue. Every one of these failures is
    ''' only written to the console.
    ''' </summary>
    Sub PluginPropertySet(ByVal proc As String, ByVal value As Object) Implements HomeSeerAPI.IPlugInAPI.PluginPropertySet
        Try
            Dim ptype As Type = [GetType]()
            Dim pproperty As System.Reflection.PropertyInfo = ptype.GetProperty(proc)
            pproperty.SetValue(Me, value, Nothing)
        Catch ex As Exception
            Console.WriteLine("PluginPropertySet " & ex.Message)
        End Try
    End Sub

    Public Function Capabilities() As Integer Implements HomeSeerAPI.IPlugInAPI.Capabilities
        ' The plugin reports itself to the host as an I/O-type interface.
        Return HomeSeerAPI.Enums.eCapabilities.CA_IO
    End Function

    'Return true if your "Plug-In" supports more than one instance where each instance could be considered
    'a seperate device.
    Public Function SupportsMultipleInstancesSingleEXE() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsMultipleInstancesSingleEXE
        Return False
    End Function


    Public ReadOnly Property Name As String Implements HomeSeerAPI.IPlugInAPI.Name
        Get
            ' This exact string is also used as the log source, as the device interface name that
            ' ReInterface assigns, and as plugInName in page and link registration. Changing it
            ' here alone would split those identities apart.
            Return "MCSSPRINKLERSP"
        End Get
    End Property

    ''' <summary>
    ''' Two-stage start-up. If a "~update" file sits in the application folder, the update is
    ''' swapped in, an external restarter is launched and the host is shut down, all under On Error
    ''' Resume Next. Otherwise the inner object is created, given its parent name and callback,
    ''' device interfaces are normalised and the page title is read. RestartPlugin and InitIO both
    ''' come through here.
    ''' </summary>
    Public Sub RegisterCallback(ByVal frm As Object)
        On Error Resume Next
        Dim sProcessName As String
        ' The update branch always ends with Exit Sub, so no inner object is created during an
        ' update restart.
        If File.Exists(My.Application.Info.DirectoryPath & "\~update") Then
            RenameDLL(My.Application.Info.DirectoryPath & "\")
            ' The current process name is passed as the only argument to RESTART.exe. Shell is
            ' called with Wait False, so the host shutdown that follows runs at once.
            sProcessName = Process.GetCurrentProcess().ProcessName
            Util.hs.WriteLog("MCSSPRINKLERSP", "Attempting to Shutdown and Restart Homeseer for Beta Update")
            Shell(My.Application.Info.DirectoryPath & "\RESTART.exe " & sProcessName, AppWinStyle.MinimizedFocus, False, -1)
            Util.hs.ShutDown()
            Exit Sub
        End If
        ' Errors are re-enabled only for object creation. A failure there propagates, for example
        ' into the Try in InitIO, which returns it as the status text.
        On Error GoTo 0
        ' The early-bound class is used when mcsSprinklers_2009.dll is present beside the
        ' application. Otherwise a COM object is created from its ProgID.
        If File.Exists(My.Application.Info.DirectoryPath & "\mcsSprinklers_2009.dll") Then
            omcsSprinklers = New MCSSPRINKLERS_2009.HSPI
        Else
            omcsSprinklers = CreateObject("hspi_mcsSprinklers.hspi")
        End If
        ' Errors are suppressed again, so a failing Parent, RegisterCallback, ReInterface or
        ' PageTitle call does not stop the rest. Err.Clear then discards whatever error was last
        ' recorded.
        On Error Resume Next
        omcsSprinklers.Parent("MCSSPRINKLERSP")
        omcsSprinklers.RegisterCallback(frm)
        ReInterface()
        page_title = omcsSprinklers.PageTitle
        Err.Clear()
    End Sub

    ''' <summary>
    ''' For each running process with the given name, polls once a second, up to 60 times, until no
    ''' process of that name remains. It then kills that instance if the wait runs out. Exceptions,
    ''' such as MainModule access being denied, are not caught here.
    ''' </summary>
    Private Sub ConfirmShutdown(ByVal program As String)
        Dim sFileName As String
        Dim oProcess As Process
        Dim iCount As Integer
        For Each oProcess In Process.GetProcesses()
            If oProcess.ProcessName = program Then
                sFileName = oProcess.MainModule.FileName
                For iCount = 1 To 60
                    If Process.GetProcessesByName(program).Length < 1 Then
                        Exit Sub
                    End If
                    Sleep(1000)
                Next
                oProcess.Kill()
            End If
        Next
    End Sub

    Private Sub RenameDLL(ByVal sPath As String)
        Dim bLoop As Boolean
        Dim iCount As Short
        Dim sDll, sBackup, sSuffix, sVersion As String
        Try
            Util.hs.WriteLog("MCSSPRINKLERSP", "Rename Path=" & sPath)
            sDll = sPath & "mcsSprinklers_2009.dll"
            sVersion = FileVersionInfo.GetVersionInfo(sDll).FileVersion
            sBackup = ""
            bLoop = True
            sSuffix = ""
            iCount = 0
            ' The first pass uses no suffix. An existing backup of that name is deleted and the
            ' loop ends. The loop only repeats when Delete throws, and each retry appends "(1)",
            ' "(2)" and so on to the next candidate name.
            While bLoop
                sBackup = sPath & "\Backup\V" & Replace(sVersion, ".", "_") & sSuffix & ".dll"
                iCount = iCount + 1
                sSuffix = "(" & iCount & ")"
                Try
                    If File.Exists(sBackup) Then
                        File.Delete(sBackup)
                        bLoop = False
                    Else
                        bLoop = False
                    End If
                Catch ex As Exception
                End Try
            End While
            File.Move(sDll, sBackup)
            File.Move(sPath & "~update", sDll)
        Catch ex As Exception
            Util.hs.WriteLog("MCSSPRINKLERSP", "RenameDLL " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Walks every device and renames any interface that contains "mcsSprinklers"
    ''' (case-insensitive) to exactly "MCSSPRINKLERSP". "MCSSPRINKLERSP" itself also contains that
    ''' text case-insensitively, which is why equality is tested first. A device whose interface is
    ''' Nothing is treated as "" and left alone.
    ''' </summary>
    Private Sub ReInterface()
        Dim bLoop As Boolean
        Dim dv As Scheduler.Classes.DeviceClass
        Dim EN As Scheduler.Classes.clsDeviceEnumeration
        Dim sInterface As String
        Try
            EN = Util.hs.GetDeviceEnumerator
            If EN Is Nothing Then
                Exit Sub
            End If
            ' The enumerator's methods are only called when its runtime type is
            ' clsDeviceEnumeration. Any other type skips the scan.
            If TypeName(EN) = "clsDeviceEnumeration" Then
                bLoop = True
                ' bLoop is cleared at the top of each pass and never set again, so the device list
                ' is scanned exactly once.
                While bLoop
                    bLoop = False
                    EN.Restart()
                    Do
                        dv = EN.GetNext
                        If dv IsNot Nothing Then
                            If dv.Interface(Nothing) IsNot Nothing Then
                                sInterface = dv.Interface(Nothing)
                            Else
                                sInterface = ""
                            End If
                            If sInterface <> "MCSSPRINKLERSP" And InStr(sInterface, "mcsSprinklers", CompareMethod.Text) > 0 Then
                                dv.Interface(Nothing) = "MCSSPRINKLERSP"
                            End If
                        End If
                    Loop Until EN.Finished
                End While
            End If
            EN = Nothing
        Catch ex As Exception
            Console.WriteLine("Reinterface " & ex.Message)
        End Try
    End Sub

    Public Function InterfaceStatus() As HomeSeerAPI.IPlugInAPI.strInterfaceStatus Implements HomeSeerAPI.IPlugInAPI.InterfaceStatus
        ' The status is always OK. No check of the inner object or any hardware is made.
        Dim es As HomeSeerAPI.IPlugInAPI.strInterfaceStatus
        es = New HomeSeerAPI.IPlugInAPI.strInterfaceStatus
        es.intStatus = HomeSeerAPI.IPlugInAPI.enumInterfaceStatus.OK
        Console.WriteLine("Interface Status is " & es.ToString)
        Return es
    End Function

    Public Function PollDevice(ByVal dvref As Integer) As HomeSeerAPI.IPlugInAPI.PollResultInfo Implements HomeSeerAPI.IPlugInAPI.PollDevice
        Console.WriteLine("PollDevice")
        Dim ri As HomeSeerAPI.IPlugInAPI.PollResultInfo
        ' Polling always answers Device_Not_Found. The other fields of the structure keep their
        ' default values.
        ri.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.Device_Not_Found
        Return ri
    End Function

    Public Function RaisesGenericCallbacks() As Boolean Implements HomeSeerAPI.IPlugInAPI.RaisesGenericCallbacks
        Return True
    End Function

    Public Function AccessLevel() As Integer Implements HomeSeerAPI.IPlugInAPI.AccessLevel
        Return 1
    End Function

    Public ReadOnly Property HSCOMPort As Boolean Implements HomeSeerAPI.IPlugInAPI.HSCOMPort
        Get
            Return False
        End Get
    End Property

    Public Function SupportsMultipleInstances() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsMultipleInstances
        Return False
    End Function

    Public Function InstanceFriendlyName() As String Implements HomeSeerAPI.IPlugInAPI.InstanceFriendlyName
        Return OurInstanceFriendlyName
    End Function

    Public ReadOnly Property SupportsHS2 As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' For each control, the device's code is split into its first character and the rest. Example:
    ''' "Q12" gives "Q" and "12". ControlValue 100 becomes command 2 and every other value becomes
    ''' 3. The result is forwarded to the inner SetIO. One exception aborts the rest of the batch
    ''' and is logged: an empty code, an unknown ref, or a value too large for Short.
    ''' </summary>
    Public Sub SetIOMulti(ByVal colSend As List(Of HomeSeerAPI.CAPI.CAPIControl)) Implements HomeSeerAPI.IPlugInAPI.SetIOMulti
        Dim sDevice, sHouse As String
        Dim iCommand As Short
        Dim iRef As Integer
        Dim CC As HomeSeerAPI.CAPI.CAPIControl
        Dim dv As Scheduler.Classes.DeviceClass
        Dim sCode As String
        Try
            sHouse = ""
            sDevice = ""
            iCommand = 0
            For Each CC In colSend
                iRef = CC.Ref
                iCommand = CShort(CC.ControlValue)
                dv = Util.hs.GetDeviceByRef(iRef)
                sCode = dv.Code(Util.hs)
                sHouse = sCode.Substring(0, 1)
                sDevice = sCode.Substring(1)
                ' 100 is the value of the "On" button pair created in Device_OnOff_Buttons, and 0
                ' is its "Off" pair.
                If iCommand = 100 Then
                    iCommand = 2
                Else
                    iCommand = 3
                End If
                omcsSprinklers.SetIO(Nothing, sHouse, sDevice, iCommand, 0S, 0S, 0S)
            Next
        Catch ex As Exception
            Util.hs.WriteLog("MCSSPRINKLERSP", "SetIOMulti " & ex.Message)
        End Try
    End Sub

    Public Sub HSEvent(ByVal EventType As HomeSeerAPI.Enums.HSEvent, ByVal oparms() As Object) Implements HomeSeerAPI.IPlugInAPI.HSEvent
        ' EventType is dropped; only the parameter array reaches the inner object.
        omcsSprinklers.HSEvent(oparms)
    End Sub

    Public Sub ShutDownX10()
        omcsSprinklers.shutdownX10()
    End Sub

    ''' <summary>
    ''' Whatever the inner InitX10 returns is replaced by "", and its errors are suppressed. The
    ''' function therefore always returns "".
    ''' </summary>
    Public Function InitX10(ByRef port As Integer) As String
        On Error Resume Next
        InitX10 = omcsSprinklers.InitX10(port)
        InitX10 = ""
    End Function

    Public Sub Exec(ByRef dv As Object, ByRef housecode As String, ByRef devicecode As String, ByRef command As Short, ByRef brightness As Short, ByRef data1 As Short, ByRef data2 As Short)
        omcsSprinklers.Exec(dv, housecode, devicecode, command, brightness, data1, data2)
    End Sub

    Public Sub ExecWait(ByRef dv As Object, ByRef housecode As String, ByRef devicecode As String, ByRef command As Short, ByRef brightness As Short, ByRef data1 As Short, ByRef data2 As Short)
        omcsSprinklers.ExecWait(dv, housecode, devicecode, command, brightness, data1, data2)
    End Sub

    ''' <summary>
    ''' The IR members that follow forward straight to the inner object. They raise an error if it
    ''' has not been created yet.
    ''' </summary>
    Public Function InitIR(ByRef port As Integer) As String
        Return omcsSprinklers.InitIR(port)
    End Function

    Public Sub ShutDownIR()
        omcsSprinklers.ShutDownIR()
    End Sub

    Public ReadOnly Property SupportsIR2 As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property MaxKeys As Short
        Get
            Return omcsSprinklers.MaxKeys
        End Get
    End Property

    Public ReadOnly Property MaxDevices As Short
        Get
            Return omcsSprinklers.MaxDevices
        End Get
    End Property

    Public ReadOnly Property SupportsIRMatch As Boolean
        Get
            Return omcsSprinklers.SupportsIRMatch
        End Get
    End Property

    Public ReadOnly Property MaxZones As Short
        Get
            Return omcsSprinklers.MaxZones
        End Get
    End Property

    Public Function IsMatchable(ByRef loc As Integer) As Boolean
        Return omcsSprinklers.IsMatchable(loc)
    End Function

    Public Function KeyColor(ByRef loc As Integer) As Integer
        Return omcsSprinklers.KeyColor(loc)
    End Function

    Public Function KeyLearnable(ByRef loc As Integer) As Boolean
        Return omcsSprinklers.KeyLearnable(loc)
    End Function

    Public Sub SetZone(ByRef zone As Integer)
        omcsSprinklers.SetZone(zone)
    End Sub

    Public Sub PlayIR(ByRef loc As Integer)
        omcsSprinklers.PlayIR(loc)
    End Sub

    Public Sub LearnIR2(ByRef loc As Integer)
        omcsSprinklers.LearnIR2(loc)
    End Sub

    ''' <summary>
    ''' Registers lazily the first time it is called. The CSS is updated first, then registration
    ''' goes through Main.plugin with this instance as the callback. A registration exception is
    ''' returned as text instead of being thrown. The port argument is ignored, and the inner InitIO
    ''' always receives 0. Its result is logged and returned as this method's status.
    ''' </summary>
    Public Function InitIO(ByVal port As String) As String Implements HomeSeerAPI.IPlugInAPI.InitIO
        Dim oStatus As Object
        Try
            If omcsSprinklers Is Nothing Then
                UpdateCSS()
                Main.plugin.RegisterCallback(Me)
            End If
        Catch ex As Exception
            Console.WriteLine("InitIO Register Error " & ex.Message)
            Return "InitIO Register Error " & ex.Message
        End Try
        oStatus = omcsSprinklers.InitIO(0)
        Console.WriteLine("InitIO Status is " & oStatus)
        Return oStatus
    End Function

    Public Sub ShutdownIO() Implements HomeSeerAPI.IPlugInAPI.ShutdownIO
        omcsSprinklers.ShutdownIO()
    End Sub

    ''' <summary>
    ''' Speech requests from the host are accepted and ignored.
    ''' </summary>
    Public Sub SpeakIn(ByVal device As Integer, ByVal txt As String, ByVal w As Boolean, ByVal host As String) Implements HomeSeerAPI.IPlugInAPI.SpeakIn

    End Sub

    ''' <summary>
    ''' Runs the full RegisterCallback sequence again, so a new inner object is created and the
    ''' "~update" check is repeated.
    ''' </summary>
    Public Sub RestartPlugin()
        Main.plugin.RegisterCallback(Me)
    End Sub

    ''' <summary>
    ''' From here on, the public members mostly wrap Util.hs or Util.callback one to one. The inner
    ''' object reaches host services through them.
    ''' </summary>
    Public Function Version() As String
        Return Util.hs.Version()
    End Function

    Public Function GetIniSetting(ByVal S1 As String, ByVal S2 As String, ByVal S3 As String, ByVal S4 As String) As String
        Return Util.hs.GetINISetting(S1, S2, S3, S4)
    End Function

    Public Sub Writelog(ByVal S1 As String, ByVal S2 As String)
        Util.hs.WriteLog(S1, S2)
    End Sub

    Public Function GetPluginsList() As String()
        Return Util.hs.GetPluginsList()
    End Function

    Public Sub CAPIControlHandler(ByVal CAPIcontrol As HomeSeerAPI.CAPI.CAPIControl)
        Util.hs.CAPIControlHandler(CAPIcontrol)
    End Sub

    ''' <summary>
    ''' Resolves the device code to a ref. A negative ref means the device is not found. Returns the
    ''' host's device value, and returns 17 both for an unknown code and on any exception. The plug
    ''' extra data read by DeviceValue is not consulted here.
    ''' </summary>
    Public Function DeviceStatus(ByVal sDC As String) As Integer
        Try
            Dim iRef As Integer = Util.hs.DeviceExistsCode(sDC)
            If iRef > -1 Then
                Return Util.hs.DeviceValue(iRef)
            End If
            Return 17
        Catch ex As Exception
            Util.hs.WriteLog("MCSSPRINKLERSP", "DeviceStatus for " & sDC & " " & ex.Message)
            Return 17
        End Try
    End Function

    ''' <summary>
    ''' Example: interface "MCSSPRINKLERSP" has the first 13 characters "MCSSPRINKLERS", which
    ''' lower-case to "mcssprinklers". Such devices take their value from the "Value" entry in plug
    ''' extra data, which SetDeviceValue writes. Every other device uses the host's value. An
    ''' unknown code, a missing device, a missing extra-data object or a missing entry all return 0.
    ''' A non-numeric entry makes CInt throw.
    ''' </summary>
    Public Function DeviceValue(ByVal sDC As String) As Integer
        Dim iRef As Integer = Util.hs.DeviceExistsCode(sDC)
        If iRef > -1 Then
            Dim dv As Scheduler.Classes.DeviceClass = Util.hs.GetDeviceByRef(iRef)
            If dv IsNot Nothing Then
                If LCase(Left(dv.Interface(Nothing), 13)) <> "mcssprinklers" Then
                    Return Util.hs.DeviceValue(iRef)
                End If
                Dim PED As HomeSeerAPI.PlugExtraData.clsPlugExtraData = dv.PlugExtraData_Get(Util.hs)
                If PED IsNot Nothing Then
                    Dim oValue As Object = PED.GetNamed("Value")
                    If oValue Is Nothing Then
                        Console.WriteLine("DeviceValue PED Object = 0")
                        Return 0
                    End If
                    Return CInt(oValue)
                End If
                Return 0
            End If
            Return 0
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Returns "" for an unknown code instead of raising an error.
    ''' </summary>
    Public Function DeviceString(ByVal sDC As String) As String
        Dim iRef As Integer = Util.hs.DeviceExistsCode(sDC)
        If iRef > -1 Then
            Return Util.hs.DeviceString(iRef)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' An unknown code yields the fixed date literal below instead of an error.
    ''' </summary>
    Public Function DeviceLastChange(ByVal sDC As String) As Date
        Dim iRef As Integer = Util.hs.DeviceExistsCode(sDC)
        If iRef > -1 Then
            Return Util.hs.DeviceLastChangeRef(iRef)
        End If
        Return #1/1/2000#
    End Function

    ''' <summary>
    ''' Always writes the host's device value, with True as the third argument, even for
    ''' plugin-owned devices. SetDeviceValue writes plug extra data for those devices instead.
    ''' </summary>
    Public Sub SetDeviceStatus(ByVal sDC As String, ByVal iValue As Integer)
        Dim iRef As Integer = Util.hs.DeviceExistsCode(sDC)
        If iRef > -1 Then
            Util.hs.SetDeviceValueByRef(iRef, iValue, True)
        Else
            Util.hs.WriteLog("MCSSPRINKLERSP", "Device " & sDC & " not recognized by HS")
        End If
    End Sub

    ''' <summary>
    ''' Counterpart of DeviceValue. Devices whose interface starts with "mcssprinklers" have their
    ''' value stored in the "Value" plug-extra-data entry. All other devices get a host value
    ''' update. There is no Nothing check on dv, so a ref that resolves to no device throws here.
    ''' </summary>
    Public Sub SetDeviceValue(ByVal sDC As String, ByVal iValue As Integer)
        Dim iRef As Integer = Util.hs.DeviceExistsCode(sDC)
        If iRef > -1 Then
            Dim dv As Scheduler.Classes.DeviceClass = Util.hs.GetDeviceByRef(iRef)
            If LCase(Left(dv.Interface(Nothing), 13)) <> "mcssprinklers" Then
                Util.hs.SetDeviceValueByRef(iRef, iValue, True)
                Return
            End If
            Dim PED As HomeSeerAPI.PlugExtraData.clsPlugExtraData = dv.PlugExtraData_Get(Util.hs)
            If PED IsNot Nothing Then
                ' RemoveNamed before AddNamed replaces any earlier entry. The object is then
                ' written back with PlugExtraData_Set so the change is stored on the device.
                PED.RemoveNamed("Value")
                PED.AddNamed("Value", iValue)
                dv.PlugExtraData_Set(Util.hs) = PED
            Else
                ' Devices without extra data get a new object holding only "Value".
                PED = New HomeSeerAPI.PlugExtraData.clsPlugExtraData
                PED.AddNamed("Value", iValue)
                dv.PlugExtraData_Set(Util.hs) = PED
            End If
        Else
            Util.hs.WriteLog("MCSSPRINKLERSP", "Device " & sDC & " not recognized by HS")
        End If
    End Sub

    Public Sub SetDeviceString(ByVal sDC As String, ByVal s As String)
        Dim iRef As Integer = Util.hs.DeviceExistsCode(sDC)
        If iRef > -1 Then
            ' Code "U1" alone also echoes the new string to the console.
            If sDC = "U1" Then
                Console.WriteLine("Set " & s)
            End If
            Util.hs.SetDeviceString(iRef, s, False)
        Else
            Util.hs.WriteLog("MCSSPRINKLERSP", "Device " & sDC & " not recognized by HS")
        End If
    End Sub

    Public Sub SetDeviceLastChange(ByVal sDC As String, ByVal d As Date)
        Dim iRef As Integer = Util.hs.DeviceExistsCode(sDC)
        If iRef > -1 Then
            Util.hs.SetDeviceLastChange(iRef, d)
        Else
            Util.hs.WriteLog("MCSSPRINKLERSP", "Device " & sDC & " not recognized by HS")
        End If
    End Sub

    Public Function DeviceExistsCode(ByVal sDevice As Object) As Integer
        Return Util.hs.DeviceExistsCode(sDevice)
    End Function

    Public Function NewDeviceRef(ByVal sName As String) As Integer
        Return Util.hs.NewDeviceRef(sName)
    End Function

    Public Function GetDeviceByRef(ByVal index As Integer) As Object
        Return Util.hs.GetDeviceByRef(index)
    End Function

    Public Function DeviceCount() As Short
        Return Util.hs.DeviceCount
    End Function

    Public Sub ExecX10(ByVal sDC As String, ByVal sState As String)

    End Sub

    Public Sub ExecX10NoLog(ByVal sDC As String, ByVal sState As String)

    End Sub

    Public Function Sunrise() As String
        Return Util.hs.Sunrise
    End Function

    Public Function Sunset() As String
        Return Util.hs.Sunset
    End Function

    Public Sub DeleteDevice(ByVal iRef As Object)
        Util.hs.DeleteDevice(iRef)
    End Sub

    Public Function GetDeviceEnumerator() As Object
        Return Util.hs.GetDeviceEnumerator()
    End Function

    Public Function GetEventEnumerator() As Object
        Return Util.hs.GetEventEnumerator()
    End Function

    ''' <summary>
    ''' sFrom is not passed on. Empty strings fill the three positions between the recipient and the
    ''' subject.
    ''' </summary>
    Public Sub SendEmail(ByVal sTo As Object, ByVal sFrom As Object, ByVal sSubject As Object, ByVal sBody As Object, ByVal sAttachmentPath As Object)
        Util.hs.SendEmail(sTo, "", "", "", sSubject, sBody, sAttachmentPath)
    End Sub

    Public Function GetNextFreeIOCode() As Integer
        ' Returns a fixed value on every call; no free code is looked up.
        Return 65
    End Function

    ''' <summary>
    ''' Builds one status/control pair for the device. ControlUse follows an exact, case-sensitive
    ''' match: "OFF" gives _Off, "ON" gives _On, and anything else, including "On", gives
    ''' Not_Specified.
    ''' </summary>
    Public Sub DeviceVSP_Add(ByVal iRef As Integer, ByVal sStatus As String, ByVal nValue As Double, ByVal iControlStatus As HomeSeerAPI.ePairStatusControl, ByVal bShow As Boolean)
        Dim Pair As New HomeSeerAPI.VSVGPairs.VSPair(iControlStatus)
        With Pair
            .Status = sStatus
            .Value = nValue
            .Render = bShow
            If sStatus = "OFF" Then
                .ControlUse = HomeSeerAPI.ePairControlUse._Off
            ElseIf sStatus = "ON" Then
                .ControlUse = HomeSeerAPI.ePairControlUse._On
            Else
                .ControlUse = HomeSeerAPI.ePairControlUse.Not_Specified
            End If
        End With
        Util.hs.DeviceVSP_AddPair(iRef, Pair)
    End Sub

    ''' <summary>
    ''' Example: sText "Sprinklers" with sVersion "X" gives the page title "Sprinklers X". The link
    ''' is registered under the fixed plugin name.
    ''' </summary>
    Public Sub RegisterMenu(ByVal sLink As String, ByVal sText As String, ByVal sVersion As String)
        Dim wpd As New HomeSeerAPI.WebPageDesc
        With wpd
            .link = sLink
            .linktext = sText
            .page_title = sText & " " & sVersion
            .plugInName = "MCSSPRINKLERSP"
        End With
        Util.callback.RegisterLink(wpd)
    End Sub

    ''' <summary>
    ''' Both arguments are ignored. It always registers for VALUE_CHANGE under the plugin name, and
    ''' the host then delivers those events to HSEvent.
    ''' </summary>
    Public Sub RegisterEventCB(ByVal i As Integer, ByVal o As Object)
        Util.callback.RegisterEventCB(HomeSeerAPI.Enums.HSEvent.VALUE_CHANGE, "MCSSPRINKLERSP", "")
    End Sub

    Public Sub RegisterPage(ByVal sPage As String, ByVal sPlugin As String, ByVal sInstance As String)
        ' sPlugin is ignored; the page is always registered under this plugin's fixed name.
        Util.hs.RegisterPage(sPage, "MCSSPRINKLERSP", sInstance)
    End Sub

    ''' <summary>
    ''' As the Default property, this lets callers write instance(dv) to read or set a device's
    ''' location. Each device accessor below passes Util.hs to the matching DeviceClass member.
    ''' </summary>
    Default Public Property Device_Location(ByVal dv As Scheduler.Classes.DeviceClass) As String
        Get
            Return dv.Location(Util.hs)
        End Get
        Set(ByVal value As String)
            dv.Location(Util.hs) = value
        End Set
    End Property

    Public Property Device_Code(ByVal dv As Scheduler.Classes.DeviceClass) As String
        Get
            Return dv.Code(Util.hs)
        End Get
        Set(ByVal value As String)
            dv.Code(Util.hs) = value
        End Set
    End Property

    Public Property Device_TypeString(ByVal dv As Scheduler.Classes.DeviceClass) As String
        Get
            Return dv.Device_Type_String(Util.hs)
        End Get
        Set(ByVal value As String)
            dv.Device_Type_String(Util.hs) = value
        End Set
    End Property

    Public Property Device_Interface(ByVal dv As Scheduler.Classes.DeviceClass) As String
        Get
            Return dv.Interface(Util.hs)
        End Get
        Set(ByVal value As String)
            dv.Interface(Util.hs) = value
        End Set
    End Property

    Public Property Device_Name(ByVal dv As Scheduler.Classes.DeviceClass) As String
        Get
            Return dv.Name(Util.hs)
        End Get
        Set(ByVal value As String)
            dv.Name(Util.hs) = value
        End Set
    End Property

    Public Property Device_Ref(ByVal dv As Scheduler.Classes.DeviceClass) As Integer
        Get
            Return dv.Ref(Util.hs)
        End Get
        Set(ByVal value As Integer)
            dv.Ref(Util.hs) = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the "IOMisc" extra-data entry. It gives "" when the device has no extra data or no
    ''' such entry. The setter does nothing at all for a device without extra data, unlike
    ''' SetDeviceValue, which creates the object.
    ''' </summary>
    Public Property Device_IOMisc(ByVal dv As Scheduler.Classes.DeviceClass) As String
        Get
            Dim oMisc As Object
            Dim PED As HomeSeerAPI.PlugExtraData.clsPlugExtraData = dv.PlugExtraData_Get(Util.hs)
            oMisc = Nothing
            If PED IsNot Nothing Then
                oMisc = PED.GetNamed("IOMisc")
            End If
            If oMisc Is Nothing Then
                Return ""
            End If
            Return CStr(oMisc)
        End Get
        Set(ByVal value As String)
            Dim PED As HomeSeerAPI.PlugExtraData.clsPlugExtraData = dv.PlugExtraData_Get(Util.hs)
            If PED IsNot Nothing Then
                PED.RemoveNamed("IOMisc")
                PED.AddNamed("IOMisc", value)
                dv.PlugExtraData_Set(Util.hs) = PED
            End If
        End Set
    End Property

    ''' <summary>
    ''' Adds two button pairs side by side in row 1: Off with value 0 in column 1, and On with value
    ''' 100 in column 2. SetIOMulti turns those values into commands 3 and 2. SHOW_VALUES is then
    ''' set on the device.
    ''' </summary>
    Public Sub Device_OnOff_Buttons(ByVal dv As Scheduler.Classes.DeviceClass)
        Dim Pair As HomeSeerAPI.VSVGPairs.VSPair
        Pair = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
        Pair.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
        Pair.Value = 0
        Pair.Status = "Off"
        Pair.Render = HomeSeerAPI.Enums.CAPIControlType.Button
        Pair.Render_Location.Row = 1
        Pair.Render_Location.Column = 1
        Pair.ControlUse = HomeSeerAPI.ePairControlUse._Off
        Util.hs.DeviceVSP_AddPair(dv.Ref(Util.hs), Pair)

        Pair = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
        Pair.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
        Pair.Value = 100
        Pair.Status = "On"
        Pair.Render = HomeSeerAPI.Enums.CAPIControlType.Button
        Pair.Render_Location.Row = 1
        Pair.Render_Location.Column = 2
        Pair.ControlUse = HomeSeerAPI.ePairControlUse._On
        Util.hs.DeviceVSP_AddPair(dv.Ref(Util.hs), Pair)

        dv.MISC_Set(Util.hs, HomeSeerAPI.Enums.dvMISC.SHOW_VALUES)
    End Sub

    Public WriteOnly Property Device_Misc_Set(ByVal dv As Scheduler.Classes.DeviceClass) As UInteger
        Set(ByVal value As UInteger)
            dv.MISC_Set(Util.hs, value)
        End Set
    End Property

    Public WriteOnly Property Device_Misc_Clear(ByVal dv As Scheduler.Classes.DeviceClass) As UInteger
        Set(ByVal value As UInteger)
            dv.MISC_Clear(Util.hs, value)
        End Set
    End Property

    Public Function CAPIGetControl(ByVal iRef As Integer) As Object
        Return Util.hs.CAPIGetControl(iRef)
    End Function

    Public ReadOnly Property WebServerPort As Integer
        Get
            ' Always reports port 0; no web server port is looked up.
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' oLink is late-bound and must expose link, linktext and page_Title members, or the call
    ''' throws.
    ''' </summary>
    Public Sub RegisterLink(ByVal oLink As Object)
        Dim wpd As New HomeSeerAPI.WebPageDesc
        With wpd
            .link = oLink.link
            .linktext = oLink.linktext
            .page_title = oLink.page_Title
            .plugInName = "MCSSPRINKLERSP"
        End With
        Util.callback.RegisterLink(wpd)
    End Sub

    ''' <summary>
    ''' Besides the config link, the page itself is registered, so the host can route requests for
    ''' that link to this plugin.
    ''' </summary>
    Public Sub RegisterConfigLink(ByVal oLink As Object)
        Dim wpd As New HomeSeerAPI.WebPageDesc
        With wpd
            .link = oLink.link
            .linktext = oLink.linktext
            .page_title = oLink.page_Title
            .plugInName = "MCSSPRINKLERSP"
        End With
        Util.callback.RegisterConfigLink(wpd)
        Util.hs.RegisterPage(oLink.link, "MCSSPRINKLERSP", "")
    End Sub

    ''' <summary>
    ''' Unlike the other link helpers, the help link goes through Util.hs rather than Util.callback,
    ''' and its page is also registered.
    ''' </summary>
    Public Sub RegisterHelpLink(ByVal oLink As Object)
        Dim wpd As New HomeSeerAPI.WebPageDesc
        With wpd
            .link = oLink.link
            .linktext = oLink.linktext
            .page_title = oLink.page_Title
            .plugInName = "MCSSPRINKLERSP"
        End With
        Util.hs.RegisterHelpLink(wpd)
        Util.hs.RegisterPage(oLink.link, "MCSSPRINKLERSP", "")
    End Sub

    Public Function GetPageHeader(ByVal s1 As String, ByVal s2 As String, ByVal s3 As String, ByVal b1 As Boolean, ByVal b2 As Boolean, ByVal b3 As Boolean, ByVal b4 As Boolean, ByVal b5 As Boolean) As Object
        ' s3 is ignored. s1 and s2 go in the first and fourth positions, with empty strings
        ' between them.
        Return Util.hs.GetPageHeader(s1, "", "", s2, b1, b2, b3, b4, b5)
    End Function

    ''' <summary>
    ''' Collects every non-empty device name once, keeping the order of first appearance. Duplicates
    ''' are detected by exact, case-sensitive comparison. The outer loop runs again only when the
    ''' enumerator reported CountChanged during a pass.
    ''' </summary>
    Public Function GetDeviceNames() As String()
        Dim bCountChanged As Boolean
        Dim colNames As New List(Of String)
        Dim dv As Scheduler.Classes.DeviceClass
        Dim EN As Scheduler.Classes.clsDeviceEnumeration = Util.hs.GetDeviceEnumerator
        If IsReference(EN) Then
            bCountChanged = True
            While bCountChanged
                bCountChanged = False
                Do While Not EN.Finished
                    If EN.CountChanged Then
                        bCountChanged = True
                    End If
                    dv = EN.GetNext
                    If dv IsNot Nothing Then
                        Dim sName As String = dv.Name(Util.hs)
                        If sName <> "" AndAlso Not colNames.Contains(sName) Then
                            colNames.Add(sName)
                        End If
                    End If
                Loop
            End While
        End If
        EN = Nothing
        Return colNames.ToArray
    End Function

    ''' <summary>
    ''' Leaves hs.css untouched if it already contains "tableheader1". Otherwise it backs the file
    ''' up to "__bck" and appends eight rules, .tableheader1 to .tableheader8. A read failure falls
    ''' through to the write. Failures in the copy and in the write are swallowed, so start-up
    ''' continues either way.
    ''' </summary>
    Private Sub UpdateCSS()
        Dim sb As StringBuilder
        Dim aColors() As String
        Dim sFile As String = My.Application.Info.DirectoryPath & "\html\css\hs.css"
        Dim sTemplate, sCSS As String
        Try
            sCSS = My.Computer.FileSystem.ReadAllText(sFile, Encoding.ASCII)
            If InStr(sCSS, "tableheader1") > 0 Then
                Exit Sub
            End If
        Catch ex As Exception
        End Try
        Dim i As Integer
        ' The loop uses only the first eight of these nine entries. Each one is placed after "#"
        ' as the rule's text colour.
        aColors = {"073B44", "070A90", "074632", "07206E", "075122", "07039B", "075817", "071480", "072E59"}
        sTemplate = vbCrLf & " .tableheader^" & vbCrLf & "{" & vbCrLf & "    border: 1px solid #dddddd; background: #eeeeee url(/css/ui-lightness/images/ui-bg_highlight-soft_1x24.png) 50% top repeat-x; background-size: 100% 100%; color: #@;" & vbCrLf & "    font-family:Arial;" & vbCrLf & "    font-size : 12pt;" & vbCrLf & "    font-weight : bold;" & vbCrLf & vbTab & "text-align : left;" & vbCrLf & vbTab & "height: 22px;" & vbCrLf & "}" & vbCrLf
        sb = New StringBuilder
        For i = 1 To 8
            ' "^" is replaced before "@". Example: i = 3 gives ".tableheader3" with colour "#"
            ' followed by aColors(2).
            sb.Append(Replace(Replace(sTemplate, "^", i.ToString), "@", aColors(i - 1)))
        Next
        Try
            ' CopyFile without overwrite throws once a backup already exists, so only the first
            ' backup is kept.
            My.Computer.FileSystem.CopyFile(sFile, sFile & "__bck")
        Catch ex As Exception
        End Try
        Try
            My.Computer.FileSystem.WriteAllText(sFile, sb.ToString, True)
        Catch ex As Exception
        End Try
        sb = Nothing
    End Sub

    ' SupportsConfigDevice returns true if the plugin provides its own interface that is returned by the 
    ' HomeSeer device configuration page.
    ' HomeSeer identifies the device reference that is to be configured when it calls the plugin's ConfigDevice()
    ' function.
    Public Function ConfigDevice(ByVal ref As Integer, ByVal user As String, ByVal userRights As Integer, ByVal newDevice As Boolean) As String Implements HomeSeerAPI.IPlugInAPI.ConfigDevice
        ' The host gets an empty page for device configuration, although SupportsConfigDevice
        ' reports True.
        Return ""
    End Function

    Public Function ConfigDevicePost(ByVal ref As Integer, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As HomeSeerAPI.Enums.ConfigDevicePostReturn Implements HomeSeerAPI.IPlugInAPI.ConfigDevicePost
        ' Every post is answered with CallbackOnce, and the data is not read.
        Return HomeSeerAPI.Enums.ConfigDevicePostReturn.CallbackOnce
    End Function

    Public ReadOnly Property SupportsConfigDevice2 As Boolean
        Get
            Return False
        End Get
    End Property

    Public Function ConfigDevice2(ByRef dv As Object) As String
        Return ""
    End Function

    ''' <summary>
    ''' This overload shares its name with the interface method above, so a by-name lookup through
    ''' PluginFunction cannot resolve "ConfigDevicePost".
    ''' </summary>
    Public Function ConfigDevicePost(ByRef pp() As Object, ByRef DState As String, ByRef dv As Object) As Boolean
        Return False
    End Function

    Public Function SupportsConfigDevice() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsConfigDevice
        Return True
    End Function

    Public Function SupportsConfigDeviceAll() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsConfigDeviceAll
        Return False
    End Function

    Public Function SupportsAddDevice() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsAddDevice
        Return True
    End Function


    '****************************FILTER AND CONDITION FUNCTIONS****************************
    Public ReadOnly Property SupportsConditionUI() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Function ConditionUI(ByRef cond_num As Short) As String
        Return ""
    End Function

    Public Function ConditionUIFormat(ByRef cond_str As String) As String
        Return ""
    End Function

    Public Function ConditionCheck(ByRef cond_str As String) As Boolean
        Return False
    End Function

    '****************************END FILTER AND CONDITION FUNCTIONS****************************
    '****************************FILTER AND TRIGGER FUNCTIONS****************************

    Public ReadOnly Property SupportsTriggerUI() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The trigger UI calls are forwarded even though SupportsTriggerUI reports False.
    ''' </summary>
    Public Function TriggerUI(ByRef trig_str As String) As String
        Return omcsSprinklers.TriggerUI(trig_str)
    End Function

    Public Function TriggerUIFormat(ByRef trig As String) As String
        Return omcsSprinklers.TriggerUIFormat(trig)
    End Function

    Public Function ValidateTriggerUI(ByRef trigstr As String) As String
        Return omcsSprinklers.ValidateTriggerUI(trigstr)
    End Function

    Public Function ActionCount() As Integer Implements HomeSeerAPI.IPlugInAPI.ActionCount
        ' No actions are offered to the host, so every action member below returns an empty or
        ' false result.
        Return 0  'we never have to worry about this
    End Function

    Public Property ActionAdvancedMode() As Boolean Implements HomeSeerAPI.IPlugInAPI.ActionAdvancedMode
        Set(ByVal value As Boolean)
            ' The mode is only stored; no other member reads it.
            mvarActionAdvanced = value
        End Set
        Get
            Return mvarActionAdvanced
        End Get
    End Property

    Public Function ActionBuildUI(ByVal sUnique As String, ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String Implements HomeSeerAPI.IPlugInAPI.ActionBuildUI
        Return ""
    End Function


    Public Function ActionConfigured(ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.ActionConfigured
        Return False
    End Function

    Public Function ActionReferencesDevice(ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo, ByVal dvRef As Integer) As Boolean Implements HomeSeerAPI.IPlugInAPI.ActionReferencesDevice
        Return False
    End Function

    Public Function ActionFormatUI(ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String Implements HomeSeerAPI.IPlugInAPI.ActionFormatUI
        Return ""
    End Function

    Public ReadOnly Property ActionName(ByVal ActionNumber As Integer) As String Implements HomeSeerAPI.IPlugInAPI.ActionName
        Get
            Return "" 'always plugins handle these
        End Get
    End Property

    Public Function ActionProcessPostUI(ByVal PostData As System.Collections.Specialized.NameValueCollection, ByVal ActInfoIN As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As HomeSeerAPI.IPlugInAPI.strMultiReturn Implements HomeSeerAPI.IPlugInAPI.ActionProcessPostUI
        ' Only sResult is set on the implicit return value; the other fields of the returned
        ' structure keep their defaults.
        ActionProcessPostUI.sResult = ""
    End Function

    Public Function HandleAction(ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.HandleAction
        Return False
    End Function


    Public ReadOnly Property SupportsActionUI() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Function ActionUI(ByRef action_str As String) As String
        Return omcsSprinklers.ActionUI(action_str)
    End Function

    Public Function ActionUIFormat(ByRef action As String) As String
        Return omcsSprinklers.ActionUIFormat(action)
    End Function

    Public Function ValidateActionUI(ByRef actionstr As String) As String
        Return omcsSprinklers.ValidateActionUI(actionstr)
    End Function

    Public Sub TriggerAction(ByRef actionstr As String)
        omcsSprinklers.TriggerAction(actionstr)
    End Sub

    Public Property Condition(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.Condition
        Get
            Return False 'plugins handle these themselves
        End Get
        Set(ByVal value As Boolean)
            'do nothing
        End Set
    End Property

    Public ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean Implements HomeSeerAPI.IPlugInAPI.HasConditions
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property HasTriggers() As Boolean Implements HomeSeerAPI.IPlugInAPI.HasTriggers
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property TriggerCount() As Integer Implements HomeSeerAPI.IPlugInAPI.TriggerCount
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property TriggerName(ByVal TriggerNumber As Integer) As String Implements HomeSeerAPI.IPlugInAPI.TriggerName
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property SubTriggerCount(ByVal TriggerNumber As Integer) As Integer Implements HomeSeerAPI.IPlugInAPI.SubTriggerCount
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property SubTriggerName(ByVal TriggerNumber As Integer, ByVal SubTriggerNumber As Integer) As String Implements HomeSeerAPI.IPlugInAPI.SubTriggerName
        Get
            Return ""
        End Get

    End Property

    Public Function TriggerBuildUI(ByVal sUnique As String, ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String Implements HomeSeerAPI.IPlugInAPI.TriggerBuildUI
        Return ""
    End Function


    Public ReadOnly Property TriggerConfigured(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.TriggerConfigured
        Get
            Return False
        End Get
    End Property


    Public Function TriggerReferencesDevice(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo, ByVal dvRef As Integer) As Boolean Implements HomeSeerAPI.IPlugInAPI.TriggerReferencesDevice
        'We do not have to worry about this
        Return False
    End Function

    Public Function TriggerFormatUI(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String Implements HomeSeerAPI.IPlugInAPI.TriggerFormatUI
        Return ""
    End Function

    Public Function TriggerProcessPostUI(ByVal PostData As System.Collections.Specialized.NameValueCollection, ByVal TrigInfoIn As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As HomeSeerAPI.IPlugInAPI.strMultiReturn Implements HomeSeerAPI.IPlugInAPI.TriggerProcessPostUI
        ' Same empty result as ActionProcessPostUI, here returned explicitly.
        TriggerProcessPostUI.sResult = "" 'nothing to do for triggers
        Return TriggerProcessPostUI
    End Function

    Public Function TriggerTrue(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.TriggerTrue
        Return False
    End Function
#End Region

#Region "Menu Handling"
    Public Sub SelectMenu(ByRef menu_name As String)
        omcsSprinklers.SelectMenu(menu_name)
    End Sub

    Public ReadOnly Property SupportsExtendedButtons As Boolean
        Get
            Return False
        End Get
    End Property
    Public Sub ButtonPressEx(ByRef button_name As String, ByRef dv As Object)
        omcsSprinklers.ButtonPressEx(button_name, dv)
    End Sub

    ''' <summary>
    ''' Drops the first character of the link and sends the rest as the Page query value. Example:
    ''' "/status" becomes "Page=status&amp;". An empty link makes Substring(1) throw.
    ''' </summary>
    Public Function GenPage(link As String) As String Implements HomeSeerAPI.IPlugInAPI.GenPage
        Console.WriteLine("Genpage " & link)
        Dim oRequest As Request = New Request
        oRequest.AddQueryStringData("Page=" & link.Substring(1) & "&")
        Return omcsSprinklers.ControlSystemsAsp(oRequest, Nothing)
    End Function
    ''' <summary>
    ''' Multipart bodies start with ten dashes and are flattened by MultiLinePost into
    ''' name=value&amp; pairs. Any other body is passed on with a trailing "&amp;". The length test
    ''' guards Substring(0, 10) against bodies shorter than ten characters.
    ''' </summary>
    Public Function PagePut(ByVal data As String) As String Implements HomeSeerAPI.IPlugInAPI.PagePut
        Console.WriteLine("PagePut " & Left(data, 70))
        Dim oRequest As Request = New Request

        If data.Length > 9 Then
            If data.Substring(0, 10) = "----------" Then
                oRequest.AddPostData(MultiLinePost(data))
            Else
                oRequest.AddPostData(data & "&")
            End If
        Else
            oRequest.AddPostData(data & "&")
        End If

        Return omcsSprinklers.ControlSystemsAsp(oRequest, Nothing)
    End Function
    ''' <summary>
    ''' Flattens a multipart form body into "name=value&amp;" text. It writes any uploaded file into
    ''' html\Cache, and that field's value becomes "cachepath,originalpath". The boundary is
    ''' everything up to and including the first CR. A body with no CR gives an empty boundary, and
    ''' Split then returns one element, so the result is "".
    ''' </summary>
    Private Function MultiLinePost(ByVal Data As String) As String
        'Handles files

        Dim splitstrings() As String
        Dim findex, f1, f2, valuelen, striplen As Integer
        Dim fpath, sname As String

        f1 = InStr(Data, vbCr)

        Dim boundary As String = Data.Substring(0, f1)
        splitstrings = Split(Data, boundary)

        Dim sPost As New StringBuilder
        Dim sTemp As String
        Console.WriteLine(splitstrings.Length.ToString & " " & boundary)
        ' Element 0 is the text before the first boundary, so parsing starts at 1. The closing
        ' part carries no "name=" and is skipped.
        For findex = 1 To splitstrings.Length - 1
            Dim s1 As String = splitstrings(findex)
            f2 = InStr(s1, "name=")
            fpath = ""
            If f2 > 0 Then
                ' Adding 6 skips `name="`. Example: `name="zone"` found at position p makes f2 = p
                ' + 6 on the "z". The Substring call then yields "zone". In Content-Disposition,
                ' name comes before filename, so the first "name=" match is the field name.
                f2 = f2 + 6
                f1 = InStr(f2, s1, """")
                If f1 > 0 Then
                    sname = s1.Substring(f2 - 1, f1 - f2)
                    f2 = InStr(f1, s1, "filename=")
                    If (f2 > 0) Then
                        ' Adding 10 skips `filename="` in the same way, so fpath holds the
                        ' client's path as sent.
                        f2 = f2 + 10
                        striplen = InStr(f2, s1, """")
                        If (striplen > 0) Then
                            fpath = s1.Substring(f2 - 1, striplen - f2)
                        End If
                    End If


                    If fpath = "" Then
                        ' Searching back from two characters before the end skips the part's
                        ' trailing CRLF. Example: "...\r\n\r\n5\r\n" with the LF at 40 and length
                        ' 43 gives valuelen 1, so the value is "5". An empty value gives valuelen
                        ' 0, which makes the value "".
                        f2 = InStrRev(s1, vbLf, s1.Length - 2)
                        valuelen = s1.Length - f2 - 2
                        If valuelen > 0 Then
                            sTemp = s1.Substring(f2, valuelen)
                        Else
                            sTemp = ""
                        End If

                    Else
                        sTemp = fpath
                        ' A file part without a Content-Type header keeps its original path as the
                        ' value, and no file is written.
                        striplen = InStr(striplen, s1, "Content-Type")
                        If striplen > 0 Then
                            striplen = InStr(striplen, s1, vbCrLf & vbCrLf)
                            If striplen > 0 Then
                                ' Adding 4 steps past the blank CRLF line, so the file bytes run
                                ' from there to just before the final CRLF.
                                striplen = striplen + 4
                                Dim endlen As Integer = InStrRev(s1, vbCrLf, s1.Length - 2)
                                ' Only the file name of the client path is kept. Example:
                                ' "C:\x\map.jpg" is saved as html\Cache\map.jpg, and any file
                                ' already there is replaced. The Cache folder must already exist,
                                ' or the FileStream constructor throws to the caller.
                                Dim filepath As String = My.Application.Info.DirectoryPath & "\html\Cache\" & Path.GetFileName(fpath)
                                sTemp = filepath & "," & fpath


                                If File.Exists(filepath) Then
                                    File.Delete(filepath)
                                End If
                                Dim Stream As New FileStream(filepath, FileMode.Create)
                                Dim writer As New BinaryWriter(Stream)
                                Try
                                    ' The body arrives as text, so it is converted back to bytes
                                    ' with the system default encoding before it is written.
                                    Dim t() As Byte = System.Text.Encoding.Default.GetBytes(s1.Substring(striplen - 1, endlen - striplen))
                                    writer.Write(t)
                                Finally
                                    writer.Close()
                                    writer.Dispose()
                                    Stream.Close()
                                    Stream.Dispose()
                                End Try
                                writer = Nothing
                                Stream = Nothing

                            End If
                        End If

                    End If
                    Console.WriteLine(sname & "=" & sTemp)
                    sPost.Append(sname)
                    sPost.Append("=")
                    sPost.Append(sTemp)
                    sPost.Append("&")
                End If
            End If

        Next
        MultiLinePost = sPost.ToString
        sPost.Clear()
        sPost = Nothing
    End Function
    ''' <summary>
    ''' Builds a query from "Page=" plus the page name and then the raw query string, each followed
    ''' by "&amp;". user and userRights are not passed on.
    ''' </summary>
    Public Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String Implements HomeSeerAPI.IPlugInAPI.GetPagePlugin
        Console.WriteLine("GetPagePlugin " & pageName & ",querystring=" & queryString)
        Dim oRequest As Request = New Request
        oRequest.AddQueryStringData("Page=" & pageName & "&")
        oRequest.AddQueryStringData(queryString & "&")
        Return omcsSprinklers.ControlSystemsAsp(oRequest, Nothing)
    End Function

    ''' <summary>
    ''' Same body handling as PagePut. pageName is only logged and is not added to the request, so
    ''' the inner object must tell the page from the posted data.
    ''' </summary>
    Public Function PostBackProc(ByVal pageName As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String Implements HomeSeerAPI.IPlugInAPI.PostBackProc
        Console.WriteLine("PostBackProc " & pageName & " " & data.Length.ToString & " " & Left(data, 50))

        Dim oRequest As Request = New Request

        If data.Length > 9 Then
            If data.Substring(0, 10) = "----------" Then
                oRequest.AddPostData(MultiLinePost(data))
            Else
                oRequest.AddPostData(data & "&")
            End If
        Else
            oRequest.AddPostData(data & "&")
        End If
        Return omcsSprinklers.ControlSystemsAsp(oRequest, Nothing)

    End Function
#End Region

#Region "Interface Specific Code"

    Public Function ControlSystemsAsp(ByRef RequestObject As Object, ByRef ResponseObject As Object) As String
        Return omcsSprinklers.ControlSystemsAsp(RequestObject, ResponseObject)
    End Function


    ''' <summary>
    ''' Write-only; each value set here is passed to the inner object's trace member.
    ''' </summary>
    Public WriteOnly Property Trace() As Short
        Set(ByVal value As Short)
            omcsSprinklers.trace(value)
        End Set
    End Property
    Public Sub ForceNewDay()
        omcsSprinklers.ForceNewDay()
    End Sub
    ''' <summary>
    ''' The three zone properties forward the area number unchanged and are indexed.
    ''' PluginPropertyGet therefore cannot read them.
    ''' </summary>
    Public ReadOnly Property NextSprinklerZone(ByVal iArea As Short) As String
        Get
            Return omcsSprinklers.NextSprinklerZone(iArea)
        End Get
    End Property
    Public ReadOnly Property CurrentSprinklerZone(ByVal iArea As Short) As String
        Get
            Return omcsSprinklers.CurrentSprinklerZone(iArea)

        End Get
    End Property
    Public ReadOnly Property PreviousSprinklerZone(ByVal iArea As Short) As String
        Get
            Return omcsSprinklers.PreviousSprinklerZone(iArea)

        End Get
    End Property
    ''' <summary>
    ''' The parameters are untyped and so declared as Object. They are passed ByRef to the inner
    ''' call.
    ''' </summary>
    Public Sub SetManualControl(ByRef sDCIn, ByRef iDuration)
        omcsSprinklers.SetManualControl(sDCIn, iDuration)
    End Sub
    Public Function VideoAsp(ByRef RequestObject As Object, ByRef ResponseObject As Object) As String
        Return omcsSprinklers.VideoAsp(RequestObject, ResponseObject)
    End Function
    Public Sub VREvent()
        omcsSprinklers.VREvent()
    End Sub

    Public Function ScheduledMinutes(ByRef sDC As String) As Long
        ' Forwards to the inner member named ScheduledMinutes2, not ScheduledMinutes.
        Return omcsSprinklers.ScheduledMinutes2(sDC)

    End Function

    Public Function RemainingMinutes(ByRef sDC As String) As Long
        ' Forwards to the inner member named RemainingMinutes2.
        Return omcsSprinklers.RemainingMinutes2(sDC)

    End Function
    Public Function OverallStatus(ByRef bStripHTML As Boolean) As String
        Return omcsSprinklers.OverallStatus(bStripHTML)

    End Function
    Public Function LoadSettings(ByRef sFile As String) As Boolean
        Return omcsSprinklers.LoadSettings(sFile)
    End Function
    Public Function RemoveHTML(ByRef s As String) As String
        Return omcsSprinklers.RemoveHTML(s)

    End Function

#End Region

End Class
