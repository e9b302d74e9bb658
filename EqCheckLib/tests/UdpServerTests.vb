Imports System.Net
Imports System.Net.Sockets
Imports Xunit

Public Class UdpServerTests

    <Fact>
    Public Async Function ReceivesADatagramAndSendsOneBack() As Task
        ' Binding the probe to port 0 lets the system pick a free port.
        Dim port = FreeUdpPort()
        ' RunContinuationsAsynchronously stops the awaiting test from running inline on the thread
        ' that calls TrySetResult.
        Dim received As New TaskCompletionSource(Of (Text As String, From As IPEndPoint))(TaskCreationOptions.RunContinuationsAsynchronously)
        Dim server As New UdpServer(port, 4)
        AddHandler server.OnRecvMsg, Sub(sender, e)
                                         ' The buffer can be larger than the datagram, so only
                                         ' BytesTransferred bytes are read.
                                         Dim data = e.Buffer.Take(e.BytesTransferred).ToArray()
                                         received.TrySetResult((server.getASCIIString(data), CType(e.RemoteEndPoint, IPEndPoint)))
                                     End Sub
        server.Start()

        Using client As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Await client.SendAsync(Text.Encoding.ASCII.GetBytes("PING"), New IPEndPoint(IPAddress.Loopback, port))
            ' Each wait is capped at five seconds, so a lost datagram fails the test instead of
            ' hanging it.
            Dim got = Await received.Task.WaitAsync(TimeSpan.FromSeconds(5))
            Assert.Equal("PING", got.Text)
            Assert.Equal(CType(client.Client.LocalEndPoint, IPEndPoint).Port, got.From.Port)

            ' The reply goes back to the endpoint the datagram came from.
            server.Send(Text.Encoding.ASCII.GetBytes("PONG"), got.From)
            Dim reply = Await client.ReceiveAsync().WaitAsync(TimeSpan.FromSeconds(5))
            Assert.Equal("PONG", Text.Encoding.ASCII.GetString(reply.Buffer))
        End Using

        ' Disposing ends the pending receive, which must not start another on the closed socket.
        server.Dispose()
        ' The pause gives the receive side time to react to the closed socket before the test
        ' ends.
        Await Task.Delay(500)
    End Function

    <Fact>
    Public Sub IsCRC16TellsAGoodFrameFromADamagedOne()
        Dim server As New UdpServer(FreeUdpPort(), 1)
        ' A Modbus request, read 10 holding registers from 0, with its CRC (low byte first).
        Dim frame As Byte() = {&H1, &H3, &H0, &H0, &H0, &HA, &HC5, &HCD}
        Assert.True(server.IsCRC16(frame))

        frame(5) = &HB
        ' Changing one data byte makes the check fail.
        Assert.False(server.IsCRC16(frame))
    End Sub

    Private Shared Function FreeUdpPort() As Integer
        Using probe As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            ' The probe closes when the function returns, which frees the port for UdpServer to
            ' bind.
            Return CType(probe.Client.LocalEndPoint, IPEndPoint).Port
        End Using
    End Function

End Class
