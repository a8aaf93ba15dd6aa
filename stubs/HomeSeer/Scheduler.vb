' Stand-in for HomeSeer 3's Scheduler assembly: a device of the host's table and the enumeration over that table.
Namespace Scheduler.Classes

    ''' <summary>
    ''' Each DeviceClass property reads or writes one plain field and never uses its hs argument,
    ''' while MISC_Set ORs bits into iMisc and MISC_Clear masks them out. The enumeration indexes
    ''' the live list it was handed, so Finished stops at whichever is smaller: the count when it
    ''' was made or the count now.
    ''' </summary>
    <Serializable()>
    Public Class DeviceClass
        Friend iRef As Integer
        Friend sCode As String = ""
        Friend sName As String = ""
        Friend sInterface As String = ""
        Friend sLocation As String = ""
        Friend sTypeString As String = ""
        Friend dValue As Double
        Friend sString As String = ""
        Friend dLastChange As Date = Now
        Friend PED As New HomeSeerAPI.PlugExtraData.clsPlugExtraData
        Friend ReadOnly Pairs As New List(Of HomeSeerAPI.VSVGPairs.VSPair)
        Friend iMisc As UInteger

        Public Property Ref(ByVal hs As HomeSeerAPI.IHSApplication) As Integer
            Get
                Return iRef
            End Get
            Set(ByVal value As Integer)
                iRef = value
            End Set
        End Property

        Public Property Code(ByVal hs As HomeSeerAPI.IHSApplication) As String
            Get
                Return sCode
            End Get
            Set(ByVal value As String)
                sCode = value
            End Set
        End Property

        Public Property Name(ByVal hs As HomeSeerAPI.IHSApplication) As String
            Get
                Return sName
            End Get
            Set(ByVal value As String)
                sName = value
            End Set
        End Property

        Public Property [Interface](ByVal hs As HomeSeerAPI.IHSApplication) As String
            Get
                Return sInterface
            End Get
            Set(ByVal value As String)
                sInterface = value
            End Set
        End Property

        Public Property Location(ByVal hs As HomeSeerAPI.IHSApplication) As String
            Get
                Return sLocation
            End Get
            Set(ByVal value As String)
                sLocation = value
            End Set
        End Property

        Public Property Device_Type_String(ByVal hs As HomeSeerAPI.IHSApplication) As String
            Get
                Return sTypeString
            End Get
            Set(ByVal value As String)
                sTypeString = value
            End Set
        End Property

        Public ReadOnly Property PlugExtraData_Get(ByVal hs As HomeSeerAPI.IHSApplication) As HomeSeerAPI.PlugExtraData.clsPlugExtraData
            Get
                Return PED
            End Get
        End Property

        Public WriteOnly Property PlugExtraData_Set(ByVal hs As HomeSeerAPI.IHSApplication) As HomeSeerAPI.PlugExtraData.clsPlugExtraData
            Set(ByVal value As HomeSeerAPI.PlugExtraData.clsPlugExtraData)
                PED = value
            End Set
        End Property

        Public Sub MISC_Set(ByVal hs As HomeSeerAPI.IHSApplication, ByVal misc As UInteger)
            iMisc = iMisc Or misc
        End Sub

        Public Sub MISC_Clear(ByVal hs As HomeSeerAPI.IHSApplication, ByVal misc As UInteger)
            iMisc = iMisc And Not misc
        End Sub
    End Class

    ' Walks the devices as they stand when it was made; CountChanged tells that the table has since grown or shrunk.
    Public Class clsDeviceEnumeration
        Private ReadOnly colDevices As List(Of DeviceClass)
        Private ReadOnly iCount As Integer
        Private iNext As Integer

        Friend Sub New(ByVal devices As List(Of DeviceClass))
            colDevices = devices
            iCount = devices.Count
        End Sub

        Public Sub Restart()
            iNext = 0
        End Sub

        Public Function GetNext() As DeviceClass
            If Finished Then Return Nothing
            iNext += 1
            Return colDevices(iNext - 1)
        End Function

        Public ReadOnly Property Finished As Boolean
            Get
                Return iNext >= Math.Min(iCount, colDevices.Count)
            End Get
        End Property

        Public ReadOnly Property CountChanged As Boolean
            Get
                Return colDevices.Count <> iCount
            End Get
        End Property
    End Class

End Namespace
