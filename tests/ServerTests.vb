''' <summary>
''' Checks that Init returns a nonzero port that accepts a loopback TCP connection, and that once
''' Close returns 0 a further connection attempt throws SocketException.
''' </summary>
Public Class ServerTests

    <Fact>
    Public Sub J1_InitListensOnLoopbackAndCloseStops()
        Dim server As New SeedTcpServer
        Dim port As Integer = server.Init(2)
        Assert.NotEqual(0, port)
        Using probe As New TcpClient
            probe.Connect(IPAddress.Loopback, port)
            Assert.True(probe.Connected)
        End Using
        Assert.Equal(0, server.Close())
        Assert.Throws(Of SocketException)(Sub() Call New TcpClient().Connect(IPAddress.Loopback, port))
    End Sub

End Class
