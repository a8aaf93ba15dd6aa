' Stand-in for the HomeSeer 3 program itself: an in-process host behind IHSApplication and IAppCallbackAPI. It keeps a
' device table and the registrations, raises VALUE_CHANGE events, and gives the plug-in a console: after Connect it
' calls InitIO, then runs one command a line from standard input until "quit" or the end of input. It keeps no events,
' sends no mail (prints it) and has fixed sunrise, sunset and version strings.
Imports System.IO
Imports System.Linq
Imports HomeSeerAPI
Imports HomeSeerAPI.CAPI
Imports Scheduler.Classes

Public Class HomeSeerHost
    Implements IHSApplication, IAppCallbackAPI

    Private Shared oCurrent As HomeSeerHost
    Friend Shared ReadOnly ProgramFolder As String = AppDomain.CurrentDomain.BaseDirectory

    Private plugin As IPlugInAPI
    Private sPlugInName As String = ""
    Private bStopped As Boolean
    Private iLastRef As Integer
    Private ReadOnly colDevices As New List(Of DeviceClass)
    Private ReadOnly colEvents As New List(Of Enums.HSEvent)
    Public ReadOnly Registrations As New List(Of String)

    ' The running host, made anew when none runs; a client joins the plug-in object it hands on to it.
    Friend Shared Function Attach(ByVal client As Object) As HomeSeerHost
        SyncLock GetType(HomeSeerHost)
            If oCurrent Is Nothing OrElse oCurrent.bStopped Then oCurrent = New HomeSeerHost
            oCurrent.plugin = client
            Return oCurrent
        End SyncLock
    End Function

    Private Sub New()
        Directory.CreateDirectory(Path.Combine(ProgramFolder, "html", "Cache"))
        Directory.CreateDirectory(Path.Combine(ProgramFolder, "html", "css"))
        Dim sCss As String = Path.Combine(ProgramFolder, "html", "css", "hs.css")
        If Not File.Exists(sCss) Then File.WriteAllText(sCss, "body { font-family: Arial; }" & vbCrLf)
    End Sub

    Friend ReadOnly Property Stopped As Boolean
        Get
            Return bStopped
        End Get
    End Property

    Public Function Connect(ByVal plugInName As String, ByVal instance As String) As String Implements IHSApplication.Connect
        sPlugInName = plugInName
        Dim oConsole As New Threading.Thread(AddressOf RunConsole)
        oConsole.IsBackground = True
        oConsole.Start()
        Return ""
    End Function

    Private Sub RunConsole()
        Try
            ' As HomeSeer does, a plug-in whose InitIO answers an error is not run.
            Dim sInit As String = plugin.InitIO("")
            Console.WriteLine("InitIO: " & sInit)
            Dim sLine As String = If(sInit = "", Console.In.ReadLine(), Nothing)
            Do While sLine IsNot Nothing AndAlso sLine.Trim <> "quit"
                If sLine.Trim <> "" Then Console.WriteLine(RunCommand(sLine.Trim))
                sLine = Console.In.ReadLine()
            Loop
            If sInit = "" Then plugin.ShutdownIO()
        Catch ex As Exception
            Console.WriteLine("Host: " & ex.Message)
        End Try
        bStopped = True
    End Sub

    Private Function RunCommand(ByVal sLine As String) As String
        Dim sCommand As String = LCase(sLine.Split(" "c)(0))
        Dim sTail As String = Mid(sLine, sCommand.Length + 2)
        Dim aTail() As String = sTail.Split(New Char() {" "c}, 2)
        Dim sRest As String = If(aTail.Length > 1, aTail(1), "")
        Dim aWords() As String = sTail.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Try
            Select Case sCommand
                Case "page"
                    Return plugin.GetPagePlugin(aTail(0), "admin", 1, sRest)
                Case "genpage"
                    Return plugin.GenPage(sTail)
                Case "post"
                    Return plugin.PostBackProc(aTail(0), PostData(sRest), "admin", 1)
                Case "pageput"
                    Return plugin.PagePut(PostData(sTail))
                Case "control"
                    Dim colSend As New List(Of CAPIControl)
                    For i As Integer = 0 To aWords.Length - 2 Step 2
                        colSend.Add(New CAPIControl With {.Ref = CInt(aWords(i)), .ControlValue = CDbl(aWords(i + 1))})
                    Next
                    plugin.SetIOMulti(colSend)
                    Return String.Join(vbLf, colSend.Select(Function(c) DeviceLine(FindDevice(c.Ref))))
                Case "value"
                    SetDeviceValueByRef(CInt(aWords(0)), CDbl(aWords(1)), True)
                    Return DeviceLine(FindDevice(CInt(aWords(0))))
                Case "add"
                    Dim aAdd() As String = sTail.Split(New Char() {" "c}, 3)
                    Dim dv As DeviceClass = FindDevice(NewDeviceRef(aAdd(2)))
                    dv.sCode = aAdd(0)
                    dv.sInterface = aAdd(1)
                    Return DeviceLine(dv)
                Case "devices"
                    Return String.Join(vbLf, colDevices.Select(AddressOf DeviceLine))
                Case "call"
                    Return Answer(plugin.PluginFunction(aWords(0), Arguments(aWords)))
                Case "get"
                    Return Answer(plugin.PluginPropertyGet(sTail, Nothing))
                Case "set"
                    Dim oProperty As Reflection.PropertyInfo = plugin.GetType().GetProperty(aTail(0))
                    plugin.PluginPropertySet(aTail(0), If(oProperty Is Nothing, sRest, Convert.ChangeType(sRest, oProperty.PropertyType)))
                    Return ""
            End Select
            Return "Unknown command " & sCommand
        Catch ex As Exception
            Return sCommand & ": " & ex.Message
        End Try
    End Function

    ' DATA as it is, or the bytes of the file named by @FILE.
    Private Function PostData(ByVal sData As String) As String
        If sData.StartsWith("@") Then Return File.ReadAllText(sData.Substring(1), Text.Encoding.Default)
        Return sData
    End Function

    ' The words after the name, each converted to the type of the plug-in method's parameter; a device parameter takes a ref.
    Private Function Arguments(ByVal aWords() As String) As Object()
        Dim aArgs() As Object = aWords.Skip(1).Cast(Of Object).ToArray
        Dim oMethod As Reflection.MethodInfo = plugin.GetType().GetMethods().FirstOrDefault(Function(m) m.Name = aWords(0))
        If oMethod Is Nothing Then Return aArgs
        Dim aParameters() As Reflection.ParameterInfo = oMethod.GetParameters()
        For i As Integer = 0 To Math.Min(aArgs.Length, aParameters.Length) - 1
            Dim oType As Type = aParameters(i).ParameterType
            If oType.IsByRef Then oType = oType.GetElementType()
            If oType Is GetType(DeviceClass) Then
                aArgs(i) = FindDevice(CInt(aArgs(i)))
            ElseIf oType IsNot GetType(Object) Then
                aArgs(i) = Convert.ChangeType(aArgs(i), oType)
            End If
        Next
        Return aArgs
    End Function

    Private Function Answer(ByVal oAnswer As Object) As String
        If TypeOf oAnswer Is String OrElse Not TypeOf oAnswer Is IEnumerable Then Return If(oAnswer, "").ToString
        Return String.Join(", ", CType(oAnswer, IEnumerable).Cast(Of Object).Select(AddressOf Answer))
    End Function

    Private Function DeviceLine(ByVal dv As DeviceClass) As String
        If dv Is Nothing Then Return "no such device"
        Dim sPairs As String = String.Join(",", dv.Pairs.Select(Function(p) p.Status & "=" & p.Value))
        Return String.Join(" | ", dv.iRef, dv.sCode, dv.sName, dv.sInterface, dv.dValue, dv.sString, dv.PED, sPairs)
    End Function

    Private Function FindDevice(ByVal dvRef As Integer) As DeviceClass
        Return colDevices.FirstOrDefault(Function(d) d.iRef = dvRef)
    End Function

    Private Sub Register(ByVal sLine As String)
        Registrations.Add(sLine)
        Console.WriteLine(sLine)
    End Sub

    Public Sub WriteLog(ByVal sType As String, ByVal sMessage As String) Implements IHSApplication.WriteLog
        Console.WriteLine(sType & ": " & sMessage)
    End Sub

    Public Sub ShutDown() Implements IHSApplication.ShutDown
        bStopped = True
    End Sub

    Public Function Version() As String Implements IHSApplication.Version
        Return "3.0 stand-in"
    End Function

    Public Function GetINISetting(ByVal section As String, ByVal key As String, ByVal sDefault As String, ByVal fileName As String) As String Implements IHSApplication.GetINISetting
        Dim sFile As String = Path.Combine(ProgramFolder, "Config", fileName)
        If Not File.Exists(sFile) Then Return sDefault
        Dim sSection As String = ""
        For Each sLine As String In File.ReadAllLines(sFile).Select(Function(s) s.Trim)
            If sLine.StartsWith("[") Then
                sSection = sLine.Trim("["c, "]"c)
            ElseIf StrComp(sSection, section, CompareMethod.Text) = 0 AndAlso StrComp(sLine.Split("="c)(0).Trim, key, CompareMethod.Text) = 0 AndAlso sLine.Contains("=") Then
                Return sLine.Substring(sLine.IndexOf("="c) + 1).Trim
            End If
        Next
        Return sDefault
    End Function

    Public Function GetPluginsList() As String() Implements IHSApplication.GetPluginsList
        Return New String() {sPlugInName}
    End Function

    Public Sub CAPIControlHandler(ByVal control As CAPIControl) Implements IHSApplication.CAPIControlHandler
        plugin.SetIOMulti(New List(Of CAPIControl) From {control})
    End Sub

    Public Function CAPIGetControl(ByVal dvRef As Integer) As CAPIControl() Implements IHSApplication.CAPIGetControl
        Dim dv As DeviceClass = FindDevice(dvRef)
        If dv Is Nothing Then Return New CAPIControl() {}
        Return dv.Pairs.Where(Function(p) p.ControlStatus <> ePairStatusControl.Status).Select(Function(p) New CAPIControl With {.Ref = dvRef, .ControlValue = p.Value}).ToArray
    End Function

    Public Function DeviceExistsCode(ByVal code As String) As Integer Implements IHSApplication.DeviceExistsCode
        Dim dv As DeviceClass = colDevices.FirstOrDefault(Function(d) d.sCode = code)
        Return If(dv Is Nothing, -1, dv.iRef)
    End Function

    Public Function NewDeviceRef(ByVal name As String) As Integer Implements IHSApplication.NewDeviceRef
        SyncLock colDevices
            iLastRef += 1
            colDevices.Add(New DeviceClass With {.iRef = iLastRef, .sName = name})
            Return iLastRef
        End SyncLock
    End Function

    Public Function GetDeviceByRef(ByVal dvRef As Integer) As DeviceClass Implements IHSApplication.GetDeviceByRef
        Return FindDevice(dvRef)
    End Function

    Public Function DeleteDevice(ByVal dvRef As Integer) As Boolean Implements IHSApplication.DeleteDevice
        Return colDevices.Remove(FindDevice(dvRef))
    End Function

    Public Function DeviceCount() As Integer Implements IHSApplication.DeviceCount
        Return colDevices.Count
    End Function

    Public Function GetDeviceEnumerator() As clsDeviceEnumeration Implements IHSApplication.GetDeviceEnumerator
        Return New clsDeviceEnumeration(colDevices)
    End Function

    Public Function GetEventEnumerator() As Object Implements IHSApplication.GetEventEnumerator
        Return New Object() {}.GetEnumerator()
    End Function

    Public Function DeviceValue(ByVal dvRef As Integer) As Integer Implements IHSApplication.DeviceValue
        Dim dv As DeviceClass = FindDevice(dvRef)
        Return If(dv Is Nothing, 0, CInt(dv.dValue))
    End Function

    ' Stores the value; a change raises VALUE_CHANGE in the plug-in when it asked for that event.
    Public Sub SetDeviceValueByRef(ByVal dvRef As Integer, ByVal value As Double, ByVal trigger As Boolean) Implements IHSApplication.SetDeviceValueByRef
        Dim dv As DeviceClass = FindDevice(dvRef)
        If dv Is Nothing Then Return
        Dim dOld As Double = dv.dValue
        dv.dValue = value
        dv.dLastChange = Now
        If dOld <> value AndAlso colEvents.Contains(Enums.HSEvent.VALUE_CHANGE) Then
            plugin.HSEvent(Enums.HSEvent.VALUE_CHANGE, New Object() {Enums.HSEvent.VALUE_CHANGE, dv.sCode, value, dOld, dvRef})
        End If
    End Sub

    Public Function DeviceString(ByVal dvRef As Integer) As String Implements IHSApplication.DeviceString
        Dim dv As DeviceClass = FindDevice(dvRef)
        Return If(dv Is Nothing, "", dv.sString)
    End Function

    Public Sub SetDeviceString(ByVal dvRef As Integer, ByVal value As String, ByVal reset As Boolean) Implements IHSApplication.SetDeviceString
        Dim dv As DeviceClass = FindDevice(dvRef)
        If dv IsNot Nothing Then dv.sString = value
    End Sub

    Public Function DeviceLastChangeRef(ByVal dvRef As Integer) As Date Implements IHSApplication.DeviceLastChangeRef
        Dim dv As DeviceClass = FindDevice(dvRef)
        Return If(dv Is Nothing, Date.MinValue, dv.dLastChange)
    End Function

    Public Sub SetDeviceLastChange(ByVal dvRef As Integer, ByVal lastChange As Date) Implements IHSApplication.SetDeviceLastChange
        Dim dv As DeviceClass = FindDevice(dvRef)
        If dv IsNot Nothing Then dv.dLastChange = lastChange
    End Sub

    Public Function DeviceVSP_AddPair(ByVal dvRef As Integer, ByVal pair As VSVGPairs.VSPair) As Boolean Implements IHSApplication.DeviceVSP_AddPair
        Dim dv As DeviceClass = FindDevice(dvRef)
        If dv Is Nothing Then Return False
        dv.Pairs.Add(pair)
        Return True
    End Function

    Public Function Sunrise() As String Implements IHSApplication.Sunrise
        Return "6:30:00 AM"
    End Function

    Public Function Sunset() As String Implements IHSApplication.Sunset
        Return "6:30:00 PM"
    End Function

    Public Sub SendEmail(ByVal sTo As String, ByVal sCc As String, ByVal sBcc As String, ByVal sServer As String, ByVal sSubject As String, ByVal sBody As String, ByVal sAttachments As String) Implements IHSApplication.SendEmail
        Console.WriteLine("Mail to " & sTo & ": " & sSubject & vbLf & sBody)
    End Sub

    Public Function RegisterPage(ByVal pageName As String, ByVal plugInName As String, ByVal instance As String) As String Implements IHSApplication.RegisterPage
        Register("RegisterPage " & pageName & " " & plugInName)
        Return ""
    End Function

    Public Sub RegisterHelpLink(ByVal wpd As WebPageDesc) Implements IHSApplication.RegisterHelpLink
        Register("RegisterHelpLink " & wpd.plugInName & " " & wpd.link & " " & wpd.linktext & " " & wpd.page_title)
    End Sub

    ''' <summary>
    ''' Only the title is used here. HomeSeer builds the head and body start from the other
    ''' arguments and adds its own menus, while this stub ignores those arguments and emits no
    ''' menus.
    ''' </summary>
    Public Function GetPageHeader(ByVal title As String, ByVal head As String, ByVal meta As String, ByVal onLoad As String, ByVal b1 As Boolean, ByVal b2 As Boolean, ByVal b3 As Boolean, ByVal b4 As Boolean, ByVal b5 As Boolean) As String Implements IHSApplication.GetPageHeader
        Return "<html><head><title>" & title & "</title><link rel=""stylesheet"" href=""/css/hs.css""></head><body>"
    End Function

    Public Sub RegisterLink(ByVal wpd As WebPageDesc) Implements IAppCallbackAPI.RegisterLink
        Register("RegisterLink " & wpd.plugInName & " " & wpd.link & " " & wpd.linktext & " " & wpd.page_title)
    End Sub

    Public Sub RegisterConfigLink(ByVal wpd As WebPageDesc) Implements IAppCallbackAPI.RegisterConfigLink
        Register("RegisterConfigLink " & wpd.plugInName & " " & wpd.link & " " & wpd.linktext & " " & wpd.page_title)
    End Sub

    Public Sub RegisterEventCB(ByVal evType As Enums.HSEvent, ByVal plugInName As String, ByVal instance As String) Implements IAppCallbackAPI.RegisterEventCB
        colEvents.Add(evType)
        Register("RegisterEventCB " & evType.ToString & " " & plugInName)
    End Sub
End Class
