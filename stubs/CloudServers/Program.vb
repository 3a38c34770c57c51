' Stand-ins for the outside services of the Cloud page (HTTP server with OAuth2 token endpoint, Voice Monkey API, WebSocket server, UDP/TCP device), run from the command line.
' Usage: mono CloudServers.exe http <port> [<path> <json to hold>] [basic <user:pass>] [oauth2 <client id> <client secret>]
'        mono CloudServers.exe voicemonkey <port> [<token>_<secret>]
'        mono CloudServers.exe ws <port>             (each line read from stdin is sent to the connected clients)
'        mono CloudServers.exe udp <host> <port> <text>
'        mono CloudServers.exe tcp <host> <port> <text>
Module Program

    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.WriteLine("Usage: CloudServers http|voicemonkey|ws <port> ... | udp|tcp <host> <port> <text>")
            Return 1
        End If
        Select Case args(0)
            Case "http"
                Dim o As New HttpEndpoint(CInt(args(1)))
                Dim i As Integer = 2
                While i < args.Length
                    If args(i) = "basic" Then
                        o.BasicUserPass = args(i + 1)
                        i += 2
                    ElseIf args(i) = "oauth2" Then
                        o.ClientId = args(i + 1)
                        o.ClientSecret = args(i + 2)
                        i += 3
                    Else
                        o.Hold(args(i), args(i + 1))
                        i += 2
                    End If
                End While
                Console.WriteLine("HTTP endpoint on 127.0.0.1:" & args(1))
                Wait(Nothing)
            Case "voicemonkey"
                Dim o As New VoiceMonkeyApi(CInt(args(1)))
                If args.Length > 2 Then o.Authorization = args(2)
                Console.WriteLine("Voice Monkey API on 127.0.0.1:" & args(1))
                Wait(Nothing)
            Case "ws"
                Dim o As New WebSocketPeer(CInt(args(1)))
                Console.WriteLine("WebSocket server on ws://127.0.0.1:" & args(1) & "/")
                Wait(AddressOf o.Send)
            Case "udp"
                Peer.SendUdp(args(1), CInt(args(2)), args(3))
            Case "tcp"
                Console.WriteLine(Peer.SendTcpLine(args(1), CInt(args(2)), args(3)))
        End Select
        Return 0
    End Function

    ''' <summary>Runs until stopped; each line read from stdin goes to oLine.</summary>
    Private Sub Wait(oLine As Action(Of String))
        Dim s As String = Console.ReadLine()
        While s IsNot Nothing
            If oLine IsNot Nothing Then oLine(s)
            s = Console.ReadLine()
        End While
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
