' Drives one networked eight-relay board and mirrors its relay and input states as MQTT topics
' under the board's IP. The board is reached over HTTP when the port is empty or 80, and over raw
' TCP otherwise. Setting the IP, port or poll value creates the topics, their virtual devices and
' database rows, and starts one pool worker. SetRelay, ReportStatus and the poll timer only
' enqueue RelayRequest items, and the worker carries them out one at a time. New states go out
' through SendMQTTInternal, either after a switch command or after a status poll compared against
' the previous values.
Imports System.Threading
Imports System.Text
Imports System.IO.Ports
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Thread
Imports System.Web
Imports MQTTnet

Public Class TCPRelay

    Private sRelayIP As String = ""
    Private sRelayPort As String = ""
    Private sRelayPoll As String = ""
    Private sRow As String = ""
    ''' <summary>
    ''' Last known state per channel: index 0 to 7 stands for channels 1 to 8. Entries are Nothing
    ''' until a reply or poll fills them.
    ''' </summary>
    Private sInputStatus(7) As String
    Private sRelayStatus(7) As String

    ''' <summary>
    ''' RelayQueue wraps RelayQueue_Sync. Both stay Nothing until SetupMQTTTopics runs with IP and
    ''' port set, and QueueRequest drops requests until then.
    ''' </summary>
    Private RelayQueue_Sync As Queue
    Private RelayQueue As Queue
    Private oRelayThread As Thread
    Private WithEvents pollTimer As System.Timers.Timer
    ''' <summary>
    ''' Set after each enqueue. Because it is auto-reset, a Set that comes before the worker waits
    ''' is kept, so the next WaitOne returns at once.
    ''' </summary>
    Private oRelayQueueWaiting As AutoResetEvent
    ''' <summary>
    ''' Makes GetStatus skip a poll while another is still running. It is a plain flag, not a lock.
    ''' </summary>
    Private bStatusBusy As Boolean = False

    Public Sub Shutdown()
        Try
            If oRelayThread IsNot Nothing Then
                oRelayThread.Abort()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Each set re-runs SetupMQTTTopics, which does nothing until the port is also set.
    ''' </summary>
    Public Property RelayIP() As String
        Get
            Return sRelayIP
        End Get
        Set(value As String)
            sRelayIP = value
            SetupMQTTTopics()
        End Set
    End Property

    ''' <summary>
    ''' Creates devices only for topics not yet in MQTTReceiveDictionary, so repeated calls from the
    ''' three setters never add a topic twice. All topics hang under one parent keyed by the IP,
    ''' which is made on first use.
    ''' </summary>
    Private Sub SetupMQTTTopics()
        If sRelayPort = "" OrElse sRelayIP = "" Then Exit Sub
        Dim iParent As Integer = -1
        If ParentDictionary.TryGetValue(sRelayIP, iParent) = False Then
            iParent = NewParent(sRelayIP)
        End If

        Dim sBase As String = sRelayIP & "/"
        For i As Integer = 0 To 7
            ' Channel i reports on ip/RELAY<i+1> and takes commands on ip/SET/RELAY<i+1>. For i =
            ' 0 these are ip/RELAY1 and ip/SET/RELAY1.
            Dim sTopic As String = sBase & "RELAY" & (i + 1).ToString
            If MQTTReceiveDictionary.ContainsKey(sTopic) = False Then
                Dim mRec As New MqttReport
                With mRec
                    .Init()
                    .Source = sTopic
                    .Topic = sBase & "SET/RELAY" & (i + 1).ToString
                    .Accept = True
                    ' Payload Off maps to value 0 and On to 1. These are the exact strings that
                    ' SetRelayDirect and ReportStatusDirect publish.
                    Dim oV As VGPItem
                    oV.MQTTKey = "Off"
                    oV.HSStatus = oV.MQTTKey
                    oV.HSValue = 0
                    .AddVGP(oV)

                    oV = New VGPItem With {
                        .MQTTKey = "On",
                        .HSStatus = "On",
                        .HSValue = 1
                    }
                    .AddVGP(oV)

                    .Ref = UseNextVirtualDevice(sTopic, .Source, "IPRelay", iParent, False)

                    .PluginDevice = 1
                    .StatusType = StatusTypes.Button
                    ' Adds bit 256 to the default misc flags. The input devices below do not set
                    ' Misc.
                    .Misc = CInt(DEFAULTMISC Or 256L)
                    AddToMQTTRefDictionary(.Ref, sTopic)
                End With
                ' Registration order: the dictionary entry, then the database row, then the device
                ' properties taken from the finished record.
                MQTTReceiveDictionaryAdd(sTopic, mRec)
                Database.SaveReceive(mRec)
                UpdateDeviceProperties(mRec, False)
            End If
        Next

        ' Input topics exist only while a poll value is set, because inputs are read only by
        ' status polls. They have no SET topic, so they only report.
        If sRelayPoll <> "" Then
            For i As Integer = 0 To 7
                Dim sTopic As String = sBase & "INPUT" & (i + 1).ToString
                If MQTTReceiveDictionary.ContainsKey(sTopic) = False Then
                    Dim mRec As New MqttReport
                    With mRec
                        .Init()
                        .Source = sTopic
                        .Accept = True
                        .Ref = UseNextVirtualDevice(sTopic, .Source, "IPRelay", iParent, False)
                        Dim oV As VGPItem
                        oV.MQTTKey = "Off"
                        oV.HSStatus = oV.MQTTKey
                        oV.HSValue = 0
                        .AddVGP(oV)

                        oV = New VGPItem With {
                            .MQTTKey = "On",
                            .HSStatus = "On",
                            .HSValue = 1
                        }
                        .AddVGP(oV)

                        .PluginDevice = 1
                        .StatusType = StatusTypes.Button
                        AddToMQTTRefDictionary(.Ref, sTopic)
                    End With
                    MQTTReceiveDictionaryAdd(sTopic, mRec)
                    Database.SaveReceive(mRec)
                    UpdateDeviceProperties(mRec, False)
                End If
            Next
        End If

        ' One worker per relay: a later call (port or poll set) keeps it, as a new queue and event
        ' would leave the running worker waiting on the old event for good.
        If RelayQueue Is Nothing Then
            ' Callers still lock SyncRoot around Enqueue and Dequeue, even though the queue is
            ' already synchronized.
            RelayQueue_Sync = New Queue
            RelayQueue = Queue.Synchronized(RelayQueue_Sync)
            oRelayQueueWaiting = New AutoResetEvent(False)
            ' Runs on a pool thread and loops until gShutdown.
            System.Threading.ThreadPool.QueueUserWorkItem(AddressOf RelayThread)
        End If
    End Sub
    ''' <summary>
    ''' The port picks the protocol: empty or 80 means HTTP, and any other value is parsed as a TCP
    ''' port in SendTCP.
    ''' </summary>
    Public Property RelayPort() As String
        Get
            Return sRelayPort
        End Get
        Set(value As String)
            sRelayPort = value
            SetupMQTTTopics()
        End Set
    End Property

    Public Property RelayPoll() As String
        Get
            Return sRelayPoll
        End Get
        Set(value As String)
            sRelayPoll = value
            ' An empty or non-numeric value turns polling off. Setting the WithEvents field to
            ' Nothing detaches TimerElapsed, and the input topics and their devices are removed.
            If value = "" OrElse IsNumeric(value) = False Then
                pollTimer = Nothing
                RemoveMQTTInputTopics(sRelayIP)
            Else
                ' Topics are set up before the timer exists, so the first tick finds the input
                ' topics already in place.
                SetupMQTTTopics()
                ' The value is in milliseconds, so "5000" polls every five seconds. Zero or a
                ' negative value makes the Timer constructor throw. Assigning the WithEvents field
                ' hooks TimerElapsed to the new timer and unhooks the old one.
                Dim dbl As Double = CType(value, Double)
                pollTimer = New System.Timers.Timer(dbl) With {
                    .Interval = dbl,
                    .AutoReset = True,
                    .Enabled = True
                }
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reverses the input half of SetupMQTTTopics for one IP. A Ref of -1 means no device was
    ''' reserved, so only the dictionary entry and the database row are removed.
    ''' </summary>
    Private Sub RemoveMQTTInputTopics(sRelayIP As String)
        Dim sRoot As String = sRelayIP


        For i As Integer = 0 To 7
            Dim sTopic As String = sRoot & "/INPUT" & (i + 1).ToString
            Dim mRec As New MqttReport
            If MQTTReceiveDictionary.TryGetValue(sTopic, mRec) Then
                If mRec.Ref <> -1 Then
                    If MQTTReceiveRefDictionary.ContainsKey(mRec.Ref) Then
                        MQTTReceiveRefDictionary.Remove(mRec.Ref)
                    End If
                    hs.DeleteDevice(mRec.Ref)
                End If
                MQTTReceiveDictionaryRemove(sTopic)
                Database.DeleteFromDatabase(mRec.Ref, mRec.Source)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs on a timer thread. It only queues a changes-only status request, leaving the board I/O
    ''' to the worker.
    ''' </summary>
    Public Sub TimerElapsed(ByVal sender As Object,
                         ByVal eventArgs As System.EventArgs) Handles pollTimer.Elapsed
        ReportStatus(False)
    End Sub

    Public Property Row() As String
        Get
            Return sRow
        End Get
        Set(value As String)
            sRow = value
        End Set
    End Property

    ''' <summary>
    ''' Needs at least four fields: row, IP, port and poll. The order matters. On a fresh instance
    ''' the IP alone sets up nothing, the port creates the relay topics and the worker, and the poll
    ''' adds the inputs and the timer.
    ''' </summary>
    Public Sub Update(arrS() As String)
        Row = arrS(0)
        RelayIP = arrS(1)
        RelayPort = arrS(2)
        RelayPoll = arrS(3)
    End Sub

    ''' <summary>
    ''' iIndex is zero-based, meaning channel iIndex+1 on the board. The command runs later on the
    ''' worker.
    ''' </summary>
    Public Sub SetRelay(iIndex As Integer, sState As String)
        Dim req As New RelayRequest
        req.Index = iIndex
        req.Commmand = sState
        QueueRequest(req)
    End Sub
    ''' <summary>
    ''' Sends one switch command and publishes the state the board reports back. A reply it can't
    ''' parse leaves both states and topics unchanged.
    ''' </summary>
    Private Sub SetRelayDirect(iIndex As Integer, sState As String)
        hsWritelog("branelorMQTT Debug", "SetRelay " & iIndex.ToString & " " & sState)
        If sRelayPort = "" OrElse sRelayPort = "80" Then
            'HTTP Method
            Dim sOn As String
            ' Any state containing "on" in any case counts as on here. The TCP branch below needs
            ' exactly "on".
            If InStr(sState, "On", CompareMethod.Text) <> 0 Then
                sOn = "on"
            Else
                sOn = "off"
            End If
            ' For example, iIndex 2 switched on requests relay.cgi?relayon3=on.
            Dim sURL As String = "http://" & sRelayIP & "/relay.cgi?relay" & sOn & (iIndex + 1).ToString & "=" & sOn
            Dim sRoot As String = sRelayIP & "/"
            Dim sReply As String

            Using wClient As New System.Net.WebClient
                wClient.Headers.Add("User-Agent: Other")
                wClient.Headers.Add("Accept-Encoding: identity;q=1.0, *;q=0")
                Dim sAuth As String =
                System.Convert.ToBase64String(
                System.Text.Encoding.ASCII.GetBytes("admin:<password>"))
                wClient.Headers.Add("Authorization: Basic " & sAuth)

                Dim baData = wClient.DownloadData(sURL)
                sReply = Encoding.ASCII.GetString(baData)
                hsWritelog("branelorMQTT Debug", "Relay HTTP Page: " & sReply)
                wClient.Dispose()
            End Using
            If sReply <> "" Then
                'how many values do we expect... 
                Dim arrS() As String = Split(sReply, """light", , CompareMethod.Binary)
                If arrS.Length = 9 Then  '8+1
                    For i As Integer = 0 To 7
                        If arrS(i + 1).StartsWith("on") Then
                            sRelayStatus(i) = "On"
                        Else
                            sRelayStatus(i) = "Off"
                        End If
                        SendMQTTInternal(sRoot & "RELAY" & (i + 1).ToString, sRelayStatus(i))
                    Next
                End If
            End If

        Else
            ' L plus the 1-based channel switches a relay on, and D switches it off. Channel 1 on
            ' sends L1.
            Dim sOn As String
            If sState.ToLower = "on" Then
                sOn = "L"
            Else
                sOn = "D"
            End If
            Dim sReply As String = SendTCP(sOn & (iIndex + 1).ToString)
            hsWritelog("branelorMQTT Debug", "Relay TCP Page: " & sReply)
            Dim sRoot As String = sRelayIP & "/"
            ' Only the commanded channel is updated. A reply with neither Relayon nor Relayoff
            ' publishes nothing.
            If InStr(sReply, "Relayon", CompareMethod.Text) > 0 Then
                sRelayStatus(iIndex) = "On"
                SendMQTTInternal(sRoot & "RELAY" & (iIndex + 1).ToString, sRelayStatus(iIndex))
            ElseIf InStr(sReply, "Relayoff", CompareMethod.Text) > 0 Then
                sRelayStatus(iIndex) = "Off"
                SendMQTTInternal(sRoot & "RELAY" & (iIndex + 1).ToString, sRelayStatus(iIndex))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Uses one connection per command: connect, write ASCII, then take a single Read. Exceptions
    ''' trigger up to four attempts with no pause between them, and only the last error is logged. A
    ''' stream that can't read or write returns "" without a retry.
    ''' </summary>
    Private Function SendTCP(sCommand As String) As String
        If sRelayIP = "" OrElse sRelayPort = "" Then Return ""
        Dim sSingleError As String = ""
        For i As Integer = 0 To 3 'four tries
            Try
                Dim Relay As TcpClient = New TcpClient()
                ' A non-numeric port throws here and is caught, so it uses up all four tries.
                Relay.Connect(sRelayIP, CType(sRelayPort, Integer))
                Dim sReply As String
                Dim m_NetworkStream As NetworkStream = Relay.GetStream()
                If (m_NetworkStream.CanWrite And m_NetworkStream.CanRead) Then
                    Dim sendBytes As [Byte]() = Encoding.ASCII.GetBytes(sCommand)
                    m_NetworkStream.Write(sendBytes, 0, sendBytes.Length)
                    ' The VB upper bound makes this buffer one byte longer than ReceiveBufferSize.
                    ' Unfilled bytes stay zero and decode as NUL characters at the end of the
                    ' reply, which the callers' substring searches pass over.
                    Dim bytes As [Byte]() = New [Byte](Relay.ReceiveBufferSize) {}
                    m_NetworkStream.Read(bytes, 0, Relay.ReceiveBufferSize)
                    sReply = Encoding.ASCII.GetString(bytes)
                    Relay.Close()
                    Return sReply
                Else
                    If Not m_NetworkStream.CanRead Then
                        Relay.Close()
                    Else
                        If Not m_NetworkStream.CanWrite Then
                            Relay.Close()
                        End If
                    End If
                    Return ""
                End If

            Catch ex As Exception
                sSingleError = "SendTCP " & sRelayIP & ":" & sRelayPort & " sent " & sCommand & " " & ex.Message
            End Try
        Next
        hsWritelog("branelorMQTT Debug", sSingleError)
        Return ""
    End Function
    ''' <summary>
    ''' Refreshes sRelayStatus and sInputStatus without publishing; ReportStatusDirect does the
    ''' comparing and publishing. A reply of the wrong shape leaves the old values in place.
    ''' </summary>
    Private Sub GetStatus()
        If bStatusBusy Then Exit Sub
        bStatusBusy = True
        Try

            If sRelayPort = "" OrElse sRelayPort = "80" Then
                Dim sURL As String = "http://" & sRelayIP & "/state.cgi"
                Dim sReply As String
                Dim sOutputs As String
                Dim sInputs As String
                Using wClient As New System.Net.WebClient
                    ' Sets the TLS choice on ServicePointManager for the whole process, so it
                    ' affects later connections too, not just this client.
                    System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls12
                    wClient.Headers.Add("User-Agent: Other")
                    wClient.Headers.Add("Accept-Encoding: identity;q=1.0, *;q=0")
                    Dim sAuth As String =
                    System.Convert.ToBase64String(
                    System.Text.Encoding.ASCII.GetBytes("admin:<password>"))
                    wClient.Headers.Add("Authorization: Basic " & sAuth)

                    Dim baData = wClient.DownloadData(sURL)
                    sReply = Encoding.ASCII.GetString(baData)
                    wClient.Dispose()
                End Using
                hsWritelog("branelorMQTT Debug", "Relay HTTP Status: " & sReply)

                ' After quotes are stripped, output and input should each be eight characters of 0
                ' or 1, where character i stands for channel i+1. For example, 10000001 turns
                ' relays 1 and 8 on.
                sOutputs = GetJSONItem("output", sReply).Replace("""", "")
                If sOutputs.Length = 8 Then
                    For i As Integer = 0 To 7
                        If sOutputs.Substring(i, 1) = "1" Then
                            sRelayStatus(i) = "On"
                        Else
                            sRelayStatus(i) = "Off"
                        End If
                    Next
                End If
                sInputs = GetJSONItem("input", sReply).Replace("""", "")

                If sInputs.Length = 8 Then
                    For i As Integer = 0 To 7
                        If sInputs.Substring(i, 1) = "1" Then
                            sInputStatus(i) = "On"
                        Else
                            sInputStatus(i) = "Off"
                        End If
                    Next
                End If
            Else
                Dim sReply As String = SendTCP("DUMP")
                hsWritelog("branelorMQTT Debug", "Relay TCP Status: " & sReply)
                ' The busy flag is cleared here as well, because this Exit Sub skips the reset at
                ' the end.
                If sReply = "" Then
                    bStatusBusy = False
                    Exit Sub
                End If
                ' InStr positions are 1-based. After a match at p, iRelayPos becomes p+5, and the
                ' 0-based Substring reads the second character after Relay: n for Relayon, f for
                ' Relayoff.
                Dim iRelayPos As Integer = 1
                Dim iInputPos As Integer = 0
                Dim i As Integer = 0
                While i < sRelayStatus.Length
                    ' Keeps where the latest search began. After eight matches that is just past
                    ' the seventh Relay; after fewer it is past the last one found. The input scan
                    ' starts from there.
                    iInputPos = iRelayPos
                    iRelayPos = InStr(iRelayPos, sReply, "Relay", CompareMethod.Text)
                    If iRelayPos > 0 Then
                        iRelayPos = iRelayPos + "Relay".Length
                        If sReply.Substring(iRelayPos, 1) = "n" Then
                            sRelayStatus(i) = "On"
                        Else
                            sRelayStatus(i) = "Off"
                        End If
                        i = i + 1
                    Else
                        Exit While
                    End If
                End While
                Dim j As Integer = 0
                iRelayPos = iInputPos
                While j < sInputStatus.Length
                    ' The text compare also matches a lowercase i. The character right after the
                    ' match decides the state: H means On, anything else Off. The jump of 3 moves
                    ' to the next token, so "IH IL" gives On, then Off. Fewer than eight matches
                    ' leave the remaining entries unchanged.
                    iRelayPos = InStr(iRelayPos, sReply, "I", CompareMethod.Text)
                    If iRelayPos > 0 Then
                        If sReply.Substring(iRelayPos, 1) = "H" Then
                            sInputStatus(j) = "On"
                        Else
                            sInputStatus(j) = "Off"
                        End If
                        j = j + 1
                        iRelayPos = iRelayPos + 3
                    Else
                        Exit While
                    End If
                End While
            End If
        Catch ex As Exception
            ' Errors go only to the console. The busy flag is still reset below.
            Console.WriteLine("Relay GetStatus " & ex.Message)
        End Try
        bStatusBusy = False
    End Sub
    ''' <summary>
    ''' Index doubles as a flag: 1 asks for all sixteen states to be published, and 0 asks only for
    ''' changes since the last poll.
    ''' </summary>
    Public Sub ReportStatus(bUnconditional As Boolean)
        Dim req As New RelayRequest
        If bUnconditional Then
            req.Index = 1
        Else
            req.Index = 0
        End If

        req.Commmand = "Status"
        QueueRequest(req)
    End Sub
    ''' <summary>
    ''' Snapshots the old states, polls, then publishes relays before inputs. Because entries start
    ''' as Nothing, the first successful changes-only report publishes every channel. A failed poll
    ''' changes nothing, so it publishes nothing unless the report is unconditional.
    ''' </summary>
    Public Sub ReportStatusDirect(bUnconditional As Boolean)
        Dim oRS(7) As String
        Dim oIs(7) As String
        For i As Integer = 0 To 7
            oRS(i) = sRelayStatus(i)
            oIs(i) = sInputStatus(i)
        Next
        GetStatus()
        Dim sRoot As String = sRelayIP & "/"

        For i As Integer = 0 To 7
            If bUnconditional OrElse oRS(i) <> sRelayStatus(i) Then
                Dim s As String = sRoot & "RELAY" & (i + 1).ToString
                SendMQTTInternal(s, sRelayStatus(i))
            End If
        Next


        For i As Integer = 0 To 7
            If bUnconditional OrElse oIs(i) <> sInputStatus(i) Then
                SendMQTTInternal(sRoot & "INPUT" & (i + 1).ToString, sInputStatus(i))
            End If
        Next
    End Sub
    Private Sub QueueRequest(Request As RelayRequest)
        If RelayQueue IsNot Nothing Then
            SyncLock RelayQueue.SyncRoot
                RelayQueue.Enqueue(Request)
            End SyncLock
            ' Set comes after the enqueue, so the worker finds the item once it wakes.
            oRelayQueueWaiting.Set()
        End If
    End Sub

    ''' <summary>
    ''' Handles one request per pass and waits only when the queue is empty, so a backlog drains
    ''' without waiting. WaitOne has no timeout, so the loop sees gShutdown only after the next Set.
    ''' </summary>
    Private Sub RelayThread()
        Console.WriteLine("Relay Started")
        hsWritelog("branelorMQTT Debug", "Relay Started")
        While Not gShutdown

            If RelayQueue.Count > 0 Then
                Dim request As RelayRequest
                SyncLock RelayQueue.SyncRoot
                    request = CType(RelayQueue.Dequeue(), RelayRequest)
                End SyncLock
                Try
                    ' Any command other than Status is a relay state string that goes to
                    ' SetRelayDirect.
                    If request.Commmand = "Status" Then
                        ReportStatusDirect(request.Index = 1)
                    Else
                        SetRelayDirect(request.Index, request.Commmand)
                    End If
                Catch ex As Exception
                    ' An unreachable board must not end the worker, nor the plugin with it.
                    hsWritelogEx(PLUGIN_NAME, "Relay " & sRelayIP & " " & request.Commmand, ex)
                End Try
            End If

            If RelayQueue.Count = 0 AndAlso Not gShutdown Then
                oRelayQueueWaiting.WaitOne()
            End If
        End While
        Console.WriteLine("Relay Shutdown")
        hsWritelog("branelorMQTT Debug", "Relay Shutdown")
    End Sub

End Class
