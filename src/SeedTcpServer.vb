Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Runtime.InteropServices

'=========== BEGIN OF SeedTcpServer ===========
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface SeedTcpClientEvents
    ''' <summary>
    ''' The DispIds fix the member numbers that late-bound COM clients bind to, so they must stay
    ''' stable.
    ''' </summary>
    <DispId(301)> _
    Sub ServerDisconnected()
    <DispId(302)> _
    Sub ServerCommandReceived(ByVal CmdCounter As Double, ByRef Data() As Byte)
End Interface

<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface SeedTcpServerEvents
    <DispId(101)> _
    Sub ClientConnected(ByVal ConnId As Integer)
    <DispId(102)> _
    Sub ClientDisconnected(ByVal ConnId As Integer)
    <DispId(103)> _
    Sub ClientCommandReceived(ByVal ConnId As Integer, ByVal CmdCounter As Double, ByRef Data() As Byte)
End Interface

<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _SeedTcpClient
    <DispId(201)> _
    Function Connect(ByVal TcpPort As Integer, ByVal ConnId As Integer, ByVal msTimeout As Integer) As Integer
    <DispId(202)> _
    Function Disconnect() As Integer
    <DispId(203)> _
    Function WriteCommand(ByRef cmdBuf() As Byte) As Integer
    <DispId(204)> _
    Function WriteCommandResponse(ByRef resBuf() As Byte) As Integer
    <DispId(205)> _
    Function ReadCommandResponse(ByRef resBuf() As Byte) As Integer
End Interface

<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _SeedTcpServer
    <DispId(1)> _
    Function Init(ByVal MaxNrConnections As Integer) As Integer
    <DispId(2)> _
    Function Close() As Integer
    <DispId(3)> _
    Function WriteCommand(ByVal ConnId As Integer, ByRef cmdBuf() As Byte) As Integer
    <DispId(4)> _
    Function WriteCommandResponse(ByVal ConnId As Integer, ByRef resBuf() As Byte) As Integer
    <DispId(5)> _
    Function ReadCommandResponse(ByVal ConnId As Integer, ByRef resBuf() As Byte) As Integer
End Interface

''' <summary>
''' ComSourceInterfaces exposes the events below to COM sinks by matching names against
''' SeedTcpServerEvents. ClassInterfaceType.None means COM sees only _SeedTcpServer.
''' </summary>
<System.Runtime.InteropServices.ComSourceInterfaces(GetType(SeedTcpServerEvents)), _
 System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class SeedTcpServer
    Implements _SeedTcpServer

    Private Server As TcpListener = Nothing
    Private ServerThread As Thread = Nothing
    ''' <summary>
    ''' Indexed by slot id. A Nothing entry is a free slot, and DisconnectClient resets an entry to
    ''' Nothing.
    ''' </summary>
    Private cStatus As SeedClientStatus()

    ''' <summary>
    ''' These event names and signatures must match SeedTcpServerEvents for COM sinks to receive
    ''' them.
    ''' </summary>
    Public Event ClientConnected(ByVal ConnId As Integer)
    Public Event ClientDisconnected(ByVal ConnId As Integer)
    Public Event ClientCommandReceived(ByVal ConnId As Integer, ByVal CmdCounter As Double, ByRef Data() As Byte)

    ''' <summary>
    ''' Returns the bound port, which clients need in order to connect, or 0 on failure, since a
    ''' bound port is never 0. Slot ids run from 0 to MaxNrConnections-1, but the handshake sends
    ''' the id as one byte, so only slots below 256 are reachable.
    ''' </summary>
    Public Function Init(ByVal MaxNrConnections As Integer) As Integer _
        Implements _SeedTcpServer.Init

        Try
            ' Port 0 asks the operating system to pick a free port.
            Server = New TcpListener(IPAddress.Parse("127.0.0.1"), 0)
            Server.Start()

            ReDim cStatus(0 To MaxNrConnections - 1)
            For i As Integer = 0 To MaxNrConnections - 1
                cStatus(i) = Nothing
            Next

            ServerThread = New Thread(AddressOf Listen)
            ' A background thread does not keep the process alive on exit.
            ServerThread.IsBackground = True
            ServerThread.Start()

        Catch ex As Exception
            Close()
            Return 0
        End Try
        ' Reads back the port the operating system assigned.
        Return CType(Server.LocalEndpoint, IPEndPoint).Port
    End Function

    Public Function Close() As Integer Implements _SeedTcpServer.Close
        If Not IsNothing(Server) Then
            'Disconnect clients
            For i As Integer = 0 To cStatus.Length - 1
                DisconnectClient(i, False, True)
            Next

            ' Stopping the listener makes the blocked AcceptTcpClient in Listen throw, which ends
            ' that loop. That is why Stop must come before the Join below, or Join would never
            ' return.
            Server.Stop()

            If Not IsNothing(ServerThread) Then
                ServerThread.Join()
                ServerThread = Nothing
            End If
            Server = Nothing
        End If
        Return 0
    End Function

    Public Function WriteCommand(ByVal ConnId As Integer, ByRef cmdBuf() As Byte) As Integer _
        Implements _SeedTcpServer.WriteCommand
        Dim cntHBuf(0 To 3) As Byte
        Dim dataLen As Integer
        dataLen = cmdBuf.Length

        Try
            ' Header byte 0 = 0 marks a command, and bytes 1-3 hold the length big-endian. For
            ' 70000 bytes: 70000\65536=1, (70000-65536)\256=17, 4464-4352=112, giving header
            ' 0,1,17,112. A length of 16777216 or more overflows the Byte conversion and fails
            ' like a write error.
            cntHBuf(0) = 0
            cntHBuf(1) = CType(dataLen \ 65536, Byte)
            cntHBuf(2) = CType((dataLen - (cntHBuf(1) * 65536)) \ 256, Byte)
            cntHBuf(3) = CType(dataLen - (cntHBuf(1) * 65536) - (cntHBuf(2) * 256), Byte)

            ' A free slot throws a NullReferenceException here, which lands in the Catch and
            ' returns 1.
            cStatus(ConnId).Stream.Write(cntHBuf, 0, 4)
            cStatus(ConnId).Stream.Write(cmdBuf, 0, dataLen)

        Catch ex As Exception
            DisconnectClient(ConnId, True, True)
            Return 1
        End Try
        Return 0
    End Function

    Public Function WriteCommandResponse(ByVal ConnId As Integer, ByRef resBuf() As Byte) As Integer _
        Implements _SeedTcpServer.WriteCommandResponse
        Dim cntHBuf(0 To 3) As Byte
        Dim dataLen As Integer
        dataLen = resBuf.Length

        Try
            ' Same framing as WriteCommand, but type byte 1 marks a response.
            cntHBuf(0) = 1
            cntHBuf(1) = CType(dataLen \ 65536, Byte)
            cntHBuf(2) = CType((dataLen - (cntHBuf(1) * 65536)) \ 256, Byte)
            cntHBuf(3) = CType(dataLen - (cntHBuf(1) * 65536) - (cntHBuf(2) * 256), Byte)

            cStatus(ConnId).Stream.Write(cntHBuf, 0, 4)
            cStatus(ConnId).Stream.Write(resBuf, 0, dataLen)

        Catch ex As Exception
            DisconnectClient(ConnId, True, True)
            Return 1
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Blocks until a response arrives for this slot. resBuf must already have exactly the
    ''' response's length. Returns 0 when copied, 1 on a length mismatch (the response is then
    ''' discarded), and 2 when the connection fails.
    ''' </summary>
    Public Function ReadCommandResponse(ByVal ConnId As Integer, ByRef resBuf() As Byte) As Integer _
        Implements _SeedTcpServer.ReadCommandResponse
        Dim cntHBuf(0 To 3) As Byte
        Dim cntDBuf(0 To 0) As Byte
        Dim cCode As Byte

        Try
            While True
                ' ResStatus 1 means StreamBackgroundRead parked a response in ResBuf.
                If cStatus(ConnId).ResStatus = 1 Then
                    If resBuf.Length = cStatus(ConnId).ResBuf.Length Then
                        Buffer.BlockCopy(cStatus(ConnId).ResBuf, 0, resBuf, 0, resBuf.Length)
                        cStatus(ConnId).ResStatus = 0
                        Return 0
                    Else
                        cStatus(ConnId).ResStatus = 0
                        Return 1
                    End If
                ElseIf cStatus(ConnId).CmdStatus = 1 Then
                    ' A pending command, such as one read directly below, is delivered before
                    ' waiting further, so commands arriving ahead of the response are not lost.
                    cStatus(ConnId).CmdStatus = 0
                    RaiseEvent ClientCommandReceived(ConnId, cStatus(ConnId).CmdCounter, cStatus(ConnId).CmdBuf)
                    Thread.Sleep(0)
                ElseIf cStatus(ConnId).IsBgReadRunning = False Then
                    cCode = ReadMessage(cStatus(ConnId).Stream, cntHBuf, cntDBuf)
                    If cCode = 0 Then
                        ' Counted the same way as in StreamBackgroundRead, so numbering stays
                        ' continuous.
                        cStatus(ConnId).CmdCounter += 1
                        ReDim cStatus(ConnId).CmdBuf(0 To cntDBuf.Length - 1)
                        Buffer.BlockCopy(cntDBuf, 0, cStatus(ConnId).CmdBuf, 0, cntDBuf.Length)
                        cStatus(ConnId).CmdStatus = 1
                    ElseIf cCode = 1 Then
                        If resBuf.Length = cntDBuf.Length Then
                            Buffer.BlockCopy(cntDBuf, 0, resBuf, 0, resBuf.Length)
                            Return 0
                        Else
                            Return 1
                        End If
                    Else
                        ' Any code other than 0 or 1, including 255 for a short read, ends the
                        ' connection.
                        DisconnectClient(ConnId, True, False)
                        Return 2
                    End If
                Else
                    ' Sleep(0) only yields the time slice, so the wait is a polling loop.
                    Thread.Sleep(0)
                End If
            End While

        Catch ex As Exception
            DisconnectClient(ConnId, True, False)
            Return 2
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' The accept loop exits only when AcceptTcpClient or an event handler throws, usually after
    ''' Close stops the listener.
    ''' </summary>
    Private Function Listen() As Integer
        Dim cntBId(0 To 0) As Byte

        Try
            While True
                Dim tClient As TcpClient = Server.AcceptTcpClient
                Dim nStream As NetworkStream
                ' Disabling Nagle sends small frames at once.
                tClient.NoDelay = True
                nStream = tClient.GetStream
                ' Handshake: the client sends its slot byte, and the server echoes it to accept. A
                ' missing or out-of-range byte closes the connection without an echo.
                ' A client that drops during the handshake is closed, and the loop accepts on.
                Try
                    If nStream.Read(cntBId, 0, 1) = 1 Then
                        If cntBId(0) < cStatus.Length Then
                            nStream.Write(cntBId, 0, 1)
                            ' A client already in this slot is dropped, with notification, before the
                            ' new one takes it over.
                            If Not IsNothing(cStatus(cntBId(0))) Then
                                If Not IsNothing(cStatus(cntBId(0)).TcpClient) Then
                                    DisconnectClient(cntBId(0), True, True)
                                End If
                            End If

                            cStatus(cntBId(0)) = New SeedClientStatus
                            cStatus(cntBId(0)).TcpClient = tClient
                            cStatus(cntBId(0)).Stream = nStream
                            ' The reader gets its own copy of the id, as the next handshake reuses
                            ' cntBId.
                            Dim connId As Byte = cntBId(0)
                            cStatus(cntBId(0)).Thread = New Thread(Sub() StreamBackgroundRead(connId))
                            cStatus(cntBId(0)).Thread.IsBackground = True
                            cStatus(cntBId(0)).Thread.Start()
                            RaiseEvent ClientConnected(cntBId(0))

                        Else
                            nStream.Close()
                            tClient.Close()
                        End If
                    Else
                        nStream.Close()
                        tClient.Close()
                    End If
                Catch ex As IO.IOException
                    tClient.Close()
                End Try
            End While

        Catch ex As Exception
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Per-slot reader that loops over frames until the stream ends or a read fails, then frees the
    ''' slot.
    ''' </summary>
    Private Function StreamBackgroundRead(ByVal ConnId As Byte) As Integer
        Dim cntHBuf(0 To 3) As Byte
        Dim cntDBuf(0 To 0) As Byte
        Dim cCode As Byte
        cStatus(ConnId).CmdCounter = 0

        Try
            While True
                cCode = ReadMessage(cStatus(ConnId).Stream, cntHBuf, cntDBuf)
                If cCode = 0 Then
                    cStatus(ConnId).CmdCounter += 1
                    ReDim cStatus(ConnId).CmdBuf(0 To cntDBuf.Length - 1)
                    Buffer.BlockCopy(cntDBuf, 0, cStatus(ConnId).CmdBuf, 0, cntDBuf.Length)
                    ' IsBgReadRunning stays False while the handler runs, so a ReadCommandResponse
                    ' call made meanwhile reads the stream itself.
                    cStatus(ConnId).IsBgReadRunning = False
                    ' ReadMessage allocates a new dBuf for every frame, so the array given to the
                    ' handler is never overwritten by later frames.
                    RaiseEvent ClientCommandReceived(ConnId, cStatus(ConnId).CmdCounter, cntDBuf)
                    cStatus(ConnId).IsBgReadRunning = True
                    cStatus(ConnId).CmdStatus = 0
                ElseIf cCode = 1 Then
                    ReDim cStatus(ConnId).ResBuf(0 To cntDBuf.Length - 1)
                    Buffer.BlockCopy(cntDBuf, 0, cStatus(ConnId).ResBuf, 0, cntDBuf.Length)
                    cStatus(ConnId).ResStatus = 1
                Else
                    Exit While
                End If
            End While

        Catch ex As Exception

        End Try
        ' There is no join here, since this runs on the thread that would be joined.
        DisconnectClient(ConnId, True, False)
        Return 0
    End Function

    ''' <summary>
    ''' Returns the header's type byte, or 255 if the header or payload is cut short. A sender using
    ''' type 255 is therefore indistinguishable from a failure.
    ''' </summary>
    Friend Shared Function ReadMessage(ByVal sStream As NetworkStream, ByRef hBuf() As Byte, ByRef dBuf() As Byte) As Byte
        Dim dataLen As Integer
        Dim cCode As Byte

        If ReadFull(sStream, hBuf, 4) <> 4 Then
            Return 255
        End If

        cCode = hBuf(0)
        ' For example, the header 1,0,1,0 gives a 256-byte response. A length of 0 yields an empty
        ' array, and the ReadFull call below then succeeds with 0 bytes.
        dataLen = (hBuf(1) * 65536) + (hBuf(2) * 256) + hBuf(3)
        ReDim dBuf(0 To dataLen - 1)

        If ReadFull(sStream, dBuf, dataLen) <> dataLen Then
            Return 255
        End If

        Return cCode
    End Function

    ''' <summary>
    ''' NetworkStream.Read may return fewer bytes than requested, so this loops until count bytes
    ''' arrive. Read returns 0 once the peer has closed, so a total below count means the stream
    ''' ended.
    ''' </summary>
    Friend Shared Function ReadFull(ByVal sStream As NetworkStream, ByVal buf() As Byte, ByVal count As Integer) As Integer
        Dim total As Integer = 0
        Dim n As Integer
        While total < count
            n = sStream.Read(buf, total, count - total)
            If n <= 0 Then Exit While
            total += n
        End While
        Return total
    End Function

    ''' <summary>
    ''' IsClosing and the Nothing checks make repeated calls harmless. Closing the stream makes the
    ''' reader thread's blocked Read fail so that thread ends; when IsThreadJoinNeeded, it is joined
    ''' before the slot is cleared, unless this runs on it.
    ''' </summary>
    Private Function DisconnectClient(ByVal ConnId As Integer, ByVal IsNotifyNeeded As Boolean, _
        ByVal IsThreadJoinNeeded As Boolean) As Integer

        If Not IsNothing(cStatus(ConnId)) Then
            If cStatus(ConnId).IsClosing = False Then
                cStatus(ConnId).IsClosing = True

                If Not IsNothing(cStatus(ConnId).Stream) Then
                    cStatus(ConnId).Stream.Close()
                    cStatus(ConnId).Stream = Nothing
                End If

                If Not IsNothing(cStatus(ConnId).TcpClient) Then
                    cStatus(ConnId).TcpClient.Close()
                    cStatus(ConnId).TcpClient = Nothing
                End If

                If Not IsNothing(cStatus(ConnId).Thread) Then
                    If IsThreadJoinNeeded AndAlso cStatus(ConnId).Thread IsNot Thread.CurrentThread Then cStatus(ConnId).Thread.Join()
                    cStatus(ConnId).Thread = Nothing
                End If
                ' Clearing the entry frees the slot for a reconnect and makes later writes fail.
                ' ClientDisconnected is raised only after this, so handlers already see the slot
                ' as free.
                cStatus(ConnId) = Nothing

                If IsNotifyNeeded = True Then
                    RaiseEvent ClientDisconnected(ConnId)
                End If
            End If
        End If
        Return 0
    End Function

End Class
'=========== END OF SeedTcpServer ===========
