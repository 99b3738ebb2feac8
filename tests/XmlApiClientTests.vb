Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports XmlApiCommon
Imports Xunit

Public Class XmlApiClientTests
    ' A peer on a loopback port that writes messages serialized as the call server writes them,
    ' in the pieces a test chooses, to an XmlApiClient connected as DSApi connects it.
    <Fact>
    Public Sub EventsReachTheClientWholeHoweverTheyAreCut()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim client As New XmlApiClient(CType(listener.LocalEndpoint, IPEndPoint).Port)
        Dim received As New BlockingCollection(Of Object)
        AddHandler client.DeliveredEvent, Sub(m) received.Add(m)
        AddHandler client.HeldEvent, Sub(m) received.Add(m)
        AddHandler client.AnswerCallResponse, Sub(m) received.Add(m)
        AddHandler client.MonitorStatus, Sub(m) received.Add(m)
        Dim peer As NetworkStream = listener.AcceptTcpClient().GetStream()
        Try
            Assert.True(client.Connected)
            Dim delivered As New DeliveredEvent
            delivered.connection.callID = "7"
            delivered.callingDevice.deviceIdentifier = "555"
            delivered.cause = CAUSE.recall
            Dim held As New HeldEvent
            held.heldConnection.callID = "8"
            Dim status As New MonitorStatus
            status.monitorObject.deviceObject = "200"

            Dim whole As Byte() = CallServer.Server.Serialize(delivered)
            peer.Write(whole, 0, whole.Length)
            Dim d As DeliveredEvent = CType(Take(received), DeliveredEvent)
            Assert.Equal("7", d.connection.callID)
            Assert.Equal("555", d.callingDevice.deviceIdentifier)
            Assert.Equal(CAUSE.recall, d.cause)

            ' One message in two receives.
            Dim split As Byte() = CallServer.Server.Serialize(held)
            peer.Write(split, 0, 60)
            peer.Flush()
            Threading.Thread.Sleep(300)
            Assert.Equal(0, received.Count)
            peer.Write(split, 60, split.Length - 60)
            Assert.Equal("8", CType(Take(received), HeldEvent).heldConnection.callID)

            ' A line break before a message that comes in two receives.
            Dim broken As New List(Of Byte)({13, 10})
            broken.AddRange(split)
            peer.Write(broken.ToArray, 0, 62)
            Threading.Thread.Sleep(300)
            peer.Write(split, 60, split.Length - 60)
            Assert.Equal("8", CType(Take(received), HeldEvent).heldConnection.callID)

            ' Two messages, the first an empty root element, in one receive.
            Dim both As New List(Of Byte)(CallServer.Server.Serialize(New AnswerCallResponse))
            both.AddRange(CallServer.Server.Serialize(status))
            peer.Write(both.ToArray, 0, both.Count)
            Assert.IsType(Of AnswerCallResponse)(Take(received))
            Assert.Equal("200", CType(Take(received), MonitorStatus).monitorObject.deviceObject)
        Finally
            ' This runs even when an assert fails, so the client's connection, the peer socket and
            ' the port are always released.
            client.Shutdown()
            peer.Close()
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ShutdownAfterAFailedConnectIsReported()
        ' Nothing listens on this freed port, so the client never connects. Shutdown must still
        ' raise ShutdownEvent within 5000 ms.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim client As New XmlApiClient(port)
        Dim shut As New Threading.ManualResetEventSlim
        AddHandler client.ShutdownEvent, Sub() shut.Set()
        Assert.False(client.Connected)
        client.Shutdown()
        Assert.True(shut.Wait(5000), "no ShutdownEvent came")
    End Sub

    ''' <summary>
    ''' Waits up to 5000 ms for the next message any handler added, and fails the test if none
    ''' arrives.
    ''' </summary>
    Private Shared Function Take(ByVal received As BlockingCollection(Of Object)) As Object
        Dim o As Object = Nothing
        Assert.True(received.TryTake(o, 5000), "no message reached the client")
        Return o
    End Function
End Class
