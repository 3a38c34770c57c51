' Stand-ins for the LAN devices of the Local page, which can't be had here: a TCP/HTTP relay board and a WLED light.
' Usage: mono LocalDevices.exe relay <address> <http port> <tcp port>
'        mono LocalDevices.exe wled <broker host> <broker port> <topic wled/name> <http port>
' Each answers (the light on 127.0.0.1) until its standard input closes.
Module Program

    Function Main(args As String()) As Integer
        If args.Length >= 4 AndAlso args(0) = "relay" Then
            Using oBoard As New RelayBoard(args(1), CInt(args(2)), CInt(args(3)))
                Console.WriteLine("relay board on " & args(1) & " " & args(2) & "/" & args(3))
                Console.In.ReadToEnd()
            End Using
        ElseIf args.Length >= 5 AndAlso args(0) = "wled" Then
            Using oLight As New WLEDLight(args(1), CInt(args(2)), args(3), CInt(args(4)))
                Console.WriteLine("WLED " & args(3) & " on " & args(4))
                Console.In.ReadToEnd()
            End Using
        Else
            Console.Error.WriteLine("usage: relay <address> <http port> <tcp port> | wled <broker> <port> <topic> <http port>")
            Return 1
        End If
        Return 0
    End Function

End Module
