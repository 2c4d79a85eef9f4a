''' <summary>
''' Runs the echo, time and telnet servers together in one console process and writes each one's
''' status messages, connects, disconnects and received data to the console, prefixed with that
''' server's name. Main starts all three, blocks on Console.ReadLine while they keep serving, then
''' stops them in the same order once a line or end of input arrives. WithEvents and Handles bind
''' the handlers, so nothing has to be wired up before StartServer.
''' </summary>
Module Program
    WithEvents cEcho As New EchoServer
    WithEvents cTime As New TimeServer
    WithEvents cTelnet As New TelnetServer

    Sub Main()
        cEcho.StartServer()
        cTime.StartServer()
        cTelnet.StartServer()
        ' Nothing else keeps the process running; without this wait Main would stop the servers
        ' straight after starting them.
        Console.ReadLine()
        cEcho.StopServer()
        cTime.StopServer()
        cTelnet.StopServer()
    End Sub

    Sub cEcho_StatusUpdate(sStatus As String) Handles cEcho.StatusUpdate
        Console.WriteLine("Echo: " & sStatus)
    End Sub
    Sub cEcho_ClientConnected(sender As UserConnection) Handles cEcho.ClientConnected
        Console.WriteLine("Echo: connected")
    End Sub
    Sub cEcho_ClientDisConnected(sender As UserConnection) Handles cEcho.ClientDisConnected
        Console.WriteLine("Echo: disconnected")
    End Sub
    Sub cEcho_DataReceived(sender As UserConnection, Data As String) Handles cEcho.DataReceived
        Console.WriteLine("Echo data: " & Data)
    End Sub
    Sub cTime_StatusUpdate(sStatus As String) Handles cTime.StatusUpdate
        Console.WriteLine("Time: " & sStatus)
    End Sub
    Sub cTime_ClientConnected(sender As UserConnection) Handles cTime.ClientConnected
        Console.WriteLine("Time: connected")
    End Sub
    Sub cTime_ClientDisConnected(sender As UserConnection) Handles cTime.ClientDisConnected
        Console.WriteLine("Time: disconnected")
    End Sub
    Sub cTime_DataReceived(sender As UserConnection, Data As String) Handles cTime.DataReceived
        Console.WriteLine("Time data: " & Data)
    End Sub
    Sub cTelnet_StatusUpdate(sStatus As String) Handles cTelnet.StatusUpdate
        Console.WriteLine("Telnet: " & sStatus)
    End Sub
    Sub cTelnet_ClientConnected(sender As UserConnection) Handles cTelnet.ClientConnected
        Console.WriteLine("Telnet: connected")
    End Sub
    Sub cTelnet_ClientDisConnected(sender As UserConnection) Handles cTelnet.ClientDisConnected
        Console.WriteLine("Telnet: disconnected")
    End Sub
    Sub cTelnet_DataReceived(sender As UserConnection, Data As String) Handles cTelnet.DataReceived
        Console.WriteLine("Telnet data: " & Data)
    End Sub
    ''' <summary>
    ''' Only the telnet server has this event, and it fires once per completed line. DataReceived
    ''' above fires for every raw chunk, so a client sending one key at a time prints several data
    ''' lines before one command line.
    ''' </summary>
    Sub cTelnet_CommandReceived(sender As UserConnection, Data As String) Handles cTelnet.CommandReceived
        Console.WriteLine("Telnet command: " & Data)
    End Sub
End Module
