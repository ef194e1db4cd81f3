'=========== BEGIN OF SeedClientStatus ===========
''' <summary>
''' The state of one connection: a server slot, or the client's one connection to the server.
''' </summary>
Public Class SeedClientStatus
    Public TcpClient As TcpClient = Nothing
    Public Stream As NetworkStream = Nothing
    Public Thread As Thread = Nothing
    Public CmdCounter As Double = 0
    Public CmdBuf() As Byte
    Public ResBuf() As Byte
    ''' <summary>
    ''' 1 while a command in CmdBuf or a response in ResBuf waits to be taken.
    ''' </summary>
    Public CmdStatus As Integer = 0
    Public ResStatus As Integer = 0
    ''' <summary>
    ''' The reader thread starts together with the connection, so it begins True; it is False only
    ''' while a command handler runs, and ReadCommandResponse then reads the stream itself.
    ''' </summary>
    Public IsBgReadRunning As Boolean = True
    Public IsClosing As Boolean = False
End Class
'=========== END OF SeedClientStatus ===========
