''' <summary>
''' Connects a SeedTcpClient to a SeedTcpServer on loopback, runs each exchange once and prints
''' what each side receives. Each side answers a command with its bytes reversed.
''' </summary>
Module Program
    WithEvents Server As New SeedTcpServer
    WithEvents Client As New SeedTcpClient
    ReadOnly Disconnected As New SemaphoreSlim(0)

    Sub Main()
        Dim port As Integer = Server.Init(2)
        Console.WriteLine("server: Init = port " & port)
        Console.WriteLine("client: Connect to slot 1 = " & Client.Connect(port, 1, 2000))

        ' The client sends a command and reads the server's response.
        Dim clientRes(0 To 2) As Byte
        Client.WriteCommand(New Byte() {1, 2, 3})
        Console.WriteLine("client: ReadCommandResponse = " & Client.ReadCommandResponse(clientRes) & ", response " & String.Join(",", clientRes))

        ' The server sends a command and reads the client's response.
        Dim serverRes(0 To 1) As Byte
        Server.WriteCommand(1, New Byte() {4, 5})
        Console.WriteLine("server: ReadCommandResponse = " & Server.ReadCommandResponse(1, serverRes) & ", response " & String.Join(",", serverRes))

        ' The client disconnects; then it connects again and the server closes.
        Console.WriteLine("client: Disconnect = " & Client.Disconnect())
        Disconnected.Wait(2000)
        Console.WriteLine("client: Connect to slot 1 = " & Client.Connect(port, 1, 2000))
        Console.WriteLine("server: Close = " & Server.Close())
        Disconnected.Wait(2000)
    End Sub

    Sub Server_ClientConnected(ByVal ConnId As Integer) Handles Server.ClientConnected
        Console.WriteLine("server: ClientConnected, slot " & ConnId)
    End Sub

    Sub Server_ClientDisconnected(ByVal ConnId As Integer) Handles Server.ClientDisconnected
        Console.WriteLine("server: ClientDisconnected, slot " & ConnId)
        Disconnected.Release()
    End Sub

    Sub Server_ClientCommandReceived(ByVal ConnId As Integer, ByVal CmdCounter As Double, ByRef Data() As Byte) Handles Server.ClientCommandReceived
        Console.WriteLine("server: ClientCommandReceived, slot " & ConnId & ", command " & CmdCounter & ": " & String.Join(",", Data))
        Server.WriteCommandResponse(ConnId, Data.Reverse().ToArray())
    End Sub

    Sub Client_ServerDisconnected() Handles Client.ServerDisconnected
        Console.WriteLine("client: ServerDisconnected")
        Disconnected.Release()
    End Sub

    Sub Client_ServerCommandReceived(ByVal CmdCounter As Double, ByRef Data() As Byte) Handles Client.ServerCommandReceived
        Console.WriteLine("client: ServerCommandReceived, command " & CmdCounter & ": " & String.Join(",", Data))
        Client.WriteCommandResponse(Data.Reverse().ToArray())
    End Sub
End Module
