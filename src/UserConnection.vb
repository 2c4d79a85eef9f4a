''' <summary>
''' One client connected to a BaseServer.
''' </summary>
Public Class UserConnection
    Public sExtraData As String = ""
    Friend cClient As TcpClient

    Friend Sub New(cClient As TcpClient)
        Me.cClient = cClient
    End Sub
    ' Latin-1 makes each character one byte, so an echo is byte for byte.
    Public Sub SendData(Data As String)
        cClient.GetStream.Write(Encoding.Latin1.GetBytes(Data))
    End Sub
End Class
