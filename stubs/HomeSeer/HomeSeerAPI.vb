' Stand-in for HomeSeer 3's HomeSeerAPI assembly: only the types and members that the plug-in calls.
Namespace HomeSeerAPI

    Public Interface IPlugInAPI
        Structure strInterfaceStatus
            Public intStatus As enumInterfaceStatus
        End Structure

        Enum enumInterfaceStatus
            OK
        End Enum

        Structure PollResultInfo
            Public Result As enumPollResult
        End Structure

        Enum enumPollResult
            Device_Not_Found
        End Enum

        Structure strTrigActInfo
            Public UID As Integer
        End Structure

        Structure strMultiReturn
            Public sResult As String
        End Structure

        Function Search(ByVal SearchString As String, ByVal RegEx As Boolean) As SearchReturn()
        Function PluginFunction(ByVal proc As String, ByVal parms() As Object) As Object
        Function PluginPropertyGet(ByVal proc As String, ByVal parms() As Object) As Object
        Sub PluginPropertySet(ByVal proc As String, ByVal value As Object)
        Function Capabilities() As Integer
        Function SupportsMultipleInstancesSingleEXE() As Boolean
        ReadOnly Property Name As String
        Function InterfaceStatus() As strInterfaceStatus
        Function PollDevice(ByVal dvref As Integer) As PollResultInfo
        Function RaisesGenericCallbacks() As Boolean
        Function AccessLevel() As Integer
        ReadOnly Property HSCOMPort As Boolean
        Function SupportsMultipleInstances() As Boolean
        Function InstanceFriendlyName() As String
        Sub SetIOMulti(ByVal colSend As List(Of CAPI.CAPIControl))
        Sub HSEvent(ByVal EventType As Enums.HSEvent, ByVal oparms() As Object)
        Function InitIO(ByVal port As String) As String
        Sub ShutdownIO()
        Sub SpeakIn(ByVal device As Integer, ByVal txt As String, ByVal w As Boolean, ByVal host As String)
        Function ConfigDevice(ByVal ref As Integer, ByVal user As String, ByVal userRights As Integer, ByVal newDevice As Boolean) As String
        Function ConfigDevicePost(ByVal ref As Integer, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As Enums.ConfigDevicePostReturn
        Function SupportsConfigDevice() As Boolean
        Function SupportsConfigDeviceAll() As Boolean
        Function SupportsAddDevice() As Boolean
        Function ActionCount() As Integer
        Property ActionAdvancedMode() As Boolean
        Function ActionBuildUI(ByVal sUnique As String, ByVal ActInfo As strTrigActInfo) As String
        Function ActionConfigured(ByVal ActInfo As strTrigActInfo) As Boolean
        Function ActionReferencesDevice(ByVal ActInfo As strTrigActInfo, ByVal dvRef As Integer) As Boolean
        Function ActionFormatUI(ByVal ActInfo As strTrigActInfo) As String
        ReadOnly Property ActionName(ByVal ActionNumber As Integer) As String
        Function ActionProcessPostUI(ByVal PostData As System.Collections.Specialized.NameValueCollection, ByVal ActInfoIN As strTrigActInfo) As strMultiReturn
        Function HandleAction(ByVal ActInfo As strTrigActInfo) As Boolean
        Property Condition(ByVal TrigInfo As strTrigActInfo) As Boolean
        ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean
        ReadOnly Property HasTriggers() As Boolean
        ReadOnly Property TriggerCount() As Integer
        ReadOnly Property TriggerName(ByVal TriggerNumber As Integer) As String
        ReadOnly Property SubTriggerCount(ByVal TriggerNumber As Integer) As Integer
        ReadOnly Property SubTriggerName(ByVal TriggerNumber As Integer, ByVal SubTriggerNumber As Integer) As String
        Function TriggerBuildUI(ByVal sUnique As String, ByVal TrigInfo As strTrigActInfo) As String
        ReadOnly Property TriggerConfigured(ByVal TrigInfo As strTrigActInfo) As Boolean
        Function TriggerReferencesDevice(ByVal TrigInfo As strTrigActInfo, ByVal dvRef As Integer) As Boolean
        Function TriggerFormatUI(ByVal TrigInfo As strTrigActInfo) As String
        Function TriggerProcessPostUI(ByVal PostData As System.Collections.Specialized.NameValueCollection, ByVal TrigInfoIn As strTrigActInfo) As strMultiReturn
        Function TriggerTrue(ByVal TrigInfo As strTrigActInfo) As Boolean
        Function GenPage(link As String) As String
        Function PagePut(ByVal data As String) As String
        Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String
        Function PostBackProc(ByVal pageName As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String
    End Interface

    Public Interface IHSApplication
        Function Connect(ByVal plugInName As String, ByVal instance As String) As String
        Sub WriteLog(ByVal sType As String, ByVal sMessage As String)
        Sub ShutDown()
        Function Version() As String
        Function GetINISetting(ByVal section As String, ByVal key As String, ByVal sDefault As String, ByVal fileName As String) As String
        Function GetPluginsList() As String()
        Sub CAPIControlHandler(ByVal control As CAPI.CAPIControl)
        Function CAPIGetControl(ByVal dvRef As Integer) As CAPI.CAPIControl()
        Function DeviceExistsCode(ByVal code As String) As Integer
        Function NewDeviceRef(ByVal name As String) As Integer
        Function GetDeviceByRef(ByVal dvRef As Integer) As Scheduler.Classes.DeviceClass
        Function DeleteDevice(ByVal dvRef As Integer) As Boolean
        Function DeviceCount() As Integer
        Function GetDeviceEnumerator() As Scheduler.Classes.clsDeviceEnumeration
        Function GetEventEnumerator() As Object
        Function DeviceValue(ByVal dvRef As Integer) As Integer
        Sub SetDeviceValueByRef(ByVal dvRef As Integer, ByVal value As Double, ByVal trigger As Boolean)
        Function DeviceString(ByVal dvRef As Integer) As String
        Sub SetDeviceString(ByVal dvRef As Integer, ByVal value As String, ByVal reset As Boolean)
        Function DeviceLastChangeRef(ByVal dvRef As Integer) As Date
        Sub SetDeviceLastChange(ByVal dvRef As Integer, ByVal lastChange As Date)
        Function DeviceVSP_AddPair(ByVal dvRef As Integer, ByVal pair As VSVGPairs.VSPair) As Boolean
        Function Sunrise() As String
        Function Sunset() As String
        Sub SendEmail(ByVal sTo As String, ByVal sCc As String, ByVal sBcc As String, ByVal sServer As String, ByVal sSubject As String, ByVal sBody As String, ByVal sAttachments As String)
        Function RegisterPage(ByVal pageName As String, ByVal plugInName As String, ByVal instance As String) As String
        Sub RegisterHelpLink(ByVal wpd As WebPageDesc)
        Function GetPageHeader(ByVal title As String, ByVal head As String, ByVal meta As String, ByVal onLoad As String, ByVal b1 As Boolean, ByVal b2 As Boolean, ByVal b3 As Boolean, ByVal b4 As Boolean, ByVal b5 As Boolean) As String
    End Interface

    Public Interface IAppCallbackAPI
        Sub RegisterLink(ByVal wpd As WebPageDesc)
        Sub RegisterConfigLink(ByVal wpd As WebPageDesc)
        Sub RegisterEventCB(ByVal evType As Enums.HSEvent, ByVal plugInName As String, ByVal instance As String)
    End Interface

    Public Class Enums
        Public Enum eCapabilities
            CA_IO = 4
        End Enum

        ''' <summary>
        ''' HomeSeer's own HSEvent has many event types, such as string changes, log entries and
        ''' configuration changes. This stub declares only VALUE_CHANGE, the one its host raises.
        ''' </summary>
        Public Enum HSEvent
            VALUE_CHANGE
        End Enum

        Public Enum ConfigDevicePostReturn
            CallbackOnce
        End Enum

        Public Enum CAPIControlType
            Button
        End Enum

        Public Enum dvMISC As UInteger
            SHOW_VALUES = 1
        End Enum
    End Class

    Namespace CAPI
        <Serializable()>
        Public Class CAPIControl
            ''' <summary>
            ''' HomeSeer's CAPIControl also carries a label, a control type and more. This stub
            ''' keeps only the device ref and the value.
            ''' </summary>
            Public Ref As Integer
            Public ControlValue As Double
        End Class
    End Namespace

    Namespace PlugExtraData
        ' Named values that a plug-in keeps on a device.
        <Serializable()>
        Public Class clsPlugExtraData
            Private ReadOnly colNamed As New SortedDictionary(Of String, Object)

            Public Function AddNamed(ByVal key As String, ByVal value As Object) As Boolean
                If colNamed.ContainsKey(key) Then Return False
                colNamed(key) = value
                Return True
            End Function

            Public Function RemoveNamed(ByVal key As String) As Boolean
                Return colNamed.Remove(key)
            End Function

            Public Function GetNamed(ByVal key As String) As Object
                Dim value As Object = Nothing
                colNamed.TryGetValue(key, value)
                Return value
            End Function

            Public Overrides Function ToString() As String
                Return String.Join(";", colNamed.Select(Function(kv) kv.Key & "=" & CStr(kv.Value)))
            End Function
        End Class
    End Namespace

    Public Enum ePairStatusControl
        Status
        Control
        Both
    End Enum

    Public Enum ePairControlUse
        Not_Specified
        _On
        _Off
    End Enum

    Namespace VSVGPairs
        Public Enum VSVGPairType
            SingleValue
        End Enum

        Public Structure Location
            Public Row As Integer
            Public Column As Integer
        End Structure

        <Serializable()>
        Public Class VSPair
            Public ReadOnly ControlStatus As ePairStatusControl
            Public PairType As VSVGPairType
            Public Value As Double
            Public Status As String
            Public Render As Enums.CAPIControlType
            Public Render_Location As Location
            Public ControlUse As ePairControlUse

            Public Sub New(ByVal statusControl As ePairStatusControl)
                ControlStatus = statusControl
            End Sub
        End Class
    End Namespace

    <Serializable()>
    Public Class WebPageDesc
        Public link As String
        Public linktext As String
        Public page_title As String
        Public plugInName As String
    End Class

    <Serializable()>
    Public Class SearchReturn
    End Class

End Namespace
