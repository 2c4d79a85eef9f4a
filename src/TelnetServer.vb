''' <summary>
''' Wraps a BaseServer on port 23, sends WelcomeMessage to each new connection, optionally echoes
''' input, and assembles incoming fragments into line-based commands. Fragments build up in each
''' connection's sExtraData until a chunk ending in CR or LF arrives. Then line breaks and
''' surrounding spaces are stripped. If any text remains, CommandReceived fires with it and the
''' buffer is cleared. Raw fragments are also re-raised as DataReceived.
''' </summary>
Public Class TelnetServer
    Public WelcomeMessage As String
    Public EchoMessage As Boolean = False
    Public WithEvents cServer As New BaseServer
    Public Event StatusUpdate (sStatus As String)
    Public Event DataReceived (sender As UserConnection, Data As String)
    Public Event CommandReceived (sender As UserConnection, Data As String)
    Public Event ClientConnected (sender As UserConnection)
    Public Event ClientDisConnected (sender As UserConnection)
    Private Sub cServer_ClientConnected (sender As UserConnection) Handles cServer.ClientConnected
        RaiseEvent ClientConnected (sender)
        sender.SendData (WelcomeMessage)
    End Sub
    Private Sub cServer_ClientDisConnected (sender As UserConnection) Handles cServer.ClientDisConnected
        RaiseEvent ClientDisConnected (sender)
    End Sub
    Private Sub cServer_DataReceived (sender As UserConnection, Data As String) Handles cServer.DataReceived
        If EchoMessage = True Then
            ' Bare CR or LF keystrokes are not echoed, but a chunk that is exactly CrLf matches
            ' neither test and is still echoed.
            If Not Data = ControlChars.Lf And Not Data = ControlChars.Cr Then
                sender.SendData (Data)
            End If
        End If
        RaiseEvent DataReceived (sender, Data)
        ' Handle the incoming data
        If Not Data = ControlChars.Lf And Not Data = ControlChars.Cr And Not Data = ControlChars.CrLf Then
            ' Pure line-break chunks are not buffered, while a chunk such as "dir" & Cr is
            ' buffered whole and its Cr is removed below.
            sender.sExtraData += Data
        End If
        ' Example: "ab" followed by "c" & CrLf leaves "abc" & CrLf buffered, and the replaces
        ' yield "abc", which is raised as a command. A whitespace-only line trims to empty and
        ' raises nothing.
        If Data.EndsWith (ControlChars.Cr) Or Data.EndsWith (ControlChars.Lf) Then
            sender.sExtraData = Replace (sender.sExtraData, ControlChars.Lf, "")
            sender.sExtraData = Replace (sender.sExtraData, ControlChars.Cr, "")
            sender.sExtraData = Replace (sender.sExtraData, ControlChars.CrLf, "")
            sender.sExtraData = Trim (sender.sExtraData)
            If Not sender.sExtraData = "" Then
                RaiseEvent CommandReceived (sender, sender.sExtraData)
                sender.sExtraData = ""
            End If
        End If
    End Sub
    Private Sub cServer_StatusUpdate (sStatus As String) Handles cServer.StatusUpdate
        RaiseEvent StatusUpdate (sStatus)
    End Sub
    Public Sub StartServer()
        cServer.StartServer()
    End Sub
    Public Sub StopServer()
        cServer.StopServer()
    End Sub
    Public Sub New()
        cServer.Port = 23
        WelcomeMessage = "Welcome to my Telnet Server" & ControlChars.CrLf & ControlChars.CrLf
    End Sub
End Class
