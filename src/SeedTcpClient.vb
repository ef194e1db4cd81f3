'=========== BEGIN OF SeedTcpClient ===========
''' <summary>
''' The client side of the bridge: one connection to a slot of a SeedTcpServer. ComSourceInterfaces
''' and ClassInterfaceType.None work as on SeedTcpServer, with SeedTcpClientEvents and _SeedTcpClient.
''' </summary>
<System.Runtime.InteropServices.ComSourceInterfaces(GetType(SeedTcpClientEvents)), _
 System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class SeedTcpClient
    Implements _SeedTcpClient

    ''' <summary>
    ''' Nothing while not connected; DisconnectServer resets it to Nothing.
    ''' </summary>
    Private cStatus As SeedClientStatus = Nothing

    ''' <summary>
    ''' These event names and signatures must match SeedTcpClientEvents for COM sinks to receive
    ''' them.
    ''' </summary>
    Public Event ServerDisconnected()
    Public Event ServerCommandReceived(ByVal CmdCounter As Double, ByRef Data() As Byte)

    ''' <summary>
    ''' Returns 0 once the server has echoed the slot byte, or 1 when the connection, the echo or
    ''' msTimeout fails. A connection still open is ended first.
    ''' </summary>
    Public Function Connect(ByVal TcpPort As Integer, ByVal ConnId As Integer, ByVal msTimeout As Integer) As Integer _
        Implements _SeedTcpClient.Connect
        Dim tClient As New TcpClient
        Dim cntBId(0 To 0) As Byte

        Disconnect()
        Try
            ' Handshake, as in the server's Listen: the slot byte goes out and its echo accepts the
            ' connection. The server closes without an echo for a slot it does not have.
            cntBId(0) = CType(ConnId, Byte)
            Dim handshake As Task(Of Integer) = Task.Run(Function()
                                                             tClient.Connect(IPAddress.Parse("127.0.0.1"), TcpPort)
                                                             ' Disabling Nagle sends small frames at once.
                                                             tClient.NoDelay = True
                                                             tClient.GetStream.Write(cntBId, 0, 1)
                                                             Return tClient.GetStream.Read(cntBId, 0, 1)
                                                         End Function)
            If Not handshake.Wait(msTimeout) OrElse handshake.Result <> 1 OrElse cntBId(0) <> ConnId Then
                Throw New TimeoutException
            End If

        Catch ex As Exception
            ' Closing also ends a handshake still waiting after the timeout.
            tClient.Close()
            Return 1
        End Try

        cStatus = New SeedClientStatus
        cStatus.TcpClient = tClient
        cStatus.Stream = tClient.GetStream
        cStatus.Thread = New Thread(AddressOf StreamBackgroundRead)
        cStatus.Thread.IsBackground = True
        cStatus.Thread.Start()
        Return 0
    End Function

    ''' <summary>
    ''' Ends the connection without raising ServerDisconnected, as the server's Close does not
    ''' notify.
    ''' </summary>
    Public Function Disconnect() As Integer Implements _SeedTcpClient.Disconnect
        Return DisconnectServer(False, True)
    End Function

    Public Function WriteCommand(ByRef cmdBuf() As Byte) As Integer _
        Implements _SeedTcpClient.WriteCommand
        Return WriteMessage(0, cmdBuf)
    End Function

    Public Function WriteCommandResponse(ByRef resBuf() As Byte) As Integer _
        Implements _SeedTcpClient.WriteCommandResponse
        Return WriteMessage(1, resBuf)
    End Function

    ''' <summary>
    ''' Blocks until a response arrives, with the server's codes: 0 when copied, 1 on a length
    ''' mismatch (the response is then discarded), and 2 when the connection fails.
    ''' </summary>
    Public Function ReadCommandResponse(ByRef resBuf() As Byte) As Integer _
        Implements _SeedTcpClient.ReadCommandResponse
        Dim cntHBuf(0 To 3) As Byte
        Dim cntDBuf(0 To 0) As Byte
        Dim cCode As Byte

        Try
            While True
                ' ResStatus 1 means StreamBackgroundRead parked a response in ResBuf.
                If cStatus.ResStatus = 1 Then
                    cStatus.ResStatus = 0
                    If resBuf.Length <> cStatus.ResBuf.Length Then Return 1
                    Buffer.BlockCopy(cStatus.ResBuf, 0, resBuf, 0, resBuf.Length)
                    Return 0
                ElseIf cStatus.CmdStatus = 1 Then
                    ' A command read directly below is delivered before waiting further.
                    cStatus.CmdStatus = 0
                    RaiseEvent ServerCommandReceived(cStatus.CmdCounter, cStatus.CmdBuf)
                ElseIf cStatus.IsBgReadRunning = False Then
                    ' Inside a command handler the reader thread waits, so this call reads itself.
                    cCode = SeedTcpServer.ReadMessage(cStatus.Stream, cntHBuf, cntDBuf)
                    If cCode = 0 Then
                        cStatus.CmdCounter += 1
                        cStatus.CmdBuf = cntDBuf
                        cStatus.CmdStatus = 1
                    ElseIf cCode = 1 Then
                        If resBuf.Length <> cntDBuf.Length Then Return 1
                        Buffer.BlockCopy(cntDBuf, 0, resBuf, 0, resBuf.Length)
                        Return 0
                    Else
                        Exit While
                    End If
                Else
                    Thread.Sleep(0)
                End If
            End While

        Catch ex As Exception
        End Try
        DisconnectServer(True, False)
        Return 2
    End Function

    ''' <summary>
    ''' Writes one frame as the server does: type byte cCode, then the length big-endian in 3
    ''' bytes, then the payload. A failed write ends the connection and returns 1.
    ''' </summary>
    Private Function WriteMessage(ByVal cCode As Byte, ByVal buf() As Byte) As Integer
        Try
            Dim cntHBuf() As Byte = {cCode, CType(buf.Length \ 65536, Byte), CType((buf.Length \ 256) Mod 256, Byte), CType(buf.Length Mod 256, Byte)}
            cStatus.Stream.Write(cntHBuf, 0, 4)
            cStatus.Stream.Write(buf, 0, buf.Length)

        Catch ex As Exception
            DisconnectServer(True, True)
            Return 1
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Reads frames until the stream ends or a read fails, then ends the connection.
    ''' </summary>
    Private Sub StreamBackgroundRead()
        Dim cntHBuf(0 To 3) As Byte
        Dim cntDBuf(0 To 0) As Byte
        Dim cCode As Byte

        Try
            While True
                cCode = SeedTcpServer.ReadMessage(cStatus.Stream, cntHBuf, cntDBuf)
                If cCode = 0 Then
                    cStatus.CmdCounter += 1
                    ' While the handler runs, a ReadCommandResponse it calls reads the stream itself.
                    cStatus.IsBgReadRunning = False
                    RaiseEvent ServerCommandReceived(cStatus.CmdCounter, cntDBuf)
                    cStatus.IsBgReadRunning = True
                ElseIf cCode = 1 Then
                    ' ReadMessage allocates a new dBuf for every frame, so no copy is needed.
                    cStatus.ResBuf = cntDBuf
                    cStatus.ResStatus = 1
                Else
                    Exit While
                End If
            End While

        Catch ex As Exception
        End Try
        ' There is no join here, since this runs on the thread that would be joined.
        DisconnectServer(True, False)
    End Sub

    ''' <summary>
    ''' IsClosing and the Nothing check make repeated calls harmless. Closing the stream makes the
    ''' reader thread's blocked Read fail so that thread ends; it is joined unless this runs on it.
    ''' </summary>
    Private Function DisconnectServer(ByVal IsNotifyNeeded As Boolean, ByVal IsThreadJoinNeeded As Boolean) As Integer
        If Not IsNothing(cStatus) Then
            If cStatus.IsClosing = False Then
                cStatus.IsClosing = True
                cStatus.Stream.Close()
                cStatus.TcpClient.Close()
                If IsThreadJoinNeeded AndAlso cStatus.Thread IsNot Thread.CurrentThread Then
                    cStatus.Thread.Join()
                End If
                cStatus = Nothing

                If IsNotifyNeeded = True Then
                    RaiseEvent ServerDisconnected()
                End If
            End If
        End If
        Return 0
    End Function

End Class
'=========== END OF SeedTcpClient ===========
