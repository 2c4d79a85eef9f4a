''' <summary>
''' Listens for TCP clients on Port and raises an event when one connects, sends data or goes away.
''' </summary>
Public Class BaseServer
    Public Port As Integer
    Public Event StatusUpdate(sStatus As String)
    Public Event DataReceived(sender As UserConnection, Data As String)
    Public Event ClientConnected(sender As UserConnection)
    Public Event ClientDisConnected(sender As UserConnection)
    Private cListener As TcpListener
    Private cClients As New List(Of UserConnection)

    Public Sub StartServer()
        cListener = New TcpListener(IPAddress.Any, Port)
        Try
            cListener.Start()
        Catch ex As SocketException
            RaiseEvent StatusUpdate("Could not listen on port " & Port & ": " & ex.Message)
            Exit Sub
        End Try
        RaiseEvent StatusUpdate("Listening on port " & Port)
        AcceptClients(cListener)
    End Sub
    Public Sub StopServer()
        cListener.Stop()
        Dim cOpen As UserConnection()
        SyncLock cClients
            cOpen = cClients.ToArray
        End SyncLock
        For Each sender In cOpen
            CloseClient(sender)
        Next
        RaiseEvent StatusUpdate("Stopped on port " & Port)
    End Sub
    ' Only a client still in the list is closed and reported, so the event comes once per client.
    Public Sub CloseClient(sender As UserConnection)
        SyncLock cClients
            If Not cClients.Remove(sender) Then Exit Sub
        End SyncLock
        RaiseEvent StatusUpdate("Client disconnected: " & sender.cClient.Client.RemoteEndPoint.ToString)
        sender.cClient.Close()
        RaiseEvent ClientDisConnected(sender)
    End Sub

    Private Async Sub AcceptClients(cListener As TcpListener)
        Try
            Do
                Dim sender As New UserConnection(Await cListener.AcceptTcpClientAsync())
                SyncLock cClients
                    cClients.Add(sender)
                End SyncLock
                RaiseEvent StatusUpdate("Client connected: " & sender.cClient.Client.RemoteEndPoint.ToString)
                ReadClient(sender)
            Loop
        Catch
            ' StopServer stopped the listener.
        End Try
    End Sub
    Private Async Sub ReadClient(sender As UserConnection)
        Dim bData(4095) As Byte
        Try
            RaiseEvent ClientConnected(sender)
            Do
                Dim iCount = Await sender.cClient.GetStream.ReadAsync(bData, 0, bData.Length)
                If iCount = 0 Then Exit Do
                RaiseEvent DataReceived(sender, Encoding.Latin1.GetString(bData, 0, iCount))
            Loop
        Catch
            ' The client went away, or CloseClient closed it.
        End Try
        CloseClient(sender)
    End Sub
End Class
