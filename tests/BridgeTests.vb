''' <summary>
''' Each test joins a SeedTcpServer and a SeedTcpClient as a program does, through their events
''' and members, and reads what each side received from Events in order.
''' </summary>
Public Class BridgeTests
    Implements IDisposable

    WithEvents Server As New SeedTcpServer
    WithEvents Client As New SeedTcpClient
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own server with 4 slots and
    ''' its own port.
    ''' </summary>
    ReadOnly Port As Integer = Server.Init(4)
    ''' <summary>
    ''' Handlers on both sides add strings here from their own threads, and the tests take them in
    ''' arrival order.
    ''' </summary>
    ReadOnly Events As New BlockingCollection(Of String)
    ' When set, the side's command handler answers with it.
    Dim ServerAnswer() As Byte
    Dim ClientAnswer() As Byte
    ' When set, the server's command handler asks the client and records the answer.
    Dim ServerAsks As Boolean

    ''' <summary>
    ''' xUnit calls this after each test. Disconnect passes no notification flag, so only the server
    ''' can report the drop.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Client.Disconnect()
        Server.Close()
    End Sub

    ''' <summary>
    ''' Returns Nothing when nothing arrives within msTimeout, so Assert.Null(NextEvent(500)) checks
    ''' that no further event happened.
    ''' </summary>
    Function NextEvent(Optional ByVal msTimeout As Integer = 5000) As String
        Dim e As String = Nothing
        Events.TryTake(e, msTimeout)
        Return e
    End Function

    ''' <summary>
    ''' Takes the server's connect event before returning, so the next NextEvent in a test sees only
    ''' what follows the connection.
    ''' </summary>
    Function ConnectSlot1() As Integer
        Dim result As Integer = Client.Connect(Port, 1, 2000)
        Assert.Equal("connected 1", NextEvent())
        Return result
    End Function

    Sub Server_ClientConnected(ByVal ConnId As Integer) Handles Server.ClientConnected
        Events.Add("connected " & ConnId)
    End Sub

    Sub Server_ClientDisconnected(ByVal ConnId As Integer) Handles Server.ClientDisconnected
        Events.Add("disconnected " & ConnId)
    End Sub

    Sub Server_ClientCommandReceived(ByVal ConnId As Integer, ByVal CmdCounter As Double, ByRef Data() As Byte) Handles Server.ClientCommandReceived
        Events.Add("server got " & CmdCounter & ": " & String.Join(",", Data))
        If ServerAnswer IsNot Nothing Then Server.WriteCommandResponse(ConnId, ServerAnswer)
        ' The handler blocks here until the client answers; J7 relies on this nested ask.
        If ServerAsks Then
            Dim res(0 To 2) As Byte
            Server.WriteCommand(ConnId, New Byte() {1})
            Events.Add("server asked " & Server.ReadCommandResponse(ConnId, res) & ": " & String.Join(",", res))
        End If
    End Sub

    Sub Client_ServerDisconnected() Handles Client.ServerDisconnected
        Events.Add("server disconnected")
    End Sub

    Sub Client_ServerCommandReceived(ByVal CmdCounter As Double, ByRef Data() As Byte) Handles Client.ServerCommandReceived
        Events.Add("client got " & CmdCounter & ": " & String.Join(",", Data))
        If ClientAnswer IsNot Nothing Then Client.WriteCommandResponse(ClientAnswer)
    End Sub

    <Fact>
    Public Sub J2_ConnectTakesTheSlot()
        ' A client that resets its connection during the handshake leaves the server accepting.
        ' The server reads the dropped client's byte after its reset, while it waits on another.
        Dim waiting As New TcpClient, dropped As New TcpClient
        waiting.Connect(IPAddress.Loopback, Port)
        dropped.Connect(IPAddress.Loopback, Port)
        ' A zero-second linger makes Close reset the connection instead of ending it normally.
        dropped.LingerState = New LingerOption(True, 0)
        dropped.GetStream.Write({0}, 0, 1)
        dropped.Close()
        ' The test expects the server, reading this byte after the reset, to still accept slot 1
        ' below.
        waiting.GetStream.Write({9}, 0, 1)
        Assert.Equal(0, ConnectSlot1())
    End Sub

    <Fact>
    Public Sub J2_ConnectFailsOnARefusedSlotOrWithoutEcho()
        ' The server closes without echoing slot 4, so the handshake Read returns 0 instead of 1,
        ' the check throws TimeoutException, and Connect returns 1.
        Assert.NotEqual(0, Client.Connect(Port, 4, 2000))
        Dim silent As New TcpListener(IPAddress.Loopback, 0)
        silent.Start()
        Try
            ' This listener accepts but never echoes, so handshake.Wait(300) expires and Connect
            ' closes its TcpClient and returns 1.
            Assert.NotEqual(0, Client.Connect(CType(silent.LocalEndpoint, IPEndPoint).Port, 1, 300))
        Finally
            silent.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub J3_ClientCommandsArriveCounted()
        ConnectSlot1()
        Assert.Equal(0, Client.WriteCommand(New Byte() {1, 2}))
        Assert.Equal(0, Client.WriteCommand(New Byte() {3}))
        ' Commands are counted per connection from 1, so the second arrives as 2.
        Assert.Equal("server got 1: 1,2", NextEvent())
        Assert.Equal("server got 2: 3", NextEvent())
    End Sub

    <Fact>
    Public Sub J4_ServerCommandArrivesAndAFreeSlotFails()
        ConnectSlot1()
        Assert.Equal(0, Server.WriteCommand(1, New Byte() {4, 5}))
        Assert.Equal("client got 1: 4,5", NextEvent())
        ' No client holds slot 2, so WriteCommand returns 1.
        Assert.Equal(1, Server.WriteCommand(2, New Byte() {4, 5}))
    End Sub

    <Fact>
    Public Sub J5_ServerReadsTheClientsResponse()
        ConnectSlot1()
        ClientAnswer = New Byte() {7, 8, 9}
        Dim res(0 To 2) As Byte
        Server.WriteCommand(1, New Byte() {1})
        Assert.Equal(0, Server.ReadCommandResponse(1, res))
        Assert.Equal(New Byte() {7, 8, 9}, res)
        Dim shortRes(0 To 1) As Byte
        Server.WriteCommand(1, New Byte() {2})
        ' The response has 3 bytes but shortRes holds 2, so the read returns 1 and drops the
        ' response.
        Assert.Equal(1, Server.ReadCommandResponse(1, shortRes))
    End Sub

    <Fact>
    Public Sub J6_ClientReadsTheServersResponse()
        ConnectSlot1()
        ServerAnswer = New Byte() {7, 8, 9}
        Dim res(0 To 2) As Byte
        Client.WriteCommand(New Byte() {1})
        Assert.Equal(0, Client.ReadCommandResponse(res))
        Assert.Equal(New Byte() {7, 8, 9}, res)
        Dim shortRes(0 To 1) As Byte
        Client.WriteCommand(New Byte() {2})
        Assert.Equal(1, Client.ReadCommandResponse(shortRes))
    End Sub

    <Fact>
    Public Sub J5_J6_ReadOnADroppedConnectionReturns2()
        ConnectSlot1()
        Dim res(0 To 2) As Byte
        ' Disconnect runs on another thread after 200 ms while the server's read is blocked, and
        ' that read must return 2.
        Task.Delay(200).ContinueWith(Sub(t) Client.Disconnect())
        Assert.Equal(2, Server.ReadCommandResponse(1, res))
        Assert.Equal("disconnected 1", NextEvent())
        ConnectSlot1()
        ' Close makes the client's reader thread end the connection and raise ServerDisconnected,
        ' and the blocked read returns 2.
        Task.Delay(200).ContinueWith(Sub(t) Server.Close())
        Assert.Equal(2, Client.ReadCommandResponse(res))
        Assert.Equal("server disconnected", NextEvent())
    End Sub

    <Fact>
    Public Sub J7_HandlerAsksTheClientAndTheCommandIsDeliveredOnce()
        ConnectSlot1()
        ServerAsks = True
        ClientAnswer = New Byte() {7, 8, 9}
        Client.WriteCommand(New Byte() {5, 6})
        Assert.Equal("server got 1: 5,6", NextEvent())
        ' The client handler runs while the server handler waits in ReadCommandResponse, and it
        ' answers with ClientAnswer.
        Assert.Equal("client got 1: 1", NextEvent())
        Assert.Equal("server asked 0: 7,8,9", NextEvent())
        Assert.Null(NextEvent(500))
        ' A command arriving while the handler waits is delivered once, and its own handler can ask.
        ClientAnswer = Nothing
        ' With ClientAnswer cleared, this ask goes unanswered and the server handler stays
        ' blocked.
        Client.WriteCommand(New Byte() {5, 6})
        Assert.Equal("server got 2: 5,6", NextEvent())
        Assert.Equal("client got 2: 1", NextEvent())
        ' It arrives while handler 2 waits. The test expects it to be delivered exactly once, and
        ' its own handler then asks too.
        Client.WriteCommand(New Byte() {3})
        Assert.Equal("server got 3: 3", NextEvent())
        Assert.Equal("client got 3: 1", NextEvent())
        ' Two responses are sent, one for each pending ask, and both asks are expected to return
        ' 0.
        Client.WriteCommandResponse(New Byte() {7, 8, 9})
        Client.WriteCommandResponse(New Byte() {7, 8, 9})
        Assert.Equal("server asked 0: 7,8,9", NextEvent())
        Assert.Equal("server asked 0: 7,8,9", NextEvent())
        Assert.Null(NextEvent(500))
    End Sub

    <Fact>
    Public Sub J8_DisconnectFreesTheSlotAndServerCloseNotifiesTheClient()
        ConnectSlot1()
        Assert.Equal(0, Client.Disconnect())
        Assert.Equal("disconnected 1", NextEvent())
        ' Slot 1 was freed by the disconnect, so writing to it returns 1.
        Assert.Equal(1, Server.WriteCommand(1, New Byte() {1}))
        Assert.Equal(0, ConnectSlot1())
        Assert.Equal(0, Server.Close())
        Assert.Equal("server disconnected", NextEvent())
    End Sub

    <Fact>
    Public Sub ManyClientsTakingOverTheSameSlotInARowLeaveItWorking()
        Dim clients As New List(Of SeedTcpClient)
        For i As Integer = 1 To 50
            clients.Add(New SeedTcpClient)
            Assert.Equal(0, clients.Last.Connect(Port, 1, 2000))
            If i > 1 Then Assert.Equal("disconnected 1", NextEvent())
            Assert.Equal("connected 1", NextEvent())
        Next
        clients.Last.WriteCommand(New Byte() {9})
        ' The counter is per connection, so the last client's first command is 1.
        Assert.Equal("server got 1: 9", NextEvent())
        clients.ForEach(Sub(c) c.Disconnect())
    End Sub

    <Fact>
    Public Sub PayloadsOver65535BytesPassWholeBothWays()
        ConnectSlot1()
        ' At 70000 bytes, the header's length bytes are 1, 17 and 112 (65536 + 17×256 + 112), so
        ' the high byte is used. The values i Mod 251 would expose any misordered chunk.
        Dim payload(0 To 69999) As Byte
        For i As Integer = 0 To payload.Length - 1
            payload(i) = CType(i Mod 251, Byte)
        Next
        Client.WriteCommand(payload)
        Assert.Equal("server got 1: " & String.Join(",", payload), NextEvent())
        Server.WriteCommand(1, payload)
        Assert.Equal("client got 1: " & String.Join(",", payload), NextEvent())
    End Sub

End Class
