''' <summary>
''' Exercises the echo, time and telnet servers end to end over loopback TCP. Each test sets a port
''' from FreePort on the server's cServer, starts the server, connects through Connect and stops it
''' in Finally, so a failed assertion leaves no listener open. Events arrive asynchronously, so
''' handler results are polled with SpinWait.SpinUntil for up to five seconds. The five-second
''' ReceiveTimeout turns a missing reply into a failure rather than a hang.
''' </summary>
Public Class ServerTests
    ''' <summary>
    ''' Port 0 lets the operating system pick an unused port. The listener is stopped again so the
    ''' server can bind that number.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim cListener As New TcpListener(IPAddress.Loopback, 0)
        cListener.Start()
        FreePort = CType(cListener.LocalEndpoint, IPEndPoint).Port
        cListener.Stop()
    End Function
    Private Shared Function Connect(cServer As BaseServer) As TcpClient
        Return New TcpClient("127.0.0.1", cServer.Port) With {.ReceiveTimeout = 5000}
    End Function
    Private Shared Sub Send(cClient As TcpClient, Data As String)
        cClient.GetStream.Write(Encoding.Latin1.GetBytes(Data))
    End Sub
    ' Stops at iLength characters or at the close.
    Private Shared Function Receive(cClient As TcpClient, iLength As Integer) As String
        Dim bData(iLength - 1) As Byte
        ' Passing False returns a short count instead of throwing when the peer closes first, so a
        ' closed connection with nothing pending gives "".
        Return Encoding.Latin1.GetString(bData, 0, cClient.GetStream.ReadAtLeast(bData, iLength, False))
    End Function

    <Fact>
    Public Sub EchoSendsEachChunkBackUntilStopped()
        Dim cEcho As New EchoServer
        Dim sReceived = ""
        AddHandler cEcho.DataReceived, Sub(sender, Data) sReceived &= Data
        cEcho.cServer.Port = FreePort()
        cEcho.StartServer()
        Try
            Using cClient = Connect(cEcho.cServer)
                ' ChrW(255) is above ASCII, so its round trip shows it travels as the single byte
                ' 255.
                For Each sChunk In {"hi", ChrW(255)}
                    Send(cClient, sChunk)
                    Assert.Equal(sChunk, Receive(cClient, sChunk.Length))
                Next
                Assert.True(SpinWait.SpinUntil(Function() sReceived = "hi" & ChrW(255), 5000))
                cEcho.StopServer()
                ' The server side must now be closed: the read meets end of stream at once and
                ' yields "".
                Assert.Equal("", Receive(cClient, 1))
            End Using
            Assert.Throws(Of SocketException)(Function() Connect(cEcho.cServer))
            cEcho.StartServer()
            Connect(cEcho.cServer).Dispose()
        Finally
            cEcho.StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub TimeSendsUtcTimeAndCloses()
        Dim cTime As New TimeServer
        Dim bClosed = False
        AddHandler cTime.ClientDisConnected, Sub(sender) bClosed = True
        cTime.cServer.Port = FreePort()
        cTime.StartServer()
        Try
            Using cClient = Connect(cTime.cServer)
                ' 99 is more than any date text, so Receive reads until the server closes and
                ' parses all it sent.
                Assert.InRange(Date.Parse(Receive(cClient, 99)), Date.UtcNow.AddMinutes(-1), Date.UtcNow.AddMinutes(1))
            End Using
            Assert.True(SpinWait.SpinUntil(Function() bClosed, 5000))
        Finally
            cTime.StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub TelnetGathersKeystrokesIntoCommands()
        Dim cTelnet As New TelnetServer With {.EchoMessage = True}
        Dim iChunks = 0
        Dim sCommands = ""
        AddHandler cTelnet.DataReceived, Sub(sender, Data) iChunks += 1
        AddHandler cTelnet.CommandReceived, Sub(sender, Data) sCommands &= Data & "|"
        cTelnet.cServer.Port = FreePort()
        cTelnet.StartServer()
        Try
            Using cClient = Connect(cTelnet.cServer)
                Assert.Equal(cTelnet.WelcomeMessage, Receive(cClient, cTelnet.WelcomeMessage.Length))
                ' One key a chunk, as a character-mode client types; the second line is blank.
                For Each sKey In "look" & vbCr & " " & vbCr & "x" & vbCr
                    ' Waiting for exactly one more chunk before the next key stops TCP from
                    ' merging keys, so each key arrives as its own chunk.
                    Dim iWant = iChunks + 1
                    Send(cClient, sKey)
                    Assert.True(SpinWait.SpinUntil(Function() iChunks = iWant, 5000))
                Next
                Assert.Equal("look x", Receive(cClient, 6))
                ' A whole line in one chunk, as a line-mode client sends it.
                Send(cClient, "y" & vbCrLf)
            End Using
            ' The blank " " line yields no command, and the line sent whole with CR LF yields "y"
            ' like the key-by-key lines.
            Assert.True(SpinWait.SpinUntil(Function() sCommands = "look|x|y|", 5000))
        Finally
            cTelnet.StopServer()
        End Try
    End Sub
End Class
