''' <summary>
''' Wraps a BaseServer on port 13, the standard daytime port. On each connection it sends the
''' current UTC time and closes the client at once, without reading any request. Other inner-server
''' events are re-raised unchanged to subscribers.
''' </summary>
Public Class TimeServer
    Public WithEvents cServer As New BaseServer
    Public Event StatusUpdate (sStatus As String)
    Public Event DataReceived (sender As UserConnection, Data As String)
    Public Event ClientConnected (sender As UserConnection)
    Public Event ClientDisConnected (sender As UserConnection)

    Private Sub cServer_ClientConnected(sender As UserConnection) Handles cServer.ClientConnected
        ' ClientConnected is raised before the time is sent and the client is closed, so
        ' subscribers are notified while the connection is still open.
        RaiseEvent ClientConnected(sender)
        sender.SendData(Now.ToUniversalTime)
        cServer.CloseClient(sender)
    End Sub


    Private Sub cServer_ClientDisConnected(sender As UserConnection) Handles cServer.ClientDisConnected
        RaiseEvent ClientDisConnected(sender)
    End Sub

    Private Sub cServer_DataReceived(sender As UserConnection, Data As String) Handles cServer.DataReceived
        RaiseEvent DataReceived(sender, Data)
    End Sub

    Private Sub cServer_StatusUpdate(sStatus As String) Handles cServer.StatusUpdate
        RaiseEvent StatusUpdate(sStatus)
    End Sub

    Public Sub StartServer()
        cServer.StartServer()
    End Sub
    Public Sub StopServer()
        cServer.StopServer()
    End Sub

    Public Sub New()
        cServer.Port = 13
    End Sub
End Class
