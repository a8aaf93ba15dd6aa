' Stand-in for HomeSeer 3's HSCF remoting library: the service base class of a plug-in and the client that joins a
' plug-in to HomeSeer. There is no HomeSeer to reach over the network here: a client connects only to a loopback
' address, where it finds the in-process host (HomeSeerHost).
Namespace HSCF.Communication.ScsServices.Service
    <Serializable()>
    Public Class ScsService
    End Class
End Namespace

Namespace HSCF.Communication.Scs.Communication
    Public Enum CommunicationStates
        Disconnected
        Connected
    End Enum
End Namespace

Namespace HSCF.Communication.Scs.Communication.EndPoints.Tcp
    Public Class ScsTcpEndPoint
        Public ReadOnly IpAddress As String
        Public ReadOnly TcpPort As Integer

        Public Sub New(ByVal address As String, ByVal port As Integer)
            IpAddress = address
            TcpPort = port
        End Sub
    End Class
End Namespace

Namespace HSCF.Communication.ScsServices.Client
    Public Class ScsServiceClientBuilder
        Public Shared Function CreateClient(Of T As Class)(ByVal endPoint As Scs.Communication.EndPoints.Tcp.ScsTcpEndPoint, ByVal clientObject As Object) As ScsServiceClient(Of T)
            Return New ScsServiceClient(Of T)(endPoint, clientObject)
        End Function
    End Class

    Public Class ScsServiceClient(Of T As Class)
        Private ReadOnly oEndPoint As Scs.Communication.EndPoints.Tcp.ScsTcpEndPoint
        Private ReadOnly oClient As Object
        Private oHost As HomeSeerHost

        Friend Sub New(ByVal endPoint As Scs.Communication.EndPoints.Tcp.ScsTcpEndPoint, ByVal clientObject As Object)
            oEndPoint = endPoint
            oClient = clientObject
        End Sub

        Public Sub Connect()
            Dim address As Net.IPAddress = Nothing
            If Not (oEndPoint.IpAddress = "localhost" OrElse Net.IPAddress.TryParse(oEndPoint.IpAddress, address) AndAlso Net.IPAddress.IsLoopback(address)) Then
                Throw New Net.Sockets.SocketException(10061)
            End If
            oHost = HomeSeerHost.Attach(oClient)
        End Sub

        Public ReadOnly Property ServiceProxy As T
            Get
                Return TryCast(oHost, T)
            End Get
        End Property

        Public ReadOnly Property CommunicationState As Scs.Communication.CommunicationStates
            Get
                If oHost Is Nothing OrElse oHost.Stopped Then Return Scs.Communication.CommunicationStates.Disconnected
                Return Scs.Communication.CommunicationStates.Connected
            End Get
        End Property
    End Class
End Namespace
