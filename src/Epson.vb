' Drives one networked projector over a TCP MessageClient and mirrors its state into HomeSeer
' features, each found in MQTTReceiveDictionary under this device's topic prefix plus an endpoint
' name such as Power or Source. The constructor splits host and port, creates any missing features
' through UpdateHS, starts the send thread and, when the poll value is numeric and positive, a
' polling thread. Outgoing commands from CommandEpson, ReadEpsonState, GetEpsonSource and the
' connection handler all go through SendTCPEpson into one synchronized queue, which
' EpsonSendThread drains one command at a time, waiting for a reply after each send. Replies
' arrive through the client's MessageReceived event, are split into NAME=value pieces by
' DecodeEpson and stored by UpdateEpsonStatus. The bConnectedEpson and iDisconnect fields decide
' whether the threads connect, send or idle; the connection event handlers, the Disconnect
' property and the Connection command set them.
Imports System.Text
Imports HomeSeer.PluginSdk.Devices
Class Epson

    ''' <summary>
    ''' Poll period in milliseconds, set by EpsonBase as 1000 times the seconds given;
    ''' StartEpsonThread compares epsonPollingMilliseconds against it.
    ''' </summary>
    Dim iRefreshInterval As Integer
    Dim sID As String
    Dim sHost As String
    Dim sHostRaw As String
    Dim sPort As String
    Dim sPoll As String
    ''' <summary>
    ''' 0 keeps the projector connected and polled. The Disconnect property disconnects on any
    ''' nonzero value, but ConnectEpson refuses to connect only when it is exactly 1, which is the
    ''' value CommandEpson's Connection case writes.
    ''' </summary>
    Dim iDisconnect As Integer = 0
    Dim EpsonThread As Threading.Thread

    Private WithEvents tcpClientEpson As MessageClient
    ''' <summary>
    ''' Default port, used when the host string has no colon; it is stored into the string field
    ''' sPort by implicit conversion.
    ''' </summary>
    Const PORTEpson = 3629
    ''' <summary>
    ''' Counts Connect calls that threw in ConnectEpson; it is reset to 0 only when it reaches 50
    ''' and the failure is logged.
    ''' </summary>
    Private iCloseCount As Integer = 0
    ''' <summary>
    ''' Set True only by the ConnectionAccepted handler and set False on close, connect failure,
    ''' send error or disconnect. The send thread sends only while it is True, and the polling loop
    ''' calls ConnectEpson on every tick while it is False.
    ''' </summary>
    Private bConnectedEpson As Boolean = False
    ''' <summary>
    ''' Re-entry guard: UpdateHS returns at once while this is set, and clears it after its Try
    ''' block even when feature creation throws.
    ''' </summary>
    Private bBusyCreatingDevices As Boolean = False
    Private EpsonSendQueue_Sync As Queue
    ''' <summary>
    ''' Synchronized wrapper around EpsonSendQueue_Sync; Enqueue, Dequeue and Clear are also wrapped
    ''' in SyncLock on its SyncRoot. SendTCPEpson fills it, only EpsonSendThread dequeues, and it is
    ''' cleared when more than 15 items wait or when a connection is accepted.
    ''' </summary>
    Private EpsonSendQueue As Queue
    Private oEpsonSendThread As System.Threading.Thread
    ''' <summary>
    ''' Signalled by SendTCPEpson after every enqueue; EpsonSendThread blocks on it when the queue
    ''' is empty. As an AutoResetEvent it lets one wait through per Set, and a Set with no waiter
    ''' stays signalled until the next WaitOne.
    ''' </summary>
    Private oEpsonSendQueueWaiting As Threading.AutoResetEvent

    ''' <summary>
    ''' Set once a SOURCELIST reply is decoded; until then every ReadEpsonState pass also queues
    ''' SOURCELIST?.
    ''' </summary>
    Private epsonSourceListReceived As Boolean = False
    Private epsonRequestStatus As Boolean = True
    ''' <summary>
    ''' Milliseconds counted by StartEpsonThread since the last timed poll, advanced by 1000 per
    ''' one-second tick; the IMEVENT case and Wait500MS reset it to 0 to push the next timed poll
    ''' back.
    ''' </summary>
    Private epsonPollingMilliseconds As Integer = 0
    ''' <summary>
    ''' Set by an IMEVENT reply and cleared by Wait500MS; while set, the send thread sleeps 500 ms
    ''' before sending the next queued command.
    ''' </summary>
    Private epsonWaitToSend As Boolean = False
    ''' <summary>
    ''' Time the last IMEVENT was acted on; it starts far in the past so the first IMEVENT passes
    ''' the more-than-two-seconds check in DecodeEpson.
    ''' </summary>
    Private epsonIMEVENTdate As DateTime = New DateTime(2000, 1, 1)
    ''' <summary>
    ''' Endpoint names queried with a trailing ? on every ReadEpsonState pass. CommandEpson adds
    ''' each subscribed endpoint it sends a value to, once, and nothing in this class removes them.
    ''' </summary>
    Private EpsonPollList As New List(Of String)
    ''' <summary>
    ''' Cleared just before each send and set by DecodeEpson from whether a received message
    ''' contains a colon; the send thread checks it once a second after sending.
    ''' </summary>
    Private bResponseReceived As Boolean = False


    Private ReadOnly arrAspect() As String = {"4:3", "Zoom-4:3", "16:9", "16:9-Up", "16:9-Down", "Auto", "Full", "Zoom", "Through-Real"}
    Private ReadOnly arrCMode() As String = {"sRGB", "Normal", "Meeting/Presentation2", "Presentation", "Theatre", "Game/LivingRoom", "Dynamic/Sports", "DICOM", "Custom", "BlackBoard", "WhiteBoard", "Photo"}
    ''' <summary>
    ''' Turned into EpsonConnectString below, which the ConnectionAccepted handler queues as the
    ''' first command after each successful connect.
    ''' </summary>
    Dim EpsonConnectHex As Byte() = New Byte() {&H45, &H53, &H43, &H2F, &H56, &H50, &H2E, &H6E, &H65, &H74,
        &H10, &H3}
    ''' <summary>
    ''' Declared with upper bound 3, so it has four elements; it is only used to build NullSuffix.
    ''' </summary>
    Dim EpsonSuffix(3) As Byte
    Dim NullSuffix As String = Encoding.UTF8.GetString(EpsonSuffix, 0, EpsonSuffix.Length)
    ''' <summary>
    ''' Field initializers run in declaration order, so EpsonConnectHex and EpsonSuffix must stay
    ''' declared above these two strings. NullSuffix is appended to every command when
    ''' EpsonSendThread writes it to the socket.
    ''' </summary>
    Dim EpsonConnectString As String = Encoding.UTF8.GetString(EpsonConnectHex, 0, EpsonConnectHex.Length)

    ''' <summary>
    ''' Indexed by the hex code of an ERR reply, so the position of each text is its code and
    ''' entries must not be reordered. DecodeEpson logs only indices 1 to 16; for example ERR=0A
    ''' parses to 10 and logs "Low air flow Error".
    ''' </summary>
    Private ReadOnly arrError() As String = {"No Error",
        "Fan error",
        "Lamp failure at power On",
        "High internal temperature Error",
        "Lamp error",
        "Open Lamp cover door Error",
        "Cinema filter Error",
        "Electric dual-layered capacitor Is disconnected",
        "Auto iris Error",
        "Subsystem Error",
        "Low air flow Error",
        "Air filter air flow sensor Error",
        "Power supply unit Error (Ballast)",
        "Shutter error",
        "Cooling system Error",
        "(peltiert element)",
        "Cooling system Error (Pump)"}
    ''' <summary>
    ''' PollingInterval
    ''' </summary>
    ''' <param name="host">md5 Name or 192.168.1.1:2102</param>
    ''' <param name="sPollIn">Polling in Seconds or "No"</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal host As String, ByVal sPollIn As String, ByVal jDisconnect As Integer)

        ' InStr is 1-based and returns 0 when there is no colon. For "name:4000" it returns 5, so
        ' Substring(0, 4) gives host "name" and Substring(5) gives port "4000"; without a colon
        ' the whole string is host and ID and the port is 3629.
        Dim iSeperator As Integer = InStr(host, ":")
        sPoll = sPollIn
        iDisconnect = jDisconnect
        ' The unsplit host string is the INI key that CommandEpson's Connection case rewrites.
        sHostRaw = host
        If iSeperator = 0 Then
            sHost = host
            sID = host
            sPort = PORTEpson
        Else
            sHost = host.Substring(0, iSeperator - 1)
            sPort = host.Substring(iSeperator)
            sID = sHost
        End If
        ' Runs before the status reset below so that, on a first start, the Connection feature
        ' already exists when it is looked up.
        UpdateHS()

        ' Recalc Connection Status
        Dim report As New MqttReport
        Dim connectionStatus As String = "Epson/" + GetID + ":Connection"
        If MQTTReceiveDictionary.TryGetValue(connectionStatus, report) Then
            ' The feature value is converted to Boolean, so any nonzero value, Integer.MinValue
            ' included, counts as True and only 0 skips the write. The write sets the Disconnected
            ' value, since no connection exists yet at construction.
            Dim connected As Boolean = hs.GetPropertyByRef(report.Ref, EProperty.Value)
            If connected Then hs.UpdateFeatureValueByRef(report.Ref, -2147483648)
        End If

        EpsonSendQueue_Sync = New Queue()
        EpsonSendQueue = Queue.Synchronized(EpsonSendQueue_Sync)
        oEpsonSendQueueWaiting = New Threading.AutoResetEvent(False)
        ' The queue and its event are created before the send thread starts because
        ' EpsonSendThread reads both without null checks; the thread idles with one-second sleeps
        ' until bConnectedEpson becomes True.
        oEpsonSendThread = New Threading.Thread(AddressOf EpsonSendThread)
        oEpsonSendThread.Start()

        ' A non-numeric poll value such as "No" starts no polling thread, and a numeric 0 starts
        ' none either because EpsonBase needs more than zero. Without that thread, ConnectEpson
        ' runs only when the Disconnect property is set to 0 or a Connection command arrives.
        If IsNumeric(sPoll) Then
            Dim iPoll As Integer = sPoll ' Convert to seconds
            EpsonBase(sHost, iPoll)
        End If


    End Sub

    ''' <summary>
    ''' Stops only the send thread, ignoring any error from the abort; the polling loop ends on
    ''' gShutdown and the TCP client is closed by ShutdownEpson.
    ''' </summary>
    Public Sub Shutdown()
        Try
            If oEpsonSendThread IsNot Nothing Then
                oEpsonSendThread.Abort()
            End If
        Catch

        End Try
    End Sub


    ''' <summary>
    ''' Converts seconds to milliseconds, so 30 gives 30000, and starts StartEpsonThread only for a
    ''' positive value. Each call with a positive value starts one more thread.
    ''' </summary>
    Public Sub EpsonBase(ByVal host As String, ByVal refreshSeconds As Integer)
        sHost = host
        iRefreshInterval = 1000 * refreshSeconds
        If refreshSeconds > 0 Then
            EpsonThread = New Threading.Thread(AddressOf StartEpsonThread)
            EpsonThread.Start()
        End If
    End Sub

    Public Property Id As String
        Get
            Return sID
        End Get
        Set(value As String)
            sID = value
        End Set
    End Property
    Public Property Poll As String
        Get
            Return sPoll
        End Get
        Set(value As String)
            sPoll = value
        End Set
    End Property
    ''' <summary>
    ''' Setting 0 connects when not already connected; any other value closes an open connection.
    ''' Unlike CommandEpson's Connection case, it writes nothing to the INI file.
    ''' </summary>
    Public Property Disconnect As Integer
        Get
            Return iDisconnect
        End Get
        Set(value As Integer)
            iDisconnect = value
            If iDisconnect = 0 Then
                If Not bConnectedEpson Then
                    ConnectEpson()
                End If
            Else
                If bConnectedEpson Then
                    DisConnectEpson()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Runs one tick per second until gShutdown. While iDisconnect is 0 and the link is down, it
    ''' calls ConnectEpson on every tick until ConnectionAccepted sets bConnectedEpson, and each
    ''' call closes the previous client first. While connected it adds 1000 per tick and polls once
    ''' the count reaches iRefreshInterval: with 30 seconds the count reaches 30000 after 30 ticks
    ''' and the poll runs on tick 31, so polls are about 31 seconds apart.
    ''' </summary>
    Public Sub StartEpsonThread()
        Try
            Console.WriteLine("Epson Started")
            hsWritelog("branelorMQTT Debug", "Epson Started")
            epsonPollingMilliseconds = 0
            While Not gShutdown
                Threading.Thread.Sleep(1000)
                If iDisconnect = 0 Then  ' Disconnect check
                    If Not bConnectedEpson Then
                        ConnectEpson()
                    Else
                        If epsonPollingMilliseconds >= iRefreshInterval Then
                            epsonPollingMilliseconds = 0
                            ReadEpsonState()
                        Else
                            epsonPollingMilliseconds += 1000
                        End If
                    End If
                End If
            End While
            Console.WriteLine("Epson Shutdown")
            hsWritelog("branelorMQTT Debug", "Epson Shutdown")
        Catch ex As Exception
            ' Any exception ends the loop for good; polling resumes only if StartEpsonThread runs
            ' again, directly or through EpsonBase.
            hsWritelogEx(PLUGIN_NAME, "StartEpsonThread", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a message to the Epson Projector. Uses a private SendQueue container to ensure they are serialized.
    ''' </summary>
    ''' <param name="sCommand">The command to be sent to epson</param>
    ''' <remarks></remarks>
    Private Sub SendTCPEpson(ByVal sCommand As String)
        ' Commands are dropped silently while the queue does not exist. The Set wakes the send
        ' thread if it is blocked on an empty queue.
        If Not EpsonSendQueue Is Nothing Then
            SyncLock EpsonSendQueue.SyncRoot
                EpsonSendQueue.Enqueue(sCommand)
            End SyncLock
            oEpsonSendQueueWaiting.Set()
        End If
    End Sub

    ''' <summary>
    ''' Consumer of the send queue and the only code that writes to the socket. For each command it
    ''' waits out an IMEVENT delay if one is open, waits for the reply to a previous query, sends
    ''' the command with NullSuffix, then waits up to about a minute for DecodeEpson to flag a
    ''' reply. As a result only one command is outstanding at a time.
    ''' </summary>
    Private Sub EpsonSendThread()
        Dim sCommand As String
        ' Starts far in the past so that, on the first pass, the elapsed time already exceeds 5000
        ' ms and the query wait loop ends at once.
        Dim dCommandSentTime As DateTime = New DateTime(2000, 1, 1)
        While Not gShutdown
            If bConnectedEpson Then
                ' A backlog of more than 15 is dropped in full rather than sent late; set commands
                ' waiting in it are lost too, while queries come back with the next poll.
                If EpsonSendQueue.Count > 15 Then
                    'Keep from building up too much lag!
                    SyncLock EpsonSendQueue.SyncRoot
                        EpsonSendQueue.Clear()
                    End SyncLock
                ElseIf EpsonSendQueue.Count > 0 Then

                    If epsonWaitToSend Then Threading.Thread.Sleep(500)

                    ' epsonLastCommandSent holds the previous command with its CR removed, so a ?
                    ' in it marks a query whose answer should arrive before the next send.
                    If InStr(epsonLastCommandSent, "?") > 0 Then
                        'Response Expected!
                        'Queries wait for the appropriate response to be received first!
                        Dim dWaitTime As TimeSpan = Now - dCommandSentTime
                        Dim dTime As TimeSpan = Now - epsonLastEpsonReceivedTime
                        ' Loops while nothing has been received since the last send (the last
                        ' receipt is older than the last send) and under 5 s have passed. For
                        ' example, sent 1.2 s ago and last received 3 s ago: 3000 > 1200 and 1200
                        ' < 5000, so it sleeps; once a reply arrives, the receipt age falls below
                        ' the send age and the wait ends.
                        While dTime.TotalMilliseconds > dWaitTime.TotalMilliseconds And dWaitTime.TotalMilliseconds < 5000
                            Threading.Thread.Sleep(100)
                            dWaitTime = Now - dCommandSentTime
                            dTime = Now - epsonLastEpsonReceivedTime
                        End While
                    End If
                    Try
                        SyncLock EpsonSendQueue.SyncRoot
                            ' Dequeued only after the waits, so commands queued meanwhile still go
                            ' out in arrival order.
                            sCommand = EpsonSendQueue.Dequeue
                        End SyncLock
                        ' Recorded before sending so that the next pass's query check sees this
                        ' command; only CR is stripped, and NullSuffix is never part of it.
                        epsonLastCommandSent = sCommand.Replace(vbCr, "")
                        Dim debug_out As String = Replace((Now.ToString & " Send " & epsonLastCommandSent & " QueueDept=" & EpsonSendQueue.Count.ToString & " Connected=" _
                                                           & bConnectedEpson.ToString & " LastReceivedTime " & epsonLastEpsonReceivedTime.ToString & " dCommandSentTime " _
                                                           & dCommandSentTime.ToString), vbCrLf, "\r\n")
                        hsWritelog("branelorMQTT Debug", debug_out)
                        ' The send time is stamped before Send so that the next query wait
                        ' measures from this moment.
                        dCommandSentTime = Now

                        ' Cleared before Send because DecodeEpson sets it from the client's event
                        ' thread while this thread sleeps.
                        bResponseReceived = False
                        tcpClientEpson.Send(sCommand & NullSuffix)

                        ' 0 To 60 gives 61 checks, the first made at once and each later one after
                        ' a one-second sleep. A command whose reply never contains a colon
                        ' therefore holds the queue for about 61 seconds, while a reply ends the
                        ' wait at the next check.
                        For i As Integer = 0 To 60
                            If bResponseReceived Then Exit For
                            Threading.Thread.Sleep(1000)
                        Next
                    Catch ex As Exception
                        hsWritelogEx("branelorMQTT Debug", "EpsonSendThread " & epsonLastCommandSent, ex)
                        ' A send error marks the link down, so the thread idles and
                        ' StartEpsonThread, if running, reconnects. The failed command is already
                        ' dequeued and is not retried.
                        bConnectedEpson = False
                    End Try
                End If
                ' Blocks only when the queue is empty; a Set from SendTCPEpson, including one made
                ' before this check, lets it continue.
                If EpsonSendQueue.Count = 0 AndAlso Not gShutdown Then
                    oEpsonSendQueueWaiting.WaitOne()
                End If
            Else
                ' While disconnected, queued commands stay where they are and are checked again
                ' each second; ConnectionAccepted clears them before queuing the connect string.
                Threading.Thread.Sleep(1000)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Stores one decoded reply value on the feature registered under this device's prefix and the
    ''' given endpoint. Unknown endpoints and reports with Accept False are ignored. Non-Number
    ''' reports keep the raw reply text, so PWR=01 stores "01" on the Power list, whose entries are
    ''' keyed by those codes.
    ''' </summary>
    Private Sub UpdateEpsonStatus(sEndPoint As String, sValue As String)
        Dim sTopic As String = "Epson/" + GetID + ":" + sEndPoint
        Dim report As New MqttReport
        If MQTTReceiveDictionary.TryGetValue(sTopic, report) Then
            If report.Accept Then
                ' A Number device's labelled reply (MUTE=ON) selects its entry, as its label is sent.
                Dim iEntry As Integer = report.VGPValue(sValue).HSValue
                If report.StatusType = StatusTypes.Number AndAlso iEntry <> -1 Then sValue = iEntry.ToString
                report.Payload = sValue
                report.LastDate = Now
                MqttAppModule.SetDeviceValueString(report)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Parses one received chunk. It is split on colons into pieces such as "PWR=01" with a
    ''' trailing CR, and each piece longer than three characters is split on = and dispatched by
    ''' name. An error in one piece is logged and the next piece is still handled, except after
    ''' SOURCELIST, which ends the whole message.
    ''' </summary>
    Private Sub DecodeEpson(sMessage As String)
        Console.WriteLine(Now.ToString & " Received " & sMessage)
        hsWritelog("branelorMQTT Debug", "Epson Received " & sMessage.Replace(vbCr, "|"))
        If sMessage = "" Then Exit Sub
        Dim sList As String() = sMessage.Split(":")
        ' Any colon yields at least two pieces, and the send thread takes that as the reply to its
        ' last command; "PWR=01" + CR + ":" splits into two pieces. A chunk without a colon sets
        ' the flag back to False.
        bResponseReceived = (sList.Length > 1)
        For Each s As String In sList ' s= "SOURCE=20" 
            ' Pieces of three or fewer characters, such as an empty piece or a lone CR, are
            ' skipped and do not refresh the receive time.
            If s <> "" AndAlso s.Length > 3 Then
                ' Refreshing this time is what ends the send thread's wait for a query reply.
                epsonLastEpsonReceivedTime = Now
                Try
                    Dim arr As String() = s.Split("=")
                    If s.StartsWith("SOURCELIST=") Then
                        ' sMessage = ":SOURCELIST=10 HDMI1 80 HDMI2 A0 HDMI3-4K:"
                        epsonSourceListReceived = True
                        ' Substring(11) drops the 11 characters of "SOURCELIST=", leaving the code
                        ' and name pairs for DefineSource; a code that is not hex throws there and
                        ' is logged by the Catch below.
                        DefineSource(s.Substring(11).Replace(":", ""))
                        Exit Sub
                    End If
                    ' Only CR is stripped. A piece without = has one element, so arr(1) throws in
                    ' the named cases and the error is logged.
                    arr(0) = arr(0).Replace(vbCr, "")
                    If arr.Length > 1 Then arr(1) = arr(1).Replace(vbCr, "")
                    Select Case arr(0)
                        Case "PWR"
                            UpdateEpsonStatus("Power", arr(1))
                        Case "MUTE"
                            UpdateEpsonStatus("Mute", arr(1))
                        Case "VOL"
                            UpdateEpsonStatus("Vol", arr(1))
                        Case "LAMP"
                            UpdateEpsonStatus("Lamp", arr(1))
                        Case "CMODE"
                            UpdateEpsonStatus("CMode", arr(1))
                        Case "SOURCE"
                            UpdateEpsonStatus("Source", arr(1))
                        Case "ASPECT"
                            UpdateEpsonStatus("Aspect", arr(1))

                        Case "SOURCELIST"
                            epsonSourceListReceived = True
                            DefineSource(arr(1))
                        Case "IMEVENT"
                            ' Acted on at most once per window of about two seconds, since
                            ' DateDiff counts whole seconds and must exceed 2. It holds sends back
                            ' by half a second through epsonWaitToSend, resets the poll counter
                            ' and hands a full status poll to Wait500MS on a pool thread, so the
                            ' receive path is not blocked by the sleep.
                            If DateDiff(DateInterval.Second, epsonIMEVENTdate, Now) > 2 Then
                                epsonIMEVENTdate = Now
                                epsonWaitToSend = True
                                epsonLastCommandSent = "IMEVENT?"
                                epsonPollingMilliseconds = 0
                                Threading.ThreadPool.QueueUserWorkItem(AddressOf Wait500MS)
                            End If
                        Case "ERR"
                            'sMessage = "ERR=00"
                            If arr(1) <> epsonLastErrorStatus Then
                                Dim iErrorNum As Integer = Integer.Parse(arr(1), Globalization.NumberStyles.HexNumber)
                                If iErrorNum > 0 AndAlso iErrorNum < arrError.Length Then hsWritelog(PLUGIN_NAME, "Epson Projector " & arrError(iErrorNum))
                            End If
                            epsonLastErrorStatus = arr(1)
                        Case Else
                            'We don't have a match.  Are we subscribed to it?
                            Dim sKey As String = "Epson/" + GetID + ":" + arr(0)
                            ' Endpoints the user subscribed under this device's prefix have their
                            ' value stored; this is how the EpsonPollList queries that
                            ' CommandEpson sets up come back.
                            If MQTTReceiveDictionary.ContainsKey(sKey) Then
                                UpdateEpsonStatus(arr(0), arr(1))
                            Else
                                hsWritelog("branelorMQTT Debug", "Epson response received for command " & arr(0) & " which is not recognized")
                            End If
                    End Select
                Catch ex As Exception
                    hsWritelogEx("branelorMQTT Debug", "DecodeEpson " & s, ex)
                End Try
            End If
        Next s

    End Sub


    Private Sub Wait500MS()
        'Because IMEvent said so
        Threading.Thread.Sleep(500)
        ' Reset again after the sleep so that a timed poll does not follow right after this one.
        epsonPollingMilliseconds = 0
        epsonWaitToSend = False
        ReadEpsonState()
    End Sub
    ''' <summary>
    ''' Takes a command and sends it to Epson Projector
    ''' </summary>
    ''' <param name="sEndPoint">Command Name</param>
    ''' <param name="nValue">The value to be sent</param>
    ''' <remarks></remarks>
    Public Sub CommandEpson(ByVal sEndPoint As String, ByVal nValue As Double, iRef As Integer)
        ' Turns a feature value into projector commands. Most cases queue the set command and then
        ' its query, so the reply updates the feature through DecodeEpson; Source starts
        ' GetEpsonSource instead. Two-digit codes come from Right("00" & Hex(n), 2): 5 gives "05",
        ' 160 gives "A0", and for values above 255 only the last two hex digits are kept.
        Try
            hsWritelog("branelorMQTT Debug", "CommandEpson " & sEndPoint & " to " & nValue.ToString)
            Dim sMessage As String = nValue.ToString
            Select Case sEndPoint
                Case "CMode"
                    Dim port As Integer = CInt(nValue)
                    Dim num As String = Right("00" & Hex(port), 2)
                    SendTCPEpson("CMODE " & num & vbCr)
                    SendTCPEpson("CMODE?" & vbCr)

                Case "Power"
                    Dim num As String
                    ' Integer.MaxValue is the On button value that UpdateHS builds for the Power
                    ' feature; any other value, the list codes 0 to 5 included, sends OFF.
                    If nValue = 2147483647 Then num = "ON" Else num = "OFF"
                    SendTCPEpson("PWR " & num & vbCr)
                    SendTCPEpson("PWR?" & vbCr)

                Case "Aspect"
                    Dim port As Integer = CInt(nValue)
                    Dim num As String = Right("00" & Hex(port), 2)
                    SendTCPEpson("ASPECT " & num & vbCr)
                    SendTCPEpson("ASPECT?" & vbCr)

                Case "Source"
                    ' Only 0 to 255 fit in two hex digits. No SOURCE? is queued here;
                    ' GetEpsonSource instead asks once a second until the value changes, for up to
                    ' 15 seconds.
                    If nValue >= 0 AndAlso nValue < 256 Then
                        Dim port As Integer = CInt(nValue)
                        Dim num As String = Right("00" & Hex(port), 2)
                        SendTCPEpson("SOURCE " & num & vbCr)
                        Threading.ThreadPool.QueueUserWorkItem(AddressOf GetEpsonSource)
                    Else
                        hsWritelog("branelorMQTT Debug", "Epson Source " & nValue.ToString & " is out of range 0 to 255")
                    End If

                Case "Volume"
                    ' The accepted range matches the 32 Vol entries, 0 to 31, that UpdateHS
                    ' creates; 20 goes out as "VOL 14".
                    If nValue >= 0 AndAlso nValue < 32 Then
                        Dim port As Integer = CInt(nValue)
                        Dim num As String = Right("00" & Hex(port), 2)
                        SendTCPEpson("VOL " & num & vbCr)
                        SendTCPEpson("VOL?" & vbCr)
                    Else
                        hsWritelog("branelorMQTT Debug", "Epson Volume " & nValue.ToString & " is out of range 0 to 31")
                    End If
                Case "Mute"
                    Dim num As String
                    ' Only exactly 1 sends ON, matching the Mute graphics that UpdateHS places at
                    ' values 0 and 1.
                    If nValue = 1 Then num = "ON" Else num = "OFF"
                    SendTCPEpson("MUTE " & num & vbCr)
                    SendTCPEpson("MUTE?" & vbCr)
                Case "Connection"
                    ' Integer.MinValue is the Disconnect control's value. The INI entry keeps the
                    ' poll setting and appends ;1 or ;0, so poll "30" is saved as "30;1" in quotes
                    ' under the unsplit host key. The feature is then set to the requested value
                    ' directly, because no projector reply confirms it.
                    If nValue = -2147483648 Then
                        iDisconnect = 1
                        hs.SaveINISetting("EPSON", sHostRaw, """" & sPoll & ";1""", MQTT_INI_FILE)
                        DisConnectEpson()
                    Else
                        iDisconnect = 0
                        hs.SaveINISetting("EPSON", sHostRaw, """" & sPoll & ";0""", MQTT_INI_FILE)
                        ConnectEpson()
                    End If
                    hs.UpdateFeatureValueByRef(iRef, nValue)
                Case Else
                    'We don't have a match.  Are we subscribed to it?
                    Dim sKey As String = "Epson/" + GetID + ":" + sEndPoint
                    If MQTTReceiveDictionary.ContainsKey(sKey) Then
                        'The Epson Does not respond immediatly to returning the state after a command is sent, so we need to poll it for it.
                        If Not EpsonPollList.Contains(sEndPoint) Then EpsonPollList.Add(sEndPoint)

                        Dim report As MqttReport = MQTTReceiveDictionary(sKey)
                        ' The value encoding depends on the report: Text sends the decimal number,
                        ' Number sends the label of the status control at that value, and anything
                        ' else sends two hex digits. For example, 10 goes out as "10" for Text and
                        ' "0A" otherwise.
                        Dim iValueInt As Integer = CInt(nValue)
                        Dim sCommand As String = Right("00" & Hex(iValueInt), 2)
                        If report.StatusType = StatusTypes.Text Then
                            sCommand = iValueInt.ToString
                        ElseIf report.StatusType = StatusTypes.Number Then
                            sCommand = hs.GetStatusControlForValue(report.Ref, iValueInt).Label
                        End If
                        SendTCPEpson(sEndPoint & " " & sCommand & vbCr)
                        SendTCPEpson(sEndPoint & "?" & vbCr)
                    Else
                        hsWritelog("branelorMQTT Debug", "Epson Command " & sEndPoint & " is not recognized")
                    End If
            End Select
        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "CommandEpson " & sEndPoint & " to " & nValue.ToString, ex)
        End Try

    End Sub

    Public ReadOnly Property GetHost As String
        Get
            Return sHost
        End Get
    End Property
    Public ReadOnly Property GetID As String
        Get
            Return sID
        End Get
    End Property

    '*************************************************************************
    Private Sub GetEpsonSource()
        'Epson does not respond immediatly to returning the state after a command is sent, so we need to poll it for it.
        'We monitor the the Projector Source setting
        'Each second while Source is unchanged we ask for it again, max of 15 seconds.
        Dim sSearchKey As String = "Epson/" + GetID
        Dim iRef As Integer = -1
        Dim nValue As Integer = 0
        Dim report As New MqttReport
        If MQTTReceiveDictionary.TryGetValue(sSearchKey + ":" + "Source", report) Then
            iRef = report.Ref
            nValue = hs.GetPropertyByRef(iRef, EProperty.Value)
        End If
        For i As Integer = 1 To 15
            Threading.Thread.Sleep(1000)
            ' The baseline is the value from before the change took effect, so any difference ends
            ' the loop, even one that does not match the requested source; a value still unchanged
            ' after 15 tries just stops the queries.
            If CInt(hs.GetPropertyByRef(iRef, EProperty.Value)) <> nValue Then
                'We are complete Source Value Changed
                Exit For
            Else
                SendTCPEpson("SOURCE?" & vbCr)
            End If
        Next
    End Sub

    ''' <summary>
    ''' This reads the current settings of the projector for update of HomeSeer
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ReadEpsonState()

        ' Queues seven fixed queries, one query per EpsonPollList endpoint and, until a list has
        ' arrived, SOURCELIST?; nothing is queued while disconnected. The send thread clears the
        ' queue once more than 15 are waiting, so eight or more polled endpoints (nine once
        ' SOURCELIST has arrived) make 16 or more commands in a single pass.
        Try
            If bConnectedEpson Then
                SendTCPEpson("PWR?" & vbCr)
                SendTCPEpson("SOURCE?" & vbCr)
                SendTCPEpson("ASPECT?" & vbCr)
                SendTCPEpson("CMODE?" & vbCr)
                SendTCPEpson("MUTE?" & vbCr)
                SendTCPEpson("LAMP?" & vbCr)
                SendTCPEpson("ERR?" & vbCr)
                'We can also ask for various other item (like various settings) that don't repsond on change but we will subscribe to.
                For Each sCommand As String In EpsonPollList
                    SendTCPEpson(sCommand & "?" & vbCr)
                Next
                If Not epsonSourceListReceived Then
                    SendTCPEpson("SOURCELIST?" & vbCr)
                End If
            End If
        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "ReadEpsonState", ex)
        End Try

    End Sub
    ''' <summary>
    ''' Returns the ref stored under the bare device prefix when HomeSeer still has it. A stored ref
    ''' that no longer exists is removed from the dictionary, and in either missing case NewParent
    ''' supplies a parent for that topic.
    ''' </summary>
    Private Function FindEpsonParent(sTopic As String) As Integer
        Dim report As New MqttReport
        If MQTTReceiveDictionary.TryGetValue(sTopic, report) Then
            Dim iRef As Integer = report.Ref

            If hs.DoesRefExist(iRef) Then
                Return iRef
            Else
                MQTTReceiveDictionaryRemove(sTopic)
            End If
        End If
        Return NewParent(sTopic)
    End Function

    '*************************************************************************
    Private Sub DefineSource(sSourceList As String)
        'Process Epson Source List Values, example "20 TUNER 30 HDMI1"  of course could be more than two input they could be named anything
        If sSourceList = "" Then Exit Sub
        ' Split on single spaces, so tokens must alternate code and name; "10 HDMI1 80 HDMI2"
        ' gives four tokens, with hex codes 16 and 128.
        Dim sSource As String() = sSourceList.Split(" ")

        If sSource.Length Mod 2 <> 0 Then Exit Sub 'If it is not an even number TCP must be mis-reported or remnant from prior TCP command or response
        Dim sourceValues As Double()
        ' The upper bound is half the token count minus one, so 4 tokens give ReDim (1), which is
        ' two slots, one per pair.
        ReDim sourceValues(CInt(sSource.Length / 2 - 1))

        Dim sDevice As String = "Epson/" + GetID
        Dim sEndPoint As String = "Source"
        Dim report As New MqttReport
        Dim iRef As Integer = -1
        Dim sImagePath As String = "images/HomeSeer/status/"
        ' Only an existing Source feature is rebuilt; without one the list is ignored.
        If MQTTReceiveDictionary.TryGetValue(sDevice + ":" + sEndPoint, report) Then
            iRef = report.Ref
            With report
                .StatusType = StatusTypes.List
                ' The built-in input list from UpdateHS is replaced by the projector's own
                ' entries, each keyed by its hex code with the decimal code as value.
                .ClearVGP()
                For i As Integer = 0 To sSource.Length - 1 Step 2
                    Dim Source As String = sSource(i)
                    Dim SourceName As String = sSource(i + 1)
                    ' A code that is not hex throws here, leaving the entries cleared, partly
                    ' rebuilt and unsaved; DecodeEpson's Catch logs it.
                    Dim idNum As Integer = Integer.Parse(Source, Globalization.NumberStyles.HexNumber)
                    sourceValues(CInt(i / 2)) = idNum
                    Dim vgpItem As New VGPItem
                    vgpItem.MQTTKey = Source
                    vgpItem.HSValue = idNum
                    vgpItem.HSControl = SourceName
                    vgpItem.HSStatus = SourceName
                    .AddVGP(vgpItem)
                Next
            End With
            ' The report is saved, then the old status controls and graphics are cleared before
            ' UpdateDeviceProperties runs and one record.png graphic is added per code.
            SaveReceive(report)
            hs.ClearStatusControlsByRef(iRef)
            hs.ClearStatusGraphicsByRef(iRef)

            UpdateDeviceProperties(report, False)
            For Each i As Double In sourceValues
                hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sImagePath + "record.png", i, ""))
            Next

        End If


    End Sub


    ''' <summary>
    ''' Creates any missing features for this projector under a shared parent found by
    ''' FindEpsonParent and leaves existing ones untouched, so running it again only fills gaps.
    ''' Each block follows one order: build the report, take a ref from UseNextVirtualDevice,
    ''' register the report in both dictionaries, save it, apply properties, then adjust graphics,
    ''' controls and device type.
    ''' </summary>
    Private Sub UpdateHS()
        If bBusyCreatingDevices Then Exit Sub
        Try
            bBusyCreatingDevices = True

            Dim report As New MqttReport
            Dim sDevice As String = "Epson/" + GetID
            ' Device names use @ in place of /, so ID "name" gives names such as
            ' "Epson@name-Power".
            Dim sdevice_noslash As String = sDevice.Replace("/", "@")
            Dim sImagePath As String = "images/HomeSeer/status/"
            Dim sEndPoint As String = "Connection"
            Dim iParent As Integer
            Dim Ref As Integer
            If Not MQTTReceiveDictionary.TryGetValue(sDevice + ":" + sEndPoint, report) Then
                report = New MqttReport()
                With report
                    .Init()
                    .Accept = True
                    .Payload = ""
                    .PluginDevice = 1
                    .Topic = sDevice + "/set"
                    .StatusType = StatusTypes.Number
                    .Source = sDevice + ":" + sEndPoint
                    .VgpMax = 2
                    Dim vgpItem As New VGPItem
                    vgpItem.MQTTKey = "Disconnected"
                    ' The two entries sit at the Integer extremes, MinValue for Disconnected and
                    ' MaxValue for Connected; the connection handlers, the constructor and
                    ' CommandEpson write exactly these values.
                    vgpItem.HSValue = Integer.MinValue
                    vgpItem.HSControl = "Disconnect"
                    vgpItem.HSStatus = "Disconnected"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "Connected"
                    vgpItem.HSValue = Integer.MaxValue
                    vgpItem.HSControl = "Connect"
                    vgpItem.HSStatus = "Connected"
                    report.AddVGP(vgpItem)
                    .Misc = (DEFAULTMISC Or EnumMisc.ShowValues)
                    iParent = FindEpsonParent(sDevice)
                    Ref = UseNextVirtualDevice(sdevice_noslash + "-" + sEndPoint, sDevice, "EPSON", iParent, False)
                    .Ref = Ref
                End With
                MQTTReceiveDictionaryAdd(report.Source, report)
                AddToMQTTRefDictionary(Ref, report.Source)
                SaveReceive(report)
                UpdateDeviceProperties(report, False)
                'Tweak the status values
                Dim ImageFile As String() = New String() {"valveclosed.png", "valveopen.png"}
                Dim Caption As String() = New String() {"Disconnected", "Connected"}
                Dim targetValue As Double() = New Double() {-2147483648, 2147483647}
                Dim colSC As Controls.StatusControlCollection
                colSC = hs.GetStatusControlCollectionByRef(Ref)
                For x As Integer = 0 To ImageFile.Length - 1
                    hs.AddStatusGraphicToFeature(Ref, New StatusGraphic(sImagePath + ImageFile(x), targetValue(x), Caption(x)))
                Next
                '
                Dim devTI As New HomeSeer.PluginSdk.Devices.Identification.TypeInfo
                devTI.ApiType = HomeSeer.PluginSdk.Devices.Identification.EApiType.Feature
                devTI.Type = 17
                devTI.SubTypeDescription = "Connection"
                devTI.SubType = 0
                hs.UpdatePropertyByRef(Ref, EProperty.DeviceType, devTI)

                devTI = New HomeSeer.PluginSdk.Devices.Identification.TypeInfo
                devTI.ApiType = HomeSeer.PluginSdk.Devices.Identification.EApiType.Device
                devTI.Type = 0
                devTI.SubType = 0
                devTI.SubTypeDescription = "Projector Root"
                ' The parent's device type is set here, so it is only updated when the Connection
                ' feature is first created.
                hs.UpdatePropertyByRef(iParent, EProperty.DeviceType, devTI)
            End If
            'Epson/192.168.1.185:  22202/Power"
            'IMPORTANT, the device Interface must match the name of device replace / with @ like this
            'interface="EPSON" Epson@192.168.1.1  The interface and device name must be the same.  This will do that.

            '****************************************************************************************************************************************
            sEndPoint = "Power"
            If Not MQTTReceiveDictionary.TryGetValue(sDevice + ":" + sEndPoint, report) Then
                report = New MqttReport()
                With report
                    .Init()
                    .Accept = True
                    .Payload = ""
                    .PluginDevice = 1
                    .Topic = sDevice + "/set"
                    .StatusType = StatusTypes.List
                    .Source = sDevice + ":" + sEndPoint
                    Dim arr As Double() = New Double() {0, 1, 2, 3, 4, 5, -2147483648, 2147483647}
                    ' VgpMax counts only the six reply codes; the last two values in arr are the
                    ' Off and On button targets, which get graphics but no entries.
                    .VgpMax = arr.Length - 2
                    Dim vgpItem As New VGPItem
                    vgpItem.MQTTKey = "00"
                    vgpItem.HSValue = 0
                    vgpItem.HSControl = "Standby"
                    vgpItem.HSStatus = "Standby"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "01"
                    vgpItem.HSValue = 1
                    vgpItem.HSControl = "Power-On"
                    vgpItem.HSStatus = "Power-On"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "02"
                    vgpItem.HSValue = 2
                    vgpItem.HSControl = "Warm-Up"
                    vgpItem.HSStatus = "Warm-Up"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "03"
                    vgpItem.HSValue = 3
                    vgpItem.HSControl = "Cooling-Down"
                    vgpItem.HSStatus = "Cooling-Down"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "04"
                    vgpItem.HSValue = 4
                    vgpItem.HSControl = "Standby-Network"
                    vgpItem.HSStatus = "Standby-Network"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "05"
                    vgpItem.HSValue = 5
                    vgpItem.HSControl = "Standby-Abnormal"
                    vgpItem.HSStatus = "Standby-Abnormal"
                    report.AddVGP(vgpItem)

                    .Misc = (DEFAULTMISC Or EnumMisc.ShowValues)
                    iParent = FindEpsonParent(sDevice)
                    Ref = UseNextVirtualDevice(sdevice_noslash + "-" + sEndPoint, sDevice, "EPSON", iParent, False)
                    .Ref = Ref
                    MQTTReceiveDictionaryAdd(report.Source, report)
                    AddToMQTTRefDictionary(Ref, report.Source)
                    SaveReceive(report)
                    UpdateDeviceProperties(report, False)
                    ' The default controls are replaced by two buttons at Integer.MinValue and
                    ' MaxValue, the values that CommandEpson's Power case turns into PWR OFF and
                    ' PWR ON.
                    hs.ClearStatusControlsByRef(Ref) ' We are using the default status createing but are going to substitute for on off control
                    Dim targetValue As Double() = New Double() {-2147483648, 2147483647}
                    Dim CurrentStatus As String() = New String() {"OFF", "ON"}
                    Dim controlUse As Controls.EControlUse() = New Controls.EControlUse() {Controls.EControlUse.Off, Controls.EControlUse.On}
                    For t As Integer = 0 To targetValue.Length - 1
                        Dim ctrl As New Controls.StatusControl(Controls.EControlType.Button)
                        ctrl.ControlUse = controlUse(t)
                        ctrl.IsRange = False
                        ctrl.TargetValue = targetValue(t)
                        ctrl.Label = CurrentStatus(t)
                        hs.AddStatusControlToFeature(Ref, ctrl)
                    Next
                    'Tweak the status values
                    Dim caption As String() = New String() {"Standby", "Power-On", "Warm-Up", "Cooling-Down", "Standby-Network", "Standby-Abnormal", "Off", "On"}
                    Dim Image As String() = New String() {"off.gif", "on.gif", "on.gif", "on.gif", "off.gif", "off.gif", "off.gif", "on.gif"}
                    Dim colSC As Controls.StatusControlCollection
                    colSC = hs.GetStatusControlCollectionByRef(Ref)
                    For x As Integer = 0 To Image.Length - 1
                        ' arr, caption and Image are paired by index, so the three arrays must
                        ' keep the same length, eight each.
                        hs.AddStatusGraphicToFeature(Ref, New StatusGraphic(sImagePath + Image(x), arr(x), caption(x)))
                    Next
                    Dim devTI As New HomeSeer.PluginSdk.Devices.Identification.TypeInfo
                    devTI.ApiType = HomeSeer.PluginSdk.Devices.Identification.EApiType.Feature
                    devTI.Type = 0
                    devTI.SubType = 0
                    devTI.SubTypeDescription = "Power"
                    hs.UpdatePropertyByRef(Ref, EProperty.DeviceType, devTI)
                End With
            End If

            Dim CurrentStatusValue As String = "1"
            CurrentStatusValue = "0"

            If Not MQTTReceiveDictionary.TryGetValue(sDevice + ":" + sEndPoint, report) Then
                report = New MqttReport()
                With report
                    .Init()
                    .Accept = True
                    .Payload = CurrentStatusValue
                    .PluginDevice = 1
                    .Topic = sDevice + "/set"
                    .StatusType = StatusTypes.Number
                    .Source = sDevice + ":" + sEndPoint
                    .VgpMax = 2
                    .AddVGPNew("Off", "", "")
                    .AddVGPNew("On", "", "")
                    .Misc = (DEFAULTMISC Or EnumMisc.ShowValues)
                    iParent = FindEpsonParent(sDevice)
                    Ref = UseNextVirtualDevice(sdevice_noslash + "-" + sEndPoint, sDevice, "EPSON", iParent, False)
                    .Ref = Ref
                End With
                MQTTReceiveDictionaryAdd(report.Source, report)
                AddToMQTTRefDictionary(Ref, report.Source)
                SaveReceive(report)
                UpdateDeviceProperties(report, False)
                'Tweak the status values
                Dim Image As String() = New String() {"off.gif", "on.gif"}
                For x As Integer = 0 To Image.Length - 1
                    hs.AddStatusGraphicToFeature(Ref, New StatusGraphic(sImagePath + Image(x), x, ""))
                Next
            End If

            sEndPoint = "Source"
            If Not MQTTReceiveDictionary.TryGetValue(sDevice + ":" + sEndPoint, report) Then
                report = New MqttReport()
                With report
                    .Init()
                    .Accept = True
                    .Payload = CurrentStatusValue
                    .PluginDevice = 1
                    .Topic = sDevice + "/set"
                    .StatusType = StatusTypes.List
                    .Source = sDevice + ":" + sEndPoint
                    ' Entries map the hex code the projector reports to its decimal value, for
                    ' example "A0" to 160, and DefineSource replaces them once a SOURCELIST reply
                    ' arrives. arr drives only the graphics, one record.png per value it lists.
                    Dim arr As Double() = New Double() {16, 32, 48, 64, 80, 96, 160, 176, 192, 208}
                    .VgpMax = arr.Length
                    Dim vgpItem As New VGPItem
                    vgpItem.MQTTKey = "10"
                    vgpItem.HSValue = 16
                    vgpItem.HSControl = "Input-1"
                    vgpItem.HSStatus = "Input-1"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "20"
                    vgpItem.HSValue = 32
                    vgpItem.HSControl = "Input-2"
                    vgpItem.HSStatus = "Input-2"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "30"
                    vgpItem.HSValue = 48
                    vgpItem.HSControl = "Input-3/DVI/HDMI"
                    vgpItem.HSStatus = "Input-3/DVI/HDMI"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "40"
                    vgpItem.HSValue = 64
                    vgpItem.HSControl = "Video"
                    vgpItem.HSStatus = "Video"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "50"
                    vgpItem.HSValue = 80
                    vgpItem.HSControl = "EasyMP"
                    vgpItem.HSStatus = "EasyMP"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "60"
                    vgpItem.HSValue = 96
                    vgpItem.HSControl = "Extended-Video-Source"
                    vgpItem.HSStatus = "Extended-Video-Source"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "70"
                    vgpItem.HSValue = 112
                    vgpItem.HSControl = "HDBaseT"
                    vgpItem.HSStatus = "HDBaseT"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "A0"
                    vgpItem.HSValue = 160
                    vgpItem.HSControl = "Extended-DVI/HDMI"
                    vgpItem.HSStatus = "Extended-DVI/HDMI"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "B0"
                    vgpItem.HSValue = 176
                    vgpItem.HSControl = "Input-4"
                    vgpItem.HSStatus = "Input-4"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "C0"
                    vgpItem.HSValue = 192
                    vgpItem.HSControl = "Input-5"
                    vgpItem.HSStatus = "Input-5"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "D0"
                    vgpItem.HSValue = 208
                    vgpItem.HSControl = "Extended-HDMI"
                    vgpItem.HSStatus = "Extended-HDMI"
                    report.AddVGP(vgpItem)
                    .Misc = (DEFAULTMISC Or EnumMisc.ShowValues)
                    iParent = FindEpsonParent(sDevice)
                    Ref = UseNextVirtualDevice(sdevice_noslash + "-" + sEndPoint, sDevice, "EPSON", iParent, False)
                    .Ref = Ref
                    MQTTReceiveDictionaryAdd(report.Source, report)
                    AddToMQTTRefDictionary(Ref, report.Source)
                    SaveReceive(report)
                    UpdateDeviceProperties(report, False)
                    Dim CurrentStatus As String() = New String() {"record.png"}
                    Dim controlUse As Controls.EControlUse() = New Controls.EControlUse(0) {}
                    For iList As Integer = 0 To arr.Length - 1
                        hs.AddStatusGraphicToFeature(Ref, New StatusGraphic(sImagePath + CurrentStatus(0), arr(iList), ""))
                    Next
                    Dim devTI As New HomeSeer.PluginSdk.Devices.Identification.TypeInfo
                    devTI.ApiType = HomeSeer.PluginSdk.Devices.Identification.EApiType.Feature
                    devTI.Type = 0
                    devTI.SubType = 0
                    devTI.SubTypeDescription = "Source"
                    hs.UpdatePropertyByRef(Ref, EProperty.DeviceType, devTI)
                End With
            End If

            sEndPoint = "Aspect"
            If Not MQTTReceiveDictionary.TryGetValue(sDevice + ":" + sEndPoint, report) Then
                report = New MqttReport()
                With report
                    .Init()
                    .Accept = True
                    .Payload = CurrentStatusValue
                    .PluginDevice = 1
                    .Topic = sDevice + "/set"
                    .StatusType = StatusTypes.List
                    .Source = sDevice + ":" + sEndPoint
                    ' Same scheme as Source: "12" is 18 and "21" is 33. CommandEpson sends the
                    ' value back as two hex digits, so 33 goes out as "ASPECT 21".
                    Dim arr As Double() = New Double() {16, 18, 32, 33, 34, 48, 64, 80, 96, 112, 128, 144}
                    .VgpMax = arr.Length
                    Dim vgpItem As New VGPItem
                    vgpItem.MQTTKey = "10"
                    vgpItem.HSValue = 16
                    vgpItem.HSControl = "4:3"
                    vgpItem.HSStatus = "4:3"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "12"
                    vgpItem.HSValue = 18
                    vgpItem.HSControl = "Zoom-4:3"
                    vgpItem.HSStatus = "Zoom-4:3"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "20"
                    vgpItem.HSValue = 32
                    vgpItem.HSControl = "16:9"
                    vgpItem.HSStatus = "16:9"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "21"
                    vgpItem.HSValue = 33
                    vgpItem.HSControl = "16:9-Up"
                    vgpItem.HSStatus = "16:9-Up"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "22"
                    vgpItem.HSValue = 34
                    vgpItem.HSControl = "16:9-Down"
                    vgpItem.HSStatus = "16:9-Down"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "00 30"
                    vgpItem.HSValue = 48
                    vgpItem.HSControl = "Auto"
                    vgpItem.HSStatus = "Auto"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "40"
                    vgpItem.HSValue = 64
                    vgpItem.HSControl = "Full"
                    vgpItem.HSStatus = "Full"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "50"
                    vgpItem.HSValue = 80
                    vgpItem.HSControl = "Zoom"
                    vgpItem.HSStatus = "Zoom"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "60"
                    vgpItem.HSValue = 96
                    vgpItem.HSControl = "Through-Real"
                    vgpItem.HSStatus = "Through-Real"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "70"
                    vgpItem.HSValue = 112
                    vgpItem.HSControl = "Something"
                    vgpItem.HSStatus = "Something"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "80"
                    vgpItem.HSValue = 128
                    vgpItem.HSControl = "Anamorphic-Wide"
                    vgpItem.HSStatus = "Anamorphic-Wide"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "90"
                    vgpItem.HSValue = 144
                    vgpItem.HSControl = "Horizontal Squeeze"
                    vgpItem.HSStatus = "Horizontal Squeeze"
                    report.AddVGP(vgpItem)

                    .Misc = (DEFAULTMISC Or EnumMisc.ShowValues)
                    iParent = FindEpsonParent(sDevice)
                    Ref = UseNextVirtualDevice(sdevice_noslash + "-" + sEndPoint, sDevice, "EPSON", iParent, False)
                    .Ref = Ref

                    MQTTReceiveDictionaryAdd(report.Source, report)
                    AddToMQTTRefDictionary(Ref, report.Source)
                    SaveReceive(report)
                    UpdateDeviceProperties(report, False)
                    Dim CurrentStatus As String() = New String() {"stop.png"}
                    Dim controlUse As Controls.EControlUse() = New Controls.EControlUse(0) {}
                    For iList As Integer = 0 To arr.Length - 1
                        hs.AddStatusGraphicToFeature(Ref, New StatusGraphic(sImagePath + CurrentStatus(0), arr(iList), ""))
                    Next
                    Dim devTI As New HomeSeer.PluginSdk.Devices.Identification.TypeInfo
                    devTI.ApiType = HomeSeer.PluginSdk.Devices.Identification.EApiType.Feature
                    devTI.Type = 0
                    devTI.SubType = 0
                    devTI.SubTypeDescription = "Aspect Ratio"
                    hs.UpdatePropertyByRef(Ref, EProperty.DeviceType, devTI)
                End With
            End If

            sEndPoint = "CMode"
            If Not MQTTReceiveDictionary.TryGetValue(sDevice + ":" + sEndPoint, report) Then
                report = New MqttReport()
                With report
                    .Init()
                    .Accept = True
                    .Payload = CurrentStatusValue
                    .PluginDevice = 1
                    .Topic = sDevice + "/set"
                    .StatusType = StatusTypes.List
                    .Source = sDevice + ":" + sEndPoint
                    ' Keys such as "0C" (12) and "23" (35) are hex codes, and CommandEpson sends
                    ' the chosen value back as two hex digits.
                    Dim arr As Double() = New Double() {1, 2, 3, 4, 5, 6, 7, 8, 12, 15, 16, 17, 18, 20, 21, 35}
                    .VgpMax = arr.Length
                    Dim vgpItem As New VGPItem
                    vgpItem.MQTTKey = "01"
                    vgpItem.HSValue = 1
                    vgpItem.HSControl = "sRGB"
                    vgpItem.HSStatus = "sRGB"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "02"
                    vgpItem.HSValue = 2
                    vgpItem.HSControl = "Normal"
                    vgpItem.HSStatus = "Normal"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "03"
                    vgpItem.HSValue = 3
                    vgpItem.HSControl = "Meeting-Presentation2"
                    vgpItem.HSStatus = "Meeting-Presentation2"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "04"
                    vgpItem.HSValue = 4
                    vgpItem.HSControl = "Presentation"
                    vgpItem.HSStatus = "Presentation"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "05"
                    vgpItem.HSValue = 5
                    vgpItem.HSControl = "Theatre"
                    vgpItem.HSStatus = "Theatre"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "06"
                    vgpItem.HSValue = 6
                    vgpItem.HSControl = "Game-LivingRoom-Dynamic"
                    vgpItem.HSStatus = "Game-LivingRoom-Dynamic"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "07"
                    vgpItem.HSValue = 7
                    vgpItem.HSControl = "Natural"
                    vgpItem.HSStatus = "Natural"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "08"
                    vgpItem.HSValue = 8
                    vgpItem.HSControl = "Dynamic-Sports"
                    vgpItem.HSStatus = "Dynamic-Sports"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "0C"
                    vgpItem.HSValue = 12
                    vgpItem.HSControl = "Bright-Cimema"
                    vgpItem.HSStatus = "Bright-Cimema"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "0F"
                    vgpItem.HSValue = 15
                    vgpItem.HSControl = "DICOM"
                    vgpItem.HSStatus = "DICOM"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "10"
                    vgpItem.HSValue = 16
                    vgpItem.HSControl = "Custom"
                    vgpItem.HSStatus = "Custom"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "11"
                    vgpItem.HSValue = 17
                    vgpItem.HSControl = "BlackBoard"
                    vgpItem.HSStatus = "BlackBoard"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "12"
                    vgpItem.HSValue = 18
                    vgpItem.HSControl = "WhiteBoard"
                    vgpItem.HSStatus = "WhiteBoard"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "14"
                    vgpItem.HSValue = 20
                    vgpItem.HSControl = "Photo"
                    vgpItem.HSStatus = "Photo"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "15"
                    vgpItem.HSValue = 21
                    vgpItem.HSControl = "Cinema"
                    vgpItem.HSStatus = "Cinema"
                    report.AddVGP(vgpItem)
                    vgpItem = New VGPItem
                    vgpItem.MQTTKey = "23"
                    vgpItem.HSValue = 35
                    vgpItem.HSControl = "Vivid"
                    vgpItem.HSStatus = "Vivid"
                    report.AddVGP(vgpItem)

                    .Misc = (DEFAULTMISC Or EnumMisc.ShowValues)
                    iParent = FindEpsonParent(sDevice)
                    Ref = UseNextVirtualDevice(sdevice_noslash + "-" + sEndPoint, sDevice, "EPSON", iParent, False)
                    .Ref = Ref
                    MQTTReceiveDictionaryAdd(report.Source, report)
                    AddToMQTTRefDictionary(Ref, report.Source)
                    SaveReceive(report)
                    UpdateDeviceProperties(report, False)
                    Dim CurrentStatus As String() = New String() {"partitionbusy.png"}
                    For iList As Integer = 0 To arr.Length - 1
                        hs.AddStatusGraphicToFeature(Ref, New StatusGraphic(sImagePath + CurrentStatus(0), arr(iList), ""))
                    Next
                End With
            End If

            sEndPoint = "Mute"
            If Not MQTTReceiveDictionary.TryGetValue(sDevice + ":" + sEndPoint, report) Then
                report = New MqttReport()
                With report
                    .Init()
                    .Accept = True
                    .Payload = CurrentStatusValue
                    .PluginDevice = 1
                    .Topic = sDevice + "/set"
                    .StatusType = StatusTypes.Number
                    .Source = sDevice + ":" + sEndPoint
                    .VgpMax = 2
                    ' The keys are the reply texts OFF and ON, in that order, and the two graphics
                    ' below sit at 0 and 1 to match CommandEpson, which sends ON only for 1.
                    .AddVGPNew("OFF", "Unmuted", "Unmute")
                    .AddVGPNew("ON", "Muted", "Mute")
                    .Misc = (DEFAULTMISC Or EnumMisc.ShowValues)
                    iParent = FindEpsonParent(sDevice)
                    Ref = UseNextVirtualDevice(sdevice_noslash + "-" + sEndPoint, sDevice, "EPSON", iParent, False)
                    .Ref = Ref
                End With
                MQTTReceiveDictionaryAdd(report.Source, report)
                AddToMQTTRefDictionary(Ref, report.Source)
                SaveReceive(report)
                UpdateDeviceProperties(report, False)
                'Tweak the status values
                Dim Image As String() = New String() {"volumeup.png", "mute.png"}
                Dim caption As String() = New String() {"Unmuted", "Muted"}
                For x As Integer = 0 To Image.Length - 1
                    hs.AddStatusGraphicToFeature(Ref, New StatusGraphic(sImagePath + Image(x), x, caption(x)))
                Next
            End If

            sEndPoint = "Vol"
            If MQTTReceiveDictionary.TryGetValue(sDevice + ":" + sEndPoint, report) Then
                If MQTTReceiveDictionary.TryGetValue(sDevice + ":" + sEndPoint, report) Then
                    Dim myRef As Integer = report.Ref
                    If report.Accept Then
                    End If
                End If
            Else
                report = New MqttReport()
                With report
                    .Init()
                    .Accept = True
                    .Payload = CurrentStatusValue
                    .PluginDevice = 1
                    .Topic = sDevice + "/set"
                    .StatusType = StatusTypes.List
                    .Source = sDevice + ":" + sEndPoint
                    .Misc = (DEFAULTMISC Or EnumMisc.ShowValues)
                    ' 32 entries for levels 0 to 31, the range CommandEpson accepts, each with one
                    ' volumedown.png graphic.
                    .VgpMax = 32
                    For i As Integer = 0 To 31
                        .AddVGPNew(i.ToString, i.ToString, "")
                    Next
                    iParent = FindEpsonParent(sDevice)
                    Ref = UseNextVirtualDevice(sdevice_noslash + "-" + sEndPoint, sDevice, "EPSON", iParent, False)
                    .Ref = Ref
                End With
                MQTTReceiveDictionaryAdd(report.Source, report)
                AddToMQTTRefDictionary(Ref, report.Source)
                SaveReceive(report)
                UpdateDeviceProperties(report, False)
                Dim Image As String() = New String() {"volumedown.png"}
                For x As Integer = 0 To 31
                    hs.AddStatusGraphicToFeature(Ref, New StatusGraphic(sImagePath + Image(0), x, ""))
                Next
                Dim devTI As New HomeSeer.PluginSdk.Devices.Identification.TypeInfo
                devTI.ApiType = HomeSeer.PluginSdk.Devices.Identification.EApiType.Feature
                devTI.Type = 32
                devTI.SubType = 4
                hs.UpdatePropertyByRef(Ref, EProperty.DeviceType, devTI)
            End If
            sEndPoint = "Lamp"
            ' A Text feature with an empty topic instead of the /set topic the other features use;
            ' LAMP replies store the hours as text.
            If Not MQTTReceiveDictionary.TryGetValue(sDevice + ":" + sEndPoint, report) Then
                report = New MqttReport()
                With report
                    .Init()
                    .Accept = True
                    .Payload = ""
                    .PluginDevice = 1
                    .Topic = ""
                    .StatusType = StatusTypes.Text
                    .Source = sDevice + ":" + sEndPoint
                    .Misc = (DEFAULTMISC Or EnumMisc.ShowValues)
                    iParent = FindEpsonParent(sDevice)
                    Ref = UseNextVirtualDevice(sdevice_noslash + "-" + sEndPoint, sDevice, "EPSON", iParent, False)
                    .Ref = Ref
                End With
                MQTTReceiveDictionaryAdd(report.Source, report)
                AddToMQTTRefDictionary(Ref, report.Source)
                SaveReceive(report)
                UpdateDeviceProperties(report, False)
                Dim sSuffix As String = " hours"
                hs.ClearStatusGraphicsByRef(Ref)
                ' One graphic covering 0 to 65535 is added, read back and re-added with zero
                ' decimal places and additional-data token 0 as its suffix. The
                ' AdditionalStatusData list set below fills that token with " hours", so the value
                ' is shown followed by that text.
                hs.AddStatusGraphicToFeature(Ref, New StatusGraphic(sImagePath + "yellow.png", 0, 65535))

                Dim ListStatusGraphic As System.Collections.Generic.List(Of StatusGraphic) = CType(hs.GetPropertyByRef(Ref, EProperty.StatusGraphics), System.Collections.Generic.List(Of StatusGraphic))
                hs.ClearStatusGraphicsByRef(Ref)
                For Each graphic As StatusGraphic In ListStatusGraphic
                    With graphic
                        .TargetRange.DecimalPlaces = 0
                        .TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                        .HasAdditionalData = True
                    End With
                    hs.AddStatusGraphicToFeature(Ref, graphic)

                Next
                hs.UpdatePropertyByRef(Ref, EProperty.AdditionalStatusData, New List(Of String)(New String() {sSuffix}))

                Dim devTI As New HomeSeer.PluginSdk.Devices.Identification.TypeInfo
                devTI.ApiType = HomeSeer.PluginSdk.Devices.Identification.EApiType.Feature
                devTI.Type = 0
                devTI.SubType = 0
                devTI.SubTypeDescription = "Lamp Hours"
                hs.UpdatePropertyByRef(Ref, EProperty.DeviceType, devTI)
            End If

        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "Epson UpdateHS ", ex)
        End Try
        ' Cleared outside the Try so that a failed creation does not block later calls.
        bBusyCreatingDevices = False
    End Sub


    Public Sub ShutdownEpson()
        ' Close errors are ignored, including the one thrown when no client has been created yet.
        Try
            tcpClientEpson.Close()
        Catch

        End Try
    End Sub
    Private Sub DisConnectEpson()
        ' Closes the client and marks the link down. The Connection feature update uses the same
        ' nonzero test as the constructor, and if the client raises ConnectionClosed its handler
        ' repeats that update.
        Try
            If tcpClientEpson IsNot Nothing Then
                tcpClientEpson.Close()
            End If
            bConnectedEpson = False
            ' Recalc Connection Status
            Dim report As New MqttReport
            Dim connectionStatus As String = "Epson/" + GetID + ":Connection"
            If MQTTReceiveDictionary.TryGetValue(connectionStatus, report) Then
                Dim connected As Boolean = hs.GetPropertyByRef(report.Ref, EProperty.Value)
                If connected Then hs.UpdateFeatureValueByRef(report.Ref, -2147483648)
            End If
        Catch

        End Try
    End Sub

    Private Sub ConnectEpson()
        ' Any previous client is closed first, with errors ignored, so that each attempt starts
        ' from a fresh socket.
        Try
            If tcpClientEpson IsNot Nothing Then
                tcpClientEpson.Close()
            End If
        Catch

        End Try
        If iDisconnect = 1 Then
            bConnectedEpson = False
            Dim sDevice As String = "Epson/" + GetID
            Dim report As New MqttReport
            If MQTTReceiveDictionary.TryGetValue(sDevice + ":" + "Connection", report) Then
                hs.UpdateFeatureValueByRef(report.Ref, -2147483648)
                Dim connectionStatus As Boolean = hs.GetPropertyByRef(report.Ref, EProperty.Value)
                If Not connectionStatus Then hs.UpdateFeatureValueByRef(report.Ref, 2147483647)
            End If
        Else
            Try
                ' A new client is made on each attempt with this object as owner, and the link
                ' counts as up only when its ConnectionAccepted event fires. If Connect throws, it
                ' retries at once by recursion while the failure count, which is reset only on
                ' reaching 50, stays under 50; at 50 it logs, and StartEpsonThread tries again on
                ' its next tick.
                tcpClientEpson = New MessageClient(sID, CInt(sPort), Me)
                tcpClientEpson.Connect()
            Catch
                iCloseCount += 1
                If iCloseCount < 50 Then
                    ConnectEpson()
                Else
                    hsWritelog(PLUGIN_NAME, "Unable to connect to Epson " & sID & ":" & sPort.ToString)
                    iCloseCount = 0
                End If
            End Try
        End If
    End Sub

    Private Sub tcpClientEpson_MessageReceived(sender As Object, e As MessageReceivedEventArgs) Handles tcpClientEpson.MessageReceived
        ' Replies raised on the client's event go straight to DecodeEpson; RaiseMessageReceived
        ' below gives the same path to code that holds this instance.
        DecodeEpson(e.Message)
    End Sub
    Public Sub RaiseMessageReceived(e As MessageReceivedEventArgs)
        DecodeEpson(e.Message)
    End Sub
    Private Sub tcpClientEpson_ConnectionClosed(sender As Object, e As ConnectionEventArgs) Handles tcpClientEpson.ConnectionClosed
        ' Marks the link down so that the send thread idles and StartEpsonThread reconnects on its
        ' next tick; the status update repeats the constructor's nonzero test.
        bConnectedEpson = False
        hsWritelog("branelorMQTT Debug", "Expon Connection Closed ")
        ' Recalc Connection Status
        Dim report As New MqttReport
        Dim connectionStatus As String = "Epson/" + GetID + ":Connection"
        If MQTTReceiveDictionary.TryGetValue(connectionStatus, report) Then
            Dim connected As Boolean = hs.GetPropertyByRef(report.Ref, EProperty.Value)
            If connected Then hs.UpdateFeatureValueByRef(report.Ref, -2147483648)
        End If

    End Sub

    Private Sub tcpClientEpson_ConnectionFailed(sender As Object, e As ConnectionEventArgs) Handles tcpClientEpson.ConnectionFailed
        ' A failed connect is handled like a close; nothing retries here, so reconnecting depends
        ' on StartEpsonThread or a later ConnectEpson call.
        bConnectedEpson = False
        hsWritelog("branelorMQTT Debug", "Expon Connection Failed ")
        ' Recalc Connection Status
        Dim report As New MqttReport
        Dim connectionStatus As String = "Epson/" + GetID + ":Connection"
        If MQTTReceiveDictionary.TryGetValue(connectionStatus, report) Then
            Dim connected As Boolean = hs.GetPropertyByRef(report.Ref, EProperty.Value)
            If connected Then hs.UpdateFeatureValueByRef(report.Ref, -2147483648)
        End If

    End Sub

    Private Sub tcpClientEpson_ConnectionAccepted(sender As Object, e As ConnectionEventArgs) Handles tcpClientEpson.ConnectionAccepted
        ' The only place bConnectedEpson becomes True. The Connection feature shows Connected,
        ' commands queued while the link was down are discarded, and the connect string is queued
        ' right after the clear so that it goes out ahead of later commands.
        bConnectedEpson = True
        Dim sDevice As String = "Epson/" + GetID
        Dim report As New MqttReport
        If MQTTReceiveDictionary.TryGetValue(sDevice + ":" + "Connection", report) Then
            hs.UpdateFeatureValueByRef(report.Ref, 2147483647)
        End If
        SyncLock EpsonSendQueue.SyncRoot
            EpsonSendQueue.Clear()
        End SyncLock

        SendTCPEpson(EpsonConnectString)

    End Sub
End Class
