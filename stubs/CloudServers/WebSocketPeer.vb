' Stand-in for the outside WebSocket servers that the Cloud page's WebSocket rows hold a connection to, which can't be had here.
Imports WebSocketSharp
Imports WebSocketSharp.Server

''' <summary>
''' A WebSocket server on 127.0.0.1 (path "/"): it keeps what its clients send (Received) and
''' the origin and cookies each client opened with (Openings, "origin|name=value;..."), and
''' sends text to every connected client (Send).
''' </summary>
Public Class WebSocketPeer
    Implements IDisposable

    Private Shared ReadOnly dPeers As New Dictionary(Of Integer, WebSocketPeer)
    Private ReadOnly oServer As WebSocketServer
    Private ReadOnly lReceived As New List(Of String)
    Private ReadOnly lOpenings As New List(Of String)
    Private ReadOnly iPort As Integer

    ''' <summary>One client connection; what it sends goes to the peer of its port.</summary>
    Public Class Connection
        Inherits WebSocketBehavior
        Private Function Peer() As WebSocketPeer
            Dim oPeer As WebSocketPeer = Nothing
            SyncLock dPeers
                dPeers.TryGetValue(Context.ServerEndPoint.Port, oPeer)
            End SyncLock
            Return oPeer
        End Function
        Protected Overrides Sub OnOpen()
            Dim oPeer As WebSocketPeer = Peer()
            If oPeer Is Nothing Then Exit Sub
            Dim lCookies As New List(Of String)
            For Each oCookie As WebSocketSharp.Net.Cookie In Context.CookieCollection
                lCookies.Add(oCookie.Name & "=" & oCookie.Value)
            Next
            SyncLock oPeer.lOpenings
                oPeer.lOpenings.Add(Context.Origin & "|" & String.Join(";", lCookies))
            End SyncLock
        End Sub
        Protected Overrides Sub OnMessage(e As MessageEventArgs)
            Dim oPeer As WebSocketPeer = Peer()
            If oPeer Is Nothing Then Exit Sub
            SyncLock oPeer.lReceived
                oPeer.lReceived.Add(e.Data)
            End SyncLock
            Console.WriteLine("ws received " & e.Data)
        End Sub
    End Class

    Public Sub New(iPortIn As Integer)
        iPort = iPortIn
        oServer = New WebSocketServer(System.Net.IPAddress.Loopback, iPort)
        oServer.AddWebSocketService(Of Connection)("/")
        SyncLock dPeers
            dPeers(iPort) = Me
        End SyncLock
        oServer.Start()
    End Sub

    Public ReadOnly Property Clients As Integer
        Get
            Return oServer.WebSocketServices("/").Sessions.Count
        End Get
    End Property

    Public Function Received() As List(Of String)
        SyncLock lReceived
            Return New List(Of String)(lReceived)
        End SyncLock
    End Function

    Public Function Openings() As List(Of String)
        SyncLock lOpenings
            Return New List(Of String)(lOpenings)
        End SyncLock
    End Function

    Public Sub Send(sText As String)
        oServer.WebSocketServices("/").Sessions.Broadcast(sText)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock dPeers
            dPeers.Remove(iPort)
        End SyncLock
        oServer.Stop()
    End Sub

End Class
