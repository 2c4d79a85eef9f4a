''' <summary>
''' Wraps a BaseServer listening on port 7, the standard echo port, and sends each received string
''' straight back to the connection that sent it. It re-raises the inner server's connection, data
''' and status events unchanged to its own subscribers.
''' </summary>
Public Class EchoServer
    Public WithEvents cServer As New BaseServer
    Public Event StatusUpdate(sStatus As String)
    Public Event DataReceived(sender As UserConnection, Data As String)
    Public Event ClientConnected(sender As UserConnection)
    Public Event ClientDisConnected(sender As UserConnection)

    Private Sub cServer_ClientConnected(ByVal sender As UserConnection) Handles cServer.ClientConnected
        RaiseEvent ClientConnected(sender)
    End Sub
    Private Sub cServer_ClientDisConnected(ByVal sender As UserConnection) Handles cServer.ClientDisConnected
        RaiseEvent ClientDisConnected(sender)
    End Sub
    Private Sub cServer_DataReceived(ByVal sender As UserConnection, ByVal Data As String) Handles cServer.DataReceived
        ' The reply goes out before DataReceived is raised, so this class's subscribers run only
        ' after the client already has its echo.
        sender.SendData(Data)
        RaiseEvent DataReceived(sender, Data)
    End Sub
    Private Sub cServer_StatusUpdate(ByVal sStatus As String) Handles cServer.StatusUpdate
        RaiseEvent StatusUpdate(sStatus)
    End Sub
    Public Sub StartServer()
        cServer.StartServer()
    End Sub
    Public Sub StopServer()
        cServer.StopServer()

    End Sub

    Public Sub New()
        cServer.Port = 7
    End Sub

End Class
