' The start: joins the one plug-in object to HomeSeer (server=ADDRESS, default 127.0.0.1; instance=NAME) and runs
' until HomeSeer drops the connection or the plug-in shuts down.
Module Main
    Public plugin As New HSPI

    Sub Main(ByVal args() As String)
        ' Splitting at the first "=" only keeps any later "=" in the value, so "server=a=b" gives
        ' the server "a=b". An argument with no "=" is skipped, and keys match in any case.
        Dim sServer As String = "127.0.0.1"
        For Each sArg As String In args
            Dim aArg() As String = sArg.Split(New Char() {"="c}, 2)
            If aArg.Length < 2 Then Continue For
            Select Case LCase(aArg(0))
                Case "server"
                    sServer = aArg(1)
                Case "instance"
                    plugin.OurInstanceFriendlyName = aArg(1)
            End Select
        Next
        ' Both clients are handed the plug-in object, so HomeSeer can call back into it. Both use
        ' port 10400.
        Dim client As ScsServiceClient(Of HomeSeerAPI.IHSApplication) = ScsServiceClientBuilder.CreateClient(Of HomeSeerAPI.IHSApplication)(New ScsTcpEndPoint(sServer, 10400), plugin)
        Dim clientCallback As ScsServiceClient(Of HomeSeerAPI.IAppCallbackAPI) = ScsServiceClientBuilder.CreateClient(Of HomeSeerAPI.IAppCallbackAPI)(New ScsTcpEndPoint(sServer, 10400), plugin)
        Try
            client.Connect()
            clientCallback.Connect()
            ' The proxies go into Util only after both connections succeed, because hs.Connect on
            ' the next line already goes through Util.hs.
            Util.hs = client.ServiceProxy
            Util.callback = clientCallback.ServiceProxy
            Util.hs.Connect(plugin.Name, plugin.OurInstanceFriendlyName)
        Catch ex As Exception
            Console.WriteLine("Cannot connect to HomeSeer at " & sServer & ": " & ex.Message)
            Return
        End Try
        ' Polls every 50 ms until either the connection is lost or HSPI.bShutDown is set. Both
        ' conditions are evaluated on each pass.
        Do While client.CommunicationState = CommunicationStates.Connected And Not HSPI.bShutDown
            Threading.Thread.Sleep(50)
        Loop
    End Sub
End Module
