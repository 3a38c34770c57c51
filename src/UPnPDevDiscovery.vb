' Sends SSDP M-SEARCH multicast queries over UDP from each given local address, one address after
' another, and collects the text replies. SearchDevicesAsync opens and binds a socket per address
' and sends the query. ReceiveAsync then reads replies until a one-shot timer calls
' maxWaitTimerElapsed. That handler sets bTimeout and closes the current socket, which ends the
' receive loop. Replies are merged without duplicates and passed to hsCommon.UpdateVenstarIP. The
' socket array, iIP and bTimeout are shared fields, so only one search should run at a time.
Option Strict On
Option Explicit On

Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks
Imports System.Runtime.InteropServices

Public Class UPnPDevDiscovery

    ''' <summary>
    ''' Windows-only control code, used below with a False flag so the socket does not report ICMP
    ''' port-unreachable replies as receive errors.
    ''' </summary>
    Private Const SIO_UDP_CONNRESET = -1744830452
    Private Const UPNP_MULTICAST_PORT As Integer = 1900
    ''' <summary>
    ''' Milliseconds each address listens for replies, so three usable addresses take about 15
    ''' seconds in all.
    ''' </summary>
    Private Const RECEIVE_TIMEOUT As Integer = 5 * 1000
    ''' <summary>
    ''' Set by the timer handler and polled by the receive loop to end listening.
    ''' </summary>
    Private bTimeout As Boolean
    ''' <summary>
    ''' One slot per local address, resized by SearchDevicesAsync and indexed by iIP, which the
    ''' timer handler also reads to find the socket to close.
    ''' </summary>
    Dim socket() As Socket
    Dim allResponses As New List(Of String)
    Dim iIP As Integer

    Private Sub maxWaitTimerElapsed()
        bTimeout = True
        Console.WriteLine("SSDP Complete")
        hsCommon.hsWritelog("zalreVex Debug", "SSDP Complete")
        Try
            If Not socket(iIP) Is Nothing Then
                socket(iIP).Close()
                socket(iIP) = Nothing
            End If
        Catch ex As Exception
            hsCommon.hsWritelog("zalreVex Debug", "SSDP Timeout " & ex.Message)
        End Try
        ' Only acts after the last address's timer, when iIP is at the final slot.
        If iIP >= socket.Length - 1 Then
            If allResponses.Count > 0 Then
                Call hsCommon.UpdateVenstarIP(allResponses)
            End If
        End If
    End Sub

    Private Async Function ReceiveAsync(buffer As ArraySegment(Of Byte), responses As ICollection(Of String), timeoutMS As Integer) As Task
        bTimeout = False
        ' AutoReset False makes the timer fire once, timeoutMS after it starts.
        Dim maxWaitTimer = New System.Timers.Timer
        With Me
            maxWaitTimer.Interval = timeoutMS
            maxWaitTimer.AutoReset = False
            maxWaitTimer.Enabled = True
            AddHandler maxWaitTimer.Elapsed, Sub(s, e) .maxWaitTimerElapsed()
        End With

        ' The timer ends this loop. When it closes the socket, the pending receive
        ' throws, the Catch swallows it, and the loop sees bTimeout. Other errors stop the timer and propagate.
        Do Until bTimeout
            Try

                ' Stays pending until a datagram arrives or the timer closes the socket.
                Dim r As Integer = Await socket(iIP).ReceiveAsync(buffer, SocketFlags.None)

                If r > 0 Then
                    ' Only the first r bytes are decoded, so text left in the buffer by a longer
                    ' earlier reply is ignored.
                    responses.Add(System.Text.Encoding.UTF8.GetString(buffer.Take(r).ToArray))
                    hsCommon.hsWritelog("zalreVex Debug", "SSDP Received " & System.Text.Encoding.UTF8.GetString(buffer.Take(r).ToArray))
                End If
            Catch ex As Exception
                If Not bTimeout Then
                    maxWaitTimer.Stop()
                    Throw
                End If
            End Try
        Loop

    End Function

    Enum AddressType
        Unknown = 0
        IPv4 = 1
        IPv6LinkLocal = 2
        IPv6SiteLocal = 3
    End Enum

    Public Async Function SearchDevicesAsync(localAddress() As IPAddress, deviceType As String) As Task(Of IEnumerable(Of String))

        Dim allResponses As New List(Of String)
        iIP = 0
        ' Sized to every address, including any that are skipped as Unknown.
        ReDim socket(localAddress.Length - 1)
        Console.WriteLine("Search Networks " & localAddress.Length.ToString)
        For Each ip As IPAddress In localAddress

            ' each address gets a different set of data

            Dim responses As New List(Of String)

            ' IPv4 is checked first; any other family must be a link-local or site-local IPv6
            ' address, or the address is skipped.
            Dim addrType = If(ip.AddressFamily = Net.Sockets.AddressFamily.InterNetwork, AddressType.IPv4,
        If(ip.IsIPv6LinkLocal, AddressType.IPv6LinkLocal,
        If(ip.IsIPv6SiteLocal, AddressType.IPv6SiteLocal,
        AddressType.Unknown)))
            If addrType = AddressType.Unknown Then
                Continue For
            End If

            Try
                With Me
                    ' create a socket
                    socket(iIP) = New Socket(ip.AddressFamily, SocketType.Dgram, ProtocolType.Udp)
                    socket(iIP).ExclusiveAddressUse = True
                    If RuntimeInformation.IsOSPlatform(OSPlatform.Windows) Then
                        ' Without this, an unreachable reply on Windows can make the pending
                        ' receive fail.
                        socket(iIP).IOControl(SIO_UDP_CONNRESET, New Byte() {System.Convert.ToByte(False)}, Nothing)
                    End If
                    ' Port 0 lets the system choose a free local port, where unicast replies to
                    ' the search arrive.
                    socket(iIP).Bind(New IPEndPoint(ip, 0))

                    ' exceptions may occur
                    Dim multicastEndPoint As New IPEndPoint(IPAddress.Parse(hs.GetINISetting("General", "SSDPAddress", "239.255.255.250", MQTT_INI_FILE).Replace("""", "")), UPNP_MULTICAST_PORT)
                    Dim ssdpRequest = "M-SEARCH * HTTP/1.1" & vbCrLf &
                                "Host: " & multicastEndPoint.ToString & vbCrLf &
                                "Man: ssdp:discover" & vbCrLf &
                                "ST: " & deviceType & vbCrLf &
                                vbCrLf
                    Dim buffer = New System.ArraySegment(Of Byte)(System.Text.Encoding.UTF8.GetBytes(ssdpRequest))

                    Console.WriteLine("SSDP Request on " & ip.ToString & " " & ssdpRequest)
                    hsCommon.hsWritelog("zalreVex Debug", "SSDP Request on " & ip.ToString & " " & ssdpRequest)
                    ' Sent three times because UDP multicast can lose datagrams.
                    For i = 0 To 2
                        Await socket(iIP).SendToAsync(buffer, SocketFlags.None, multicastEndPoint)
                    Next

                    Await .ReceiveAsync(New System.ArraySegment(Of Byte)(New Byte(4096 - 1) {}), responses, RECEIVE_TIMEOUT)
                End With

            Catch ex As TimeoutException
            Catch ex As ObjectDisposedException
            Catch ex As Exception
                hsCommon.hsWritelog("zalreVex Debug", "SSDP Error on " & ip.ToString & " " & ex.Message)
            Finally
                ' The timer handler has usually closed and cleared this slot already, so the
                ' null-conditional call skips it.
                socket(iIP)?.Close()
            End Try

            ' Replies repeated across addresses are kept once, in first-seen order.
            For Each rp In responses
                If Not allResponses.Contains(rp) Then
                    allResponses.Add(rp)
                End If
            Next
            iIP += 1
        Next
        Call hsCommon.UpdateVenstarIP(allResponses)
        Return allResponses

End Function
End Class
