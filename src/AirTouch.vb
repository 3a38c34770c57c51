' Talks to an air-conditioning controller over TCP port 9200 and mirrors up to four units' state
' into home-automation features keyed by topic strings. The constructor starts a send thread that
' drains a synchronized queue of byte frames, and a poll thread that keeps the connection up. The
' poll thread first requests unit names until slot 0 of airTouchNames leaves its placeholder, then
' periodically queues status requests. Replies come through the MessageReceived handler or
' RaiseMessageReceived and are routed by byte 5 to UpdateNames or UpdateHouse, which pushes each
' decoded field through UpdateAirTouchFeature. SendAirTouchCommand parses the same topic form back
' into a CRC-protected control frame. bConnectedAirTouch, set only by the connection events, gates
' both threads.
Imports System.Text

Public Class AirTouch
    ''' <summary>
    ''' Power values fill the high nibble of the first control data byte; Same (15) is the default
    ''' SendAirTouchCommand uses whenever the feature being sent is not Power.
    ''' </summary>
    Public Enum PowerModes
        Toggle = 1
        Mode_Off = 2
        Mode_On = 3
        Away = 4
        Sleep = 5
        Same = 15
    End Enum
    ''' <summary>
    ''' Mode values fill the high nibble of the second control data byte; Same (15) is the default
    ''' whenever the feature being sent is not ACmode.
    ''' </summary>
    Public Enum ACModes
        Auto = 0
        Heat = 1
        Dry = 2
        Fan = 3
        Cool = 4
        Same = 15
    End Enum
    ''' <summary>
    ''' Mode values a status reply may report; UpdateHouse turns them into the ACmode status list,
    ''' labelling the two entries above Cool by their position instead of a name.
    ''' </summary>
    Public Enum ACModeStates
        Auto = 0
        Heat = 1
        Dry = 2
        Fan = 3
        Cool = 4
        Auto_Heat = 8
        Auto_Cool = 9
    End Enum
    ''' <summary>
    ''' Implicit values run Auto=0 through Turbo=6; they fill the low nibble of the second control
    ''' data byte, with Same (15) as the default for other features.
    ''' </summary>
    Public Enum FanSpeeds
        Auto
        Quite
        Low
        Medium
        High
        Powerful
        Turbo
        Same = 15
    End Enum
    ''' <summary>
    ''' Power values used only to build the Power feature's status list in UpdateHouse.
    ''' </summary>
    Public Enum PowerStates
        Off = 0
        [On] = &H1
        Away_Off = &H2
        Away_On = &H3
        Sleep = &H5
    End Enum
    ''' <summary>
    ''' Sent as the third control data byte: Change only when the Setpoint feature is sent,
    ''' otherwise 0, in which case the setpoint byte is clamped to 255.
    ''' </summary>
    Public Enum SetPointControl
        Change = &H40
        Same = &H0
    End Enum
    Private Structure strAirTouchCommand
        Dim Source As String
        Dim Value As Double
    End Structure

    Dim AirTouchThread As System.Threading.Thread
    Dim oAirTouchCollection As New Queue
    Dim oAirTouchQueueWaiting As New System.Threading.AutoResetEvent(False)
    Dim bAirTouchActive As Boolean = False
    ''' <summary>
    ''' Counts failed connect attempts inside ConnectAirTouch; reset to 0 only after it reaches 50.
    ''' </summary>
    Dim iCloseCount As Integer = 0

    Dim airtouchTimer As Timers.Timer
    Dim airtouchPollBusy As Boolean = False
    Dim airTouch_IP As String
    ''' <summary>
    ''' Placeholder names for unit slots 0 to 3; "?1" in slot 0 is the sentinel for "names not yet
    ''' received", tested by the poll loop and by UpdateHouse.
    ''' </summary>
    Dim airTouchNames As String() = {"?1", "?2", "?3", "?4"}
    Dim bBusyCreatingDevices As Boolean = False

    ''' <summary>
    ''' The raw queue backing the synchronized wrapper below; only the wrapper is used afterwards.
    ''' </summary>
    Dim AirTouchSendQueue_Sync As Queue
    Dim AirTouchSendQueue As Queue
    Dim oAirTouchSendThread As System.Threading.Thread
    Dim oAirTouchSendQueueWaiting As System.Threading.AutoResetEvent
    Private WithEvents tcpClientAirTouch As MessageClient
    Dim airtouchWaitToSend As Boolean = False

    ''' <summary>
    ''' Setpoint bounds in Celsius; the constructor converts them to Fahrenheit when that scale is
    ''' active, and UpdateHouse builds the setpoint list from them.
    ''' </summary>
    Dim nMinSetpoint As Double = 10
    Dim nMaxSetpoint As Double = 35

    Dim iPowerMode As PowerModes
    Dim iACMode As ACModes
    Dim iFanSpeed As FanSpeeds
    Dim iDisconnect As Boolean

    Dim bConnectedAirTouch As Boolean
    Dim airTouchPollingMilliseconds As Integer
    Dim iRefreshInterval As Integer
    Dim iPort As Integer = 9200
    Dim ModeNames() As String
    Dim ModeValues() As Integer
    Dim ModeNameStates() As String
    Dim ModeValueStates() As Integer
    Dim PowerNames() As String
    Dim PowerValues() As Integer
    Dim PowerStateNames() As String
    Dim PowerStateValues() As Integer
    Dim FanNames() As String
    Dim FanValues() As Integer

    ''' <summary>
    ''' Caches enum names and values before any thread starts, because UpdateHouse indexes these
    ''' arrays by position. GetNames and GetValues return the same ascending-value order, so each
    ''' name lines up with its value.
    ''' </summary>
    Sub New(ByVal host As String)
        ModeNames = [Enum].GetNames(GetType(ACModes))
        ModeValues = [Enum].GetValues(GetType(ACModes))
        ModeNameStates = [Enum].GetNames(GetType(ACModeStates))
        ModeValueStates = [Enum].GetValues(GetType(ACModeStates))
        PowerNames = [Enum].GetNames(GetType(PowerModes))
        PowerValues = [Enum].GetValues(GetType(PowerModes))
        PowerStateNames = [Enum].GetNames(GetType(PowerStates))
        PowerStateValues = [Enum].GetValues(GetType(PowerStates))
        FanNames = [Enum].GetNames(GetType(FanSpeeds))
        FanValues = [Enum].GetValues(GetType(FanSpeeds))

        airTouch_IP = host
        ' Example: 10 becomes 10 * 1.8 + 32 = 50 and 35 becomes 95.
        If gGlobalTempScaleF Then
            nMinSetpoint = nMinSetpoint * 1.8 + 32
            nMaxSetpoint = nMaxSetpoint * 1.8 + 32
        End If

        AirTouchSendQueue_Sync = New Queue
        ' The synchronized wrapper protects single calls; Clear and Dequeue are still wrapped in
        ' SyncLock on its SyncRoot, so the Count check and the removal by the send thread do not
        ' race with Enqueue.
        AirTouchSendQueue = Queue.Synchronized(AirTouchSendQueue_Sync)
        oAirTouchSendQueueWaiting = New System.Threading.AutoResetEvent(False)
        ' The send thread starts before the poll thread so that the first names request has a
        ' consumer; it runs until gShutdown is set.
        oAirTouchSendThread = New System.Threading.Thread(AddressOf AirTouchSendThread)
        oAirTouchSendThread.Start()

        AirTouchBase(airTouch_IP)

    End Sub

    ''' <summary>
    ''' Stops only the send thread; the poll loop ends on its own once gShutdown is set.
    ''' </summary>
    Public Sub Shutdown()

        Try
            If oAirTouchSendThread IsNot Nothing Then
                oAirTouchSendThread.Abort()
            End If
        Catch
        End Try

    End Sub

    ReadOnly Property IP As String
        Get
            Return airTouch_IP
        End Get
    End Property

    ''' <summary>
    ''' Runs the poll loop on the caller's thread, so this call does not return until gShutdown is
    ''' set or the loop throws.
    ''' </summary>
    Sub ActivateAirTouch()
        If airTouch_IP IsNot Nothing Then
            If gAirTouchPollRate > 0 Then
                StartAirTouchThread()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts the poll loop on a new thread, but only when a positive poll rate is configured;
    ''' otherwise nothing is ever polled.
    ''' </summary>
    Public Sub AirTouchBase(ByVal host As String)
        If gAirTouchPollRate > 0 Then
            AirTouchThread = New Threading.Thread(AddressOf StartAirTouchThread)
            AirTouchThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Phase one retries the names request until a reply fills slot 0 of airTouchNames; phase two
    ''' ticks once a second, reconnecting when needed and queuing a status or names request each
    ''' time the poll interval has elapsed. Any exception ends the loop and is logged.
    ''' </summary>
    Sub StartAirTouchThread()
        Try
            hsCommon.hsWritelog("branelorMQTT Debug", "AirTouch Started")
            Dim iTries As Integer = 0
            While True
                ' In a single-line If, both colon-separated statements belong to Then, so the
                ' one-second pause happens only after a reconnect attempt.
                If Not bConnectedAirTouch Then ConnectAirTouch() : Threading.Thread.Sleep(1000)
                ReadNames()
                ' Gives the names reply up to 20 seconds, checking once a second, before sending
                ' another request.
                For icounter = 1 To 20
                    Threading.Thread.Sleep(1000)
                    If airTouchNames(0) <> "?1" Then Exit While
                Next
                ' Only the first failure is logged, so a controller that never answers does not
                ' flood the log; the success message reports how many rounds it took.
                If iTries = 0 Then hsCommon.hsWritelog(PLUGIN_NAME, "AirTouch unable to get unit names on IP " & airTouch_IP)
                iTries += 1
            End While
            If iTries > 0 Then hsCommon.hsWritelog(PLUGIN_NAME, "AirTouch able to get unit names on IP " & airTouch_IP & " on try number " & iTries.ToString)
            ' The counter grows by 1000 per idle tick and polls once it reaches gAirTouchPollRate.
            ' With a rate of 5000 it goes 0, 1000, ..., 5000 and polls on the sixth tick, so the
            ' real period is about one second longer than the setting.
            airTouchPollingMilliseconds = 0
            While Not gShutdown
                Threading.Thread.Sleep(1000)
                If Not bConnectedAirTouch Then
                    ConnectAirTouch()
                Else
                    If airTouchPollingMilliseconds >= gAirTouchPollRate Then
                        airTouchPollingMilliseconds = 0
                        ' Names can still be missing in this phase, for example after a reconnect,
                        ' so names are requested again instead of status.
                        If airTouchNames(0) = "?1" Then
                            ReadNames()
                        Else
                            ReadAirTouchState()
                        End If
                    Else
                        airTouchPollingMilliseconds += 1000
                    End If
                End If
            End While
            Console.WriteLine("AirTouch Shutdown")
            hsCommon.hsWritelog("branelorMQTT Debug", "AirTouch Shutdown")
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "StartAirTouchThread", ex)
        End Try
    End Sub

    ''' <summary>
    ''' sSource must look like "prefix/IP/Name:Feature", the topic form UpdateHouse builds, and
    ''' nValue is the new value. The unit slot comes from the name; every other field is sent as
    ''' Same, so only one setting changes per frame.
    ''' </summary>
    Sub SendAirTouchCommand(ByVal sSource As String, ByVal nValue As Double)

        Dim sSplit() As String = sSource.Split("/")
        ' Each instance handles only topics carrying its own IP, so one shared dispatcher can call
        ' every instance.
        If sSplit(1) <> airTouch_IP Then Exit Sub
        Dim sSplit2() As String = sSplit(2).Split(":")
        Dim sFeature As String = sSplit2(1)
        Dim iCount As Integer = 0
        ' iCount ends at the matching slot (0 to 3), or at 4 when no name matches.
        For Each sName In airTouchNames
            If sName = sSplit2(0) Then Exit For
            iCount += 1
        Next
        ' An unknown name is logged and the command goes to slot 0 instead of being dropped.
        If iCount > 3 Then
            hsWritelog(PLUGIN_NAME, "Unable to find Airtouch Name " & sSplit(1) & " for control of " & sSource)
            iCount = 0
        End If
        Dim acIndex As Integer = iCount
        Dim ipowerMode As Integer = Int(PowerModes.Same)
        Dim iACMode As Integer = Int(ACModes.Same)
        Dim iFanSpeed As Integer = Int(FanSpeeds.Same)
        Dim iSetPointControl As Integer = Int(SetPointControl.Same)
        ' 0xFF gives a setpoint byte of 255 after clamping in GetControlBytes, paired with
        ' SetPointControl.Same.
        Dim iSetPointValue As Integer = &HFF

        ' Assigning a Double to an Integer rounds to the nearest whole number (halves to even), so
        ' 2.6 becomes 3.
        Dim iValue As Integer = nValue
        Select Case sFeature
            Case "ACmode"
                iACMode = iValue
            Case "Power"
                ipowerMode = iValue
            Case "Fan"
                iFanSpeed = iValue
            Case "Setpoint"
                ' Fahrenheit input is converted back to Celsius: 75 gives 23.89, stored as 24 in
                ' the Integer.
                If gGlobalTempScaleF Then iValue = (nValue - 32) / 1.8
                iSetPointValue = iValue
                iSetPointControl = Int(SetPointControl.Change)
            Case Else
                hsWritelog(PLUGIN_NAME, "Unable to find Feature " & sSplit(2) & " for control of " & sSource)
                Exit Sub
        End Select
        Dim xBytes() As Byte = GetControlBytes(acIndex, ipowerMode, iACMode, iFanSpeed, iSetPointControl, iSetPointValue)
        SendTCPAirTouch(xBytes)

    End Sub

    ''' <summary>
    ''' Producer side of the send queue; the event wakes the send thread if it is waiting. Nothing
    ''' is queued while the queue has not been created.
    ''' </summary>
    Private Sub SendTCPAirTouch(ByVal xCommand As Byte())

        If AirTouchSendQueue IsNot Nothing Then
            SyncLock AirTouchSendQueue.SyncRoot
                AirTouchSendQueue.Enqueue(xCommand)
            End SyncLock
            ' An AutoResetEvent stays set until a wait consumes it, so a Set that lands between
            ' the send thread's empty check and its WaitOne still wakes it.
            oAirTouchSendQueueWaiting.Set()
        End If

    End Sub

    ''' <summary>
    ''' Single consumer of the send queue: sends one frame per pass while connected, waits on the
    ''' event when the queue is empty, and sleeps one second per pass while disconnected.
    ''' </summary>
    Private Sub AirTouchSendThread()
        Try
            Dim xSend As Byte()
            Dim lastSent As Date = #1/1/2000#
            Console.WriteLine("AirTouch Send Started")
            While gShutdown = False
                If bConnectedAirTouch Then
                    ' A backlog of more than 15 frames is discarded all at once rather than sent
                    ' late.
                    If AirTouchSendQueue.Count > 15 Then
                        SyncLock AirTouchSendQueue.SyncRoot
                            AirTouchSendQueue.Clear()
                        End SyncLock
                    ElseIf AirTouchSendQueue.Count > 0 Then
                        If airtouchWaitToSend Then
                            Threading.Thread.Sleep(500)
                        End If

                        Try

                            SyncLock AirTouchSendQueue.SyncRoot
                                xSend = AirTouchSendQueue.Dequeue
                            End SyncLock

                            lastSent = Now
                            hsWritelog("branelorMQTT Debug", "AirTouchSendThread " & airTouch_IP & " " & BitConverter.ToString(xSend))
                            ' Any failure in dequeue or send is swallowed, so that frame is lost
                            ' and the loop carries on.
                            tcpClientAirTouch.Send(xSend)
                        Catch
                        End Try

                    End If
                    If AirTouchSendQueue.Count = 0 Then
                        If gShutdown = False Then
                            ' Blocks until SendTCPAirTouch signals; the gShutdown check avoids
                            ' starting a wait once shutdown has begun.
                            oAirTouchSendQueueWaiting.WaitOne()
                        End If
                    End If
                Else
                    Threading.Thread.Sleep(1000)
                End If
            End While

        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "AirTouchSendThread", ex)
        End Try
        Console.WriteLine("AirTouch Send Thread Shutdown")
    End Sub

    ''' <summary>
    ''' Only queues the request; the reply is handled later by the message event, and nothing is
    ''' queued while disconnected.
    ''' </summary>
    Private Sub ReadAirTouchState()
        Try
            If bConnectedAirTouch Then
                SendTCPAirTouch(GetStatusBytes())
            End If
        Catch ex As Exception

            hsWritelogEx("branelorMQTT Debug", "ReadAirTouchState", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queues a names request when connected; UpdateNames fills airTouchNames when the reply
    ''' arrives.
    ''' </summary>
    Private Sub ReadNames()
        Try
            If bConnectedAirTouch Then
                SendTCPAirTouch(GetNameBytes())
            End If
        Catch ex As Exception

            hsWritelogEx("branelorMQTT Debug", "ReadAirTouchState", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Frame layout: two leading bytes, a 6-byte header (2 bytes, 1, command type, 2-byte
    ''' big-endian length), an 8-byte data packet and 4 control bytes, then a 2-byte CRC over
    ''' everything except the two leading bytes, giving 22 bytes in all.
    ''' </summary>
    Private Function GetControlBytes(ByVal iACIndex As Integer,
                                              ByVal iPowerMode As Integer,
                                              ByVal iACMode As Integer,
                                              ByVal iFanSpeed As Integer,
                                              ByVal iSetPointControl As Integer,
                                              ByVal iSetPointValue As Integer) As Byte()
        Dim stPreamble As Byte() = {&H55, &H55}
        Dim Header As Byte() = {&H80, &HB0}
        Dim waitToReply As Byte() = {&H1}
        Dim commandType As Byte() = {&HC0}
        ' The length 0x000C is 12, the 8 data-packet bytes plus the 4 control bytes.
        Dim dataLength As Byte() = {&H0, &HC}
        Dim myPreamble As Byte() = New Byte(5) {}
        System.Buffer.BlockCopy(Header, 0, myPreamble, 0, Header.Length)
        System.Buffer.BlockCopy(waitToReply, 0, myPreamble, 2, waitToReply.Length)
        System.Buffer.BlockCopy(commandType, 0, myPreamble, 3, commandType.Length)
        System.Buffer.BlockCopy(dataLength, 0, myPreamble, 4, dataLength.Length)

        Dim myGroupControl As Byte() = {34}
        Dim myFuture As Byte() = {0}
        Dim CRC0 As Byte() = {0, 0}
        Dim opt0 As Byte() = {0, 1}
        Dim myGroupControlContent As Byte() = {0, 4}
        Dim myDataPacket As Byte() = New Byte(myGroupControl.Length + myFuture.Length + CRC0.Length + opt0.Length + myGroupControlContent.Length - 1) {}
        Dim index0 As Integer = 0
        System.Buffer.BlockCopy(myGroupControl, 0, myDataPacket, index0, myGroupControl.Length)
        index0 += myGroupControl.Length
        System.Buffer.BlockCopy(myFuture, 0, myDataPacket, index0, myFuture.Length)
        index0 += myFuture.Length
        System.Buffer.BlockCopy(CRC0, 0, myDataPacket, index0, CRC0.Length)
        index0 += CRC0.Length
        System.Buffer.BlockCopy(opt0, 0, myDataPacket, index0, opt0.Length)
        index0 += opt0.Length
        System.Buffer.BlockCopy(myGroupControlContent, 0, myDataPacket, index0, myGroupControlContent.Length)


        Dim cValue As Integer
        ' Encodes the Celsius setpoint as value * 10 - 100: 24 gives 140. The clamp keeps it in a
        ' byte, so only 10 to 35.5 can be represented.
        cValue = iSetPointValue * 10 - 100
        If cValue > 255 Then cValue = 255
        If cValue < 0 Then cValue = 0

        ' Example: power Same (15) for slot 1 gives 0xF1; mode Same with fan 2 gives 0xF2. Slot
        ' and values above 15 would spill across nibbles.
        Dim myGroupControlData As Byte() = {iPowerMode << 4 Or iACIndex, iACMode << 4 Or iFanSpeed, iSetPointControl, cValue}

        'Calculate Modbus
        Dim myCommand As Byte() = New Byte(myPreamble.Length + myDataPacket.Length + myGroupControlData.Length - 1) {}
        System.Buffer.BlockCopy(myPreamble, 0, myCommand, 0, myPreamble.Length)
        System.Buffer.BlockCopy(myDataPacket, 0, myCommand, myPreamble.Length, myDataPacket.Length)
        System.Buffer.BlockCopy(myGroupControlData, 0, myCommand, myPreamble.Length + myDataPacket.Length, myGroupControlData.Length)
        ' The CRC is computed after the leading two bytes have been left out and is appended after
        ' the frame.
        Dim calculatedModbus As Byte() = Modbus(myCommand)
        Dim myStatus As Byte() = New Byte(stPreamble.Length + myCommand.Length + calculatedModbus.Length - 1) {}
        System.Buffer.BlockCopy(stPreamble, 0, myStatus, 0, stPreamble.Length)
        System.Buffer.BlockCopy(myCommand, 0, myStatus, stPreamble.Length, myCommand.Length)
        System.Buffer.BlockCopy(calculatedModbus, 0, myStatus, stPreamble.Length + myCommand.Length, calculatedModbus.Length)
        Return myStatus
    End Function

    ''' <summary>
    ''' Builds an 18-byte frame: two leading bytes, the 6-byte header with length 8, the 8-byte data
    ''' packet, and the CRC over the middle 14 bytes.
    ''' </summary>
    Private Function GetStatusBytes() As Byte()
        Dim stPreamble As Byte() = {&H55, &H55}
        Dim Header As Byte() = {&H80, &HB0}
        Dim waitToReply As Byte() = {&H1}
        Dim commandType As Byte() = {&HC0}
        Dim dataLength As Byte() = {&H0, &H8}
        Dim myPreamble As Byte() = New Byte(5) {}
        System.Buffer.BlockCopy(Header, 0, myPreamble, 0, Header.Length)
        System.Buffer.BlockCopy(waitToReply, 0, myPreamble, 2, waitToReply.Length)
        System.Buffer.BlockCopy(commandType, 0, myPreamble, 3, commandType.Length)
        System.Buffer.BlockCopy(dataLength, 0, myPreamble, 4, dataLength.Length)

        ' 0x23 is 35, the value UpdateHouse requires at byte 8 of a reply, which is the first data
        ' byte after the two leading bytes and the 6-byte header.
        Dim group_control As Byte() = {&H23}
        Dim future As Byte() = {&H0}
        Dim CRC0 As Byte() = {&H0, &H0}
        Dim Opt As Byte() = {&H0, &H0}
        Dim flow As Byte() = {&H0, &H0}
        Dim myDataPacket As Byte() = New Byte(group_control.Length + future.Length + CRC0.Length + Opt.Length + flow.Length - 1) {}
        Dim index0 As Integer = 0
        System.Buffer.BlockCopy(group_control, 0, myDataPacket, index0, group_control.Length)
        index0 += group_control.Length
        System.Buffer.BlockCopy(future, 0, myDataPacket, index0, future.Length)
        index0 += future.Length
        System.Buffer.BlockCopy(CRC0, 0, myDataPacket, index0, CRC0.Length)
        index0 += CRC0.Length
        System.Buffer.BlockCopy(Opt, 0, myDataPacket, index0, Opt.Length)
        index0 += Opt.Length
        System.Buffer.BlockCopy(flow, 0, myDataPacket, index0, flow.Length)

        Dim myGroupControl As Byte() = New Byte(myPreamble.Length + myDataPacket.Length - 1) {}
        System.Buffer.BlockCopy(myPreamble, 0, myGroupControl, 0, myPreamble.Length)
        System.Buffer.BlockCopy(myDataPacket, 0, myGroupControl, myPreamble.Length, myDataPacket.Length)

        'Calculate Modbus
        Dim calculatedModbus As Byte() = Modbus(myGroupControl)
        Dim myStatus As Byte() = New Byte(stPreamble.Length + myGroupControl.Length + calculatedModbus.Length - 1) {}
        System.Buffer.BlockCopy(stPreamble, 0, myStatus, 0, stPreamble.Length)
        System.Buffer.BlockCopy(myGroupControl, 0, myStatus, stPreamble.Length, myGroupControl.Length)
        System.Buffer.BlockCopy(calculatedModbus, 0, myStatus, stPreamble.Length + myGroupControl.Length, calculatedModbus.Length)
        Return myStatus
    End Function

    ''' <summary>
    ''' Builds a 13-byte frame: two leading bytes, a 9-byte block made of the 6-byte header plus a
    ''' 3-byte request (matching its length of 3), and the CRC over that block.
    ''' </summary>
    Private Function GetNameBytes() As Byte()
        Dim stPreamble As Byte() = {&H55, &H55}
        Dim Header As Byte() = {&H90, &HB0}
        Dim waitToReply As Byte() = {&H1}
        Dim commandType As Byte() = {&H1F}
        Dim dataLength As Byte() = {&H0, &H3}
        Dim namesRequest As Byte() = {&HFF, &H11, &H0}
        ' New Byte(8) holds 9 elements, indexes 0 to 8, so the 3 request bytes fit at offsets 6 to
        ' 8.
        Dim myPreamble As Byte() = New Byte(8) {}
        System.Buffer.BlockCopy(Header, 0, myPreamble, 0, Header.Length)
        System.Buffer.BlockCopy(waitToReply, 0, myPreamble, 2, waitToReply.Length)
        System.Buffer.BlockCopy(commandType, 0, myPreamble, 3, commandType.Length)
        System.Buffer.BlockCopy(dataLength, 0, myPreamble, 4, dataLength.Length)
        System.Buffer.BlockCopy(namesRequest, 0, myPreamble, 6, namesRequest.Length)

        'Calculate Modbus
        Dim calculatedModbus As Byte() = Modbus(myPreamble)
        Dim myStatus As Byte() = New Byte(stPreamble.Length + myPreamble.Length + calculatedModbus.Length - 1) {}
        System.Buffer.BlockCopy(stPreamble, 0, myStatus, 0, stPreamble.Length)
        System.Buffer.BlockCopy(myPreamble, 0, myStatus, stPreamble.Length, myPreamble.Length)
        System.Buffer.BlockCopy(calculatedModbus, 0, myStatus, stPreamble.Length + myPreamble.Length, calculatedModbus.Length)
        Return myStatus
    End Function

    ''' <summary>
    ''' CRC-16/MODBUS: starts at 0xFFFF and, for each byte, XORs it in and shifts right eight times,
    ''' XORing 0xA001 whenever the low bit was set.
    ''' </summary>
    Private Function Modbus(ByVal buf As Byte()) As Byte()
        Dim tmp As UInt16 = 65535
        Dim length As Integer = buf.Length
        Dim calculatingModbus As Byte()
        For i As Integer = 0 To length - 1
            tmp = tmp Xor buf(i)
            Dim j As Integer = 8
            While j <> 0
                If (tmp And 1) <> 0 Then
                    tmp = tmp >> 1
                    tmp = tmp Xor &HA001
                Else
                    tmp = tmp >> 1
                End If
                j -= 1
            End While
        Next
        ' Returned high byte first, which is the order the frame builders append.
        calculatingModbus = {Math.Floor(tmp / 256), tmp Mod 256}
        Return calculatingModbus
    End Function

    ''' <summary>
    ''' Thin wrapper kept so the message dispatch has one entry per reply type.
    ''' </summary>
    Private Sub DecodeStatus(ByVal bytes As Byte())
        UpdateHouse(bytes)
    End Sub
    Private Sub DecodeNames(ByVal bytes As Byte())
        UpdateNames(bytes)
    End Sub

    ''' <summary>
    ''' Reply layout: big-endian length at bytes 6 and 7, records from byte 10, each with a slot
    ''' byte, a record-length byte and 16 name bytes whose zero bytes are dropped. Fills at most
    ''' four slots and leaves a slot untouched when its name is empty or its slot byte is not 0 to
    ''' 3.
    ''' </summary>
    Private Sub UpdateNames(ByVal xStatus As Byte())
        If xStatus Is Nothing OrElse xStatus.Length < 8 Then Exit Sub
        Dim xLength As Integer = xStatus(6) * 256 + xStatus(7)
        Dim iCnt As Integer = (xLength - 2) / 26
        Dim iPos As Integer = 10
        For i = 0 To 3
            ' Stops before reading past the end when fewer than 18 bytes remain for a record.
            If iPos + 17 >= xStatus.Length Then Exit For
            Dim c As Integer = xStatus(iPos)
            Dim sb As StringBuilder = New StringBuilder()
            For j = iPos + 2 To iPos + 17
                If xStatus(j) <> &H0 Then
                    sb.Append(Chr(xStatus(j)))
                End If
            Next
            Dim s As String = sb.ToString()
            If s <> "" AndAlso c >= 0 AndAlso c < airTouchNames.Length Then airTouchNames(c) = s

            sb = Nothing
            ' Skips to the next record using the length byte plus the 2 bytes of slot and length.
            iPos = iPos + xStatus(iPos + 1) + 2
            ' Stops once the position reaches the final two bytes, which hold the CRC.
            If xStatus.Length - 2 <= iPos Then Exit For
        Next
    End Sub

    ''' <summary>
    ''' Decodes a status reply into per-unit groups of fields and publishes each as its own feature.
    ''' Replies are ignored until the unit names are known, because topics are built from those
    ''' names; any exception, such as a short reply, is logged and ends the whole update.
    ''' </summary>
    Private Sub UpdateHouse(ByVal xStatus As Byte())
        Try
            If airTouchNames(0) = "?1" Then
                Exit Sub
            End If
            Dim unknown0 As Integer = xStatus(2) * 256 + xStatus(3)
            Dim byte4 As Integer = xStatus(4)
            Dim byte5 As Integer = xStatus(5)
            Dim xLength As Integer = xStatus(6) * 256 + xStatus(7)

            ' Example: a length of 28 gives (28 - 8) / 10 = 2 groups; the / yields a Double that
            ' is rounded on assignment.
            Dim iGroupCount As Integer = (xLength - 8) / 10
            Dim xExtendedLength As Integer = xStatus(8)

            ' Only replies whose first data byte is 35, the value the status request sends, are
            ' decoded.
            If xExtendedLength <> 35 Then Exit Sub
            Dim LengthGroupControl As Integer = xStatus(9) * 256 + xStatus(10)
            Dim LengthGroupSetting As Integer = xStatus(11) * 256 + xStatus(12)
            Dim LengthGroupTemp As Integer = xStatus(13) * 256 + xStatus(14)
            Dim i As Integer
            ' Groups start at byte 16 and are 10 bytes apart; each group's eight fields use its
            ' first 8 bytes.
            Dim iPos As Integer = 16
            For i = 0 To iGroupCount - 1
                ' Byte 0 splits into a high nibble and a low nibble, and byte 1 the same way;
                ' these are the reverse of the order GetControlBytes packs byte 0.
                Dim iACIndex As Integer = (xStatus(iPos + 0) >> 4) And &HF
                Dim iPowerMode As Integer = xStatus(iPos + 0) And &HF
                Dim iACMode As Integer = (xStatus(iPos + 1) >> 4) And &HF
                Dim iFanSpeed As Integer = xStatus(iPos + 1) And &HF
                ' Setpoint decode is the inverse of the encode: a byte of 140 gives (140 + 100) *
                ' 0.1 = 24.0.
                Dim iSetpointControlChange As Double = (xStatus(iPos + 2) + 100) * 0.1
                ' Byte 3 carries four 0/1 flags in bits 3 down to 0.
                Dim iTurboActive As Integer = (xStatus(iPos + 3) >> 3) And &H1
                Dim iByPassActive As Integer = (xStatus(iPos + 3) >> 2) And &H1
                Dim iSpillActive As Integer = (xStatus(iPos + 3) >> 1) And &H1
                Dim iTimerSet As Integer = xStatus(iPos + 3) And &H1
                ' Example: bytes 0x02 and 0xEE give 750, and (750 - 500) * 0.1 = 25.0.
                Dim iTemperature As Double = ((xStatus(iPos + 4) * 256) + xStatus(iPos + 5) - 500) * 0.1
                Dim iErrorCode As Integer = xStatus(iPos + 6) * 256 + xStatus(iPos + 7)
                Dim iDecimal As Integer
                ' In Fahrenheit the setpoint is shown without decimals; in Celsius it keeps one.
                ' Temperature is always rounded to a whole degree.
                If gGlobalTempScaleF Then
                    iTemperature = iTemperature * 1.8 + 32
                    iSetpointControlChange = iSetpointControlChange * 1.8 + 32
                    iDecimal = 0
                Else
                    iDecimal = 1
                End If
                iSetpointControlChange = Math.Round(iSetpointControlChange, iDecimal)
                iTemperature = Math.Round(iTemperature, 0)
                Dim devCode As String = ""
                Dim dspFeature As String = ""
                Dim myTopic2 As String = ""
                Dim myTopic2Set As String = ""

                Dim vspList As New List(Of VGPItem)
                Dim vspListMax As New List(Of VGPItem)
                Dim dspName As String = ""

                ' Topics take the form "AirTouch/IP/Name:Feature", which SendAirTouchCommand
                ' splits on "/" and ":"; writable features publish on the same string with ":"
                ' replaced by "/".
                Dim dspPath As String = "AirTouch/" & airTouch_IP & "/" & airTouchNames(iPowerMode) & ":"

                'this is ACMode 
                dspFeature = "ACmode"
                vspList.Clear()
                devCode = iACMode.ToString

                Dim mIndex As Integer = 0
                Dim modeName As String
                Dim iStep As Double
                Dim iStart As Double
                Dim iUnit As String
                Dim stateNames As String()
                ' One list entry per reported mode; the first five take their control label from
                ' ACModes by position, and later ones are labelled with their index.
                For Each modeNameState As String In ModeNameStates
                    If mIndex <= 4 Then modeName = ModeNames(mIndex) Else modeName = mIndex.ToString
                    Dim nextItem As New VGPItem
                    nextItem.MQTTKey = ModeValueStates(mIndex)
                    nextItem.HSValue = ModeValueStates(mIndex)
                    nextItem.HSControl = modeName
                    nextItem.HSStatus = modeNameState
                    vspList.Add(nextItem)
                    mIndex += 1
                Next
                myTopic2 = dspPath & dspFeature
                myTopic2Set = myTopic2.Replace(":", "/")
                UpdateAirTouchFeature(iPowerMode, "auto-mode.png", myTopic2, devCode, StatusTypes.Button, myTopic2Set, vspList, ModeNames, ModeValues)

                'this is Power
                dspFeature = "Power"
                vspList.Clear()
                vspList.Clear()
                devCode = iACIndex.ToString
                mIndex = 0
                ' Pairs each power state with the PowerModes name at the same position, so the
                ' label comes from the command enum and the value from the state enum.
                For Each modeNameState As String In PowerStateNames
                    Dim nextItem As New VGPItem
                    nextItem.MQTTKey = PowerStateValues(mIndex)
                    nextItem.HSValue = PowerStateValues(mIndex)
                    nextItem.HSControl = PowerNames(mIndex)
                    nextItem.HSStatus = modeNameState
                    vspList.Add(nextItem)
                    mIndex += 1
                Next
                myTopic2 = dspPath & dspFeature
                myTopic2Set = myTopic2.Replace(":", "/")
                UpdateAirTouchFeature(iPowerMode, "cyan.png", myTopic2, devCode, StatusTypes.Button, myTopic2Set, vspList, PowerNames, PowerValues)

                'this is Fan
                dspFeature = "Fan"
                vspList.Clear()
                devCode = iFanSpeed.ToString

                mIndex = 0
                ' Same is left out of the status list, giving seven entries from Auto (0) to Turbo
                ' (6).
                For Each modeNameState As String In FanNames
                    If modeNameState <> "Same" Then
                        Dim nextItem As New VGPItem
                        nextItem.MQTTKey = FanValues(mIndex)
                        nextItem.HSValue = FanValues(mIndex)
                        nextItem.HSControl = modeNameState
                        nextItem.HSStatus = modeNameState
                        vspList.Add(nextItem)
                    End If
                    mIndex += 1
                Next
                myTopic2 = dspPath & dspFeature
                myTopic2Set = myTopic2.Replace(":", "/")
                UpdateAirTouchFeature(iPowerMode, "fan-auto.png", myTopic2, devCode, StatusTypes.Button, myTopic2Set, vspList, FanNames, FanValues)

                'this is Temperature
                dspFeature = "Temperature"
                vspList.Clear()
                devCode = iTemperature.ToString
                myTopic2 = dspPath & dspFeature
                myTopic2Set = ""
                UpdateAirTouchFeature(iPowerMode, "Thermometer-30.png", myTopic2, devCode, StatusTypes.Number, myTopic2Set, vspList, -50, 150)

                'this is Setpoint
                dspFeature = "Setpoint"
                vspList.Clear()
                devCode = iSetpointControlChange.ToString
                If gGlobalTempScaleF Then
                    iStep = 1
                    iStart = Math.Round(nMinSetpoint, 0)
                    iUnit = Chr(176) & "F"
                Else
                    iStep = 1
                    iStart = nMinSetpoint
                    iUnit = Chr(176) & "C"
                End If
                ' Builds one entry per whole degree from the minimum up to the maximum, inclusive:
                ' 26 entries in Celsius (10 to 35) or 46 in Fahrenheit (50 to 95).
                While iStart <= nMaxSetpoint
                    Dim nextItem As New VGPItem
                    nextItem.MQTTKey = iStart.ToString
                    nextItem.HSValue = iStart
                    nextItem.HSControl = iStart.ToString & iUnit
                    nextItem.HSStatus = iStart.ToString & iUnit
                    vspList.Add(nextItem)
                    iStart = iStart + iStep
                End While
                myTopic2 = dspPath & dspFeature
                myTopic2Set = myTopic2.Replace(":", "/")
                UpdateAirTouchFeature(iPowerMode, "Cool.png", myTopic2, devCode, StatusTypes.List, myTopic2Set, vspList, nMinSetpoint, nMaxSetpoint)

                'this is Turbo
                dspFeature = "Turbo"
                vspList.Clear()
                devCode = iTurboActive.ToString
                ' The read-only flag features map 0 and 1 to two labels and have no publish topic.
                stateNames = {"Turbo Inctive", "Turbo Active"}
                mIndex = 0
                For Each state In stateNames
                    Dim nextItem As New VGPItem
                    nextItem.MQTTKey = (mIndex).ToString
                    nextItem.HSValue = mIndex
                    nextItem.HSControl = state
                    nextItem.HSStatus = state
                    vspList.Add(nextItem)
                    mIndex += 1
                Next
                myTopic2 = dspPath & dspFeature
                myTopic2Set = ""
                UpdateAirTouchFeature(iPowerMode, "swipe-up.png", myTopic2, devCode, StatusTypes.Button, myTopic2Set, vspList, -50, 150)

                'this is Bypass
                dspFeature = "Bypass"
                vspList.Clear()
                devCode = iByPassActive.ToString
                stateNames = {"Bypass Inactive", "Bypass Active"}
                mIndex = 0
                For Each state In stateNames
                    Dim nextItem As New VGPItem
                    nextItem.MQTTKey = (mIndex).ToString
                    nextItem.HSValue = mIndex
                    nextItem.HSControl = state
                    nextItem.HSStatus = state
                    vspList.Add(nextItem)
                    mIndex += 1
                Next
                myTopic2 = dspPath & dspFeature
                myTopic2Set = ""
                UpdateAirTouchFeature(iPowerMode, "shuffle.png", myTopic2, devCode, StatusTypes.Button, myTopic2Set, vspList, -50, 150)

                'this is Spill
                dspFeature = "Spill"
                vspList.Clear()
                devCode = iSpillActive.ToString
                stateNames = {"Spill Inactive", "Spill Active"}
                mIndex = 0
                For Each state In stateNames
                    Dim nextItem As New VGPItem
                    nextItem.MQTTKey = (mIndex).ToString
                    nextItem.HSValue = mIndex
                    nextItem.HSControl = state
                    nextItem.HSStatus = state
                    vspList.Add(nextItem)
                    mIndex += 1
                Next
                myTopic2 = dspPath & dspFeature
                myTopic2Set = ""
                UpdateAirTouchFeature(iPowerMode, "counter-clockwise-start.png", myTopic2, devCode, StatusTypes.Button, myTopic2Set, vspList, -50, 150)

                'this is Timer
                dspFeature = "Timer"
                vspList.Clear()
                devCode = iTimerSet.ToString
                stateNames = {"Timer Not Set", "Timer Set"}
                mIndex = 0
                For Each state In stateNames
                    Dim nextItem As New VGPItem
                    nextItem.MQTTKey = (mIndex).ToString
                    nextItem.HSValue = mIndex
                    nextItem.HSControl = state
                    nextItem.HSStatus = state
                    vspList.Add(nextItem)
                    mIndex += 1
                Next
                myTopic2 = dspPath & dspFeature
                myTopic2Set = ""
                UpdateAirTouchFeature(iPowerMode, "timers.png", myTopic2, devCode, StatusTypes.Button, myTopic2Set, vspList, -50, 150)

                'this is Connection Status
                dspFeature = "Connection"
                vspList.Clear()
                ' Reports this instance's own connection flag alongside each unit's data.
                If bConnectedAirTouch Then
                    devCode = "1"
                Else
                    devCode = "0"
                End If
                stateNames = {"Disconnected", "Connected"}
                mIndex = 0
                For Each state In stateNames
                    Dim nextItem As New VGPItem
                    nextItem.MQTTKey = (mIndex).ToString
                    nextItem.HSValue = mIndex
                    nextItem.HSControl = state
                    nextItem.HSStatus = state
                    vspList.Add(nextItem)
                    mIndex += 1
                Next
                myTopic2 = dspPath & dspFeature
                myTopic2Set = ""
                UpdateAirTouchFeature(iPowerMode, "valveopen.png", myTopic2, devCode, StatusTypes.Button, myTopic2Set, vspList, -50, 150)

                'this is ErrorCode
                dspFeature = "ErrorCode"
                vspList.Clear()
                devCode = iErrorCode.ToString
                myTopic2 = dspPath & dspFeature
                myTopic2Set = ""
                UpdateAirTouchFeature(iPowerMode, "alarm.png", myTopic2, devCode, StatusTypes.Number, myTopic2Set, vspList, -50, 150)
                ' Moves to the next 10-byte group.
                iPos += 10
            Next
        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "UpdateHouse", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a device the first time a topic is seen and then only updates its value.
    ''' minRangeControlNames and maxRangeControlValues hold either numeric bounds or, for button
    ''' features, a names array and a values array used to build the controls.
    ''' </summary>
    Private Sub UpdateAirTouchFeature(ByVal iHouse As Integer, ByVal sIcon As String, ByVal sTopic As String, ByVal sPayload As String, ByVal sType As StatusTypes, ByVal sPubTopic As String, Optional ByVal vspList As List(Of VGPItem) = Nothing, Optional ByVal minRangeControlNames As Object = -50, Optional ByVal maxRangeControlValues As Object = 150)
        'Get the mqtt report from the dictionary
        Dim nextItem As New MqttReport
        ' Later calls for a known topic skip all setup and go straight to the value update at the
        ' end.
        If Not MQTTReceiveDictionary.TryGetValue(sTopic, nextItem) Then
            nextItem = New MqttReport
            Dim dspPath As String = "/images/HomeSeer/status/"
            With nextItem
                .Init()
                .StatusType = sType
                .Source = sTopic
                .Topic = sPubTopic 'publish
                If vspList IsNot Nothing Then
                    .VgpMax = vspList.Count
                    For Each vspFromList In vspList
                        .AddVGP(vspFromList)
                    Next
                End If
                .Template = ""
                .Accept = True
                .PluginDevice = 1

                'All MQTT devices must be added to the colection
                MQTTReceiveDictionaryAdd(sTopic, nextItem)

                'Add a status graphic to our new device
                .Ref = InitNewSensor(sTopic, "")

                If vspList IsNot Nothing Then
                    If .StatusType = StatusTypes.Number Then
                        ' Number features get one graphic across the full Integer range; other
                        ' features get one graphic per list entry, matched by value.
                        hs.AddStatusGraphicToFeature(nextItem.Ref, New HomeSeer.PluginSdk.Devices.StatusGraphic(dspPath & sIcon, Integer.MinValue, Integer.MaxValue))
                    Else
                        For Each vspFromList In vspList
                            hs.AddStatusGraphicToFeature(nextItem.Ref, New HomeSeer.PluginSdk.Devices.StatusGraphic(dspPath & sIcon, vspFromList.HSValue, vspFromList.HSStatus))
                        Next
                    End If

                    'add the Control Array names to this device so we can control it
                    If Not IsNumeric(minRangeControlNames) Then
                        ' The arrays come from the enum caches, sorted by value, so the last entry
                        ' is Same (15); the loop to Length - 2 leaves it out, so no Same button is
                        ' created.
                        Dim arrControlNames() As String = minRangeControlNames
                        Dim arrControlValues() As Integer = maxRangeControlValues
                        hs.ClearStatusControlsByRef(.Ref)
                        For i = 0 To arrControlNames.Length - 2
                            Dim MySC = New HomeSeer.PluginSdk.Devices.Controls.StatusControl(HomeSeer.PluginSdk.Devices.Controls.EControlType.Button) With {
                                .IsRange = False,
                                .TargetValue = arrControlValues(i),
                                .Label = arrControlNames(i),
                                .ControlUse = HomeSeer.PluginSdk.Devices.Controls.EControlUse.NotSpecified}
                            hs.AddStatusControlToFeature(nextItem.Ref, MySC)
                        Next
                    End If
                Else
                    ' With no list, the graphic spans the numeric bounds directly.
                    hs.AddStatusGraphicToFeature(nextItem.Ref, New HomeSeer.PluginSdk.Devices.StatusGraphic(dspPath & sIcon, CDbl(minRangeControlNames), CDbl(maxRangeControlValues)))
                End If

                'now add settings based on the StatusTypes
                If sType = StatusTypes.Number Then
                    NumberType(nextItem.Ref, .Topic <> "", nextItem, CDbl(minRangeControlNames), CDbl(maxRangeControlValues))
                    Dim cString As String = ""
                    Dim iDec As Integer
                    ' Only topics containing "temperature" or "set_point" (ignoring case) get a
                    ' degree suffix; other number features get no suffix and 0 decimals.
                    If InStr(sTopic, "temperature", CompareMethod.Text) > 0 OrElse
                    InStr(sTopic, "set_point", CompareMethod.Text) > 0 Then
                        If gGlobalTempScaleF Then
                            cString = Chr(176) & "F"
                            iDec = 0
                        Else
                            cString = Chr(176) & "C"
                            iDec = 1
                        End If
                    End If

                    Dim VR = New HomeSeer.PluginSdk.Devices.ValueRange(CDbl(minRangeControlNames), CDbl(maxRangeControlValues)) With {
                        .Prefix = "",
                        .Suffix = cString,
                        .DecimalPlaces = iDec}
                    Dim MySG = New HomeSeer.PluginSdk.Devices.StatusGraphic(dspPath & sIcon, VR) With {
                        .IsRange = True,
                        .TargetRange = VR}
                    hs.AddStatusGraphicToFeature(nextItem.Ref, MySG)
                End If
                'Set the Type_Info (used for IOS devices; but best to add for all)
                Dim TypeInfo = New HomeSeer.PluginSdk.Devices.Identification.TypeInfo
                TypeInfo.ApiType = HomeSeer.PluginSdk.Devices.Identification.EApiType.Feature
                ' Features with no publish topic are typed as status, the rest as control.
                If sPubTopic = "" Then
                    TypeInfo.Type = HomeSeer.PluginSdk.Devices.Identification.EFeatureType.ThermostatStatus
                Else
                    TypeInfo.Type = HomeSeer.PluginSdk.Devices.Identification.EFeatureType.ThermostatControl
                End If
                Dim subType As HomeSeer.PluginSdk.Devices.Identification.EThermostatControlFeatureSubType = HomeSeer.PluginSdk.Devices.Identification.EThermostatControlFeatureSubType.Standby
                Dim subTypeS As HomeSeer.PluginSdk.Devices.Identification.EThermostatStatusFeatureSubType = HomeSeer.PluginSdk.Devices.Identification.EThermostatStatusFeatureSubType.Air_Temperature

                ' Checks run in this order and the first match wins; since the topic includes the
                ' unit name, a name containing one of these words also affects the match.
                If InStr(sTopic, "setpoint", CompareMethod.Text) > 0 Then
                    subType = HomeSeer.PluginSdk.Devices.Identification.EThermostatControlFeatureSubType.Setpoint_Set
                ElseIf InStr(sTopic, "fan", CompareMethod.Text) > 0 Then
                    subType = HomeSeer.PluginSdk.Devices.Identification.EThermostatControlFeatureSubType.Fan_Mode
                ElseIf InStr(sTopic, "power", CompareMethod.Text) > 0 OrElse InStr(sTopic, "operating", CompareMethod.Text) > 0 Then
                    subTypeS = HomeSeer.PluginSdk.Devices.Identification.EThermostatStatusFeatureSubType.HVAC_Operating_State
                ElseIf InStr(sTopic, "mode", CompareMethod.Text) > 0 Then
                    subType = HomeSeer.PluginSdk.Devices.Identification.EThermostatControlFeatureSubType.HVAC_Mode
                ElseIf InStr(sTopic, "temperature", CompareMethod.Text) > 0 Then
                    subTypeS = HomeSeer.PluginSdk.Devices.Identification.EThermostatStatusFeatureSubType.Air_Temperature
                End If
                TypeInfo.SubType = subTypeS
                TypeInfo.SubType = subType
                hs.UpdatePropertyByRef(nextItem.Ref, HomeSeer.PluginSdk.Devices.EProperty.DeviceType, TypeInfo)
            End With
        End If

        'now set the value
        nextItem.Payload = sPayload
        ' Runs for both new and existing devices, so every status reply refreshes the value and
        ' marks it for update.
        nextItem.LastDate = Now()
        nextItem.IsDirty = True
        SetDeviceValueString(nextItem)

    End Sub

    ''' <summary>
    ''' Closes the TCP client without changing bConnectedAirTouch; that flag changes only when the
    ''' client raises its connection events.
    ''' </summary>
    Public Sub ShutdownAirTouch()
        Try
            tcpClientAirTouch.Close()

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Closes the client and clears the connected flag directly rather than waiting for an event.
    ''' </summary>
    Private Sub DisConnectAirTouch()
        Try
            If tcpClientAirTouch IsNot Nothing Then
                tcpClientAirTouch.Close()
            End If
            bConnectedAirTouch = False

        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Replaces any existing client with a new one for the same host and port. A failure retries
    ''' immediately by calling itself, with no delay, until 50 failures have been counted; it then
    ''' logs and resets the count. Success is signalled later by ConnectionAccepted, not here.
    ''' </summary>
    Private Sub ConnectAirTouch()
        Try
            If tcpClientAirTouch IsNot Nothing Then
                tcpClientAirTouch.Close()
            End If
        Catch
        End Try
        Try
            tcpClientAirTouch = New MessageClient(airTouch_IP, iPort, Me)

            tcpClientAirTouch.Connect()
        Catch
            iCloseCount += 1
            If iCloseCount < 50 Then
                ConnectAirTouch()
            Else
                hsWritelog(PLUGIN_NAME, "Unable to connect to AirTouch " & airTouch_IP & ":" & iPort.ToString)
                iCloseCount = 0
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Logs every reply in hex, then dispatches by byte 5, where the command type sits in sent
    ''' frames (2 leading bytes, 2 header bytes, 1 more byte). Replies shorter than 6 bytes are
    ''' ignored.
    ''' </summary>
    Private Sub tcpClientAirTouch_MessageReceived(ByVal sender As Object, ByVal e As MessageReceivedEventArgs) Handles tcpClientAirTouch.MessageReceived
        hsWritelog("branelorMQTT Debug", "AirTouchReceived " & airTouch_IP & " " & BitConverter.ToString(e.Bytes))
        If e.Bytes Is Nothing OrElse e.Bytes.Length < 6 Then Exit Sub
        If e.Bytes(5) = &HC0 Then
            DecodeStatus(e.Bytes)
        ElseIf e.Bytes(5) = &H1F Then
            DecodeNames(e.Bytes)
        End If
    End Sub

    ''' <summary>
    ''' Public entry point with the same dispatch as the event handler, so a reply can be fed in
    ''' without the event.
    ''' </summary>
    Public Sub RaiseMessageReceived(ByVal e As MessageReceivedEventArgs)
        If e.Bytes Is Nothing OrElse e.Bytes.Length < 6 Then Exit Sub
        If e.Bytes(5) = &HC0 Then
            DecodeStatus(e.Bytes)
        ElseIf e.Bytes(5) = &H1F Then
            DecodeNames(e.Bytes)
        End If
    End Sub

    ''' <summary>
    ''' Renders each byte as two lowercase hex digits with no separators.
    ''' </summary>
    Private Function BytesToHexString(ByVal bytes As Byte()) As String
        Dim builder = New StringBuilder()
        For index = 0 To bytes.Length - 1
            builder.AppendFormat("{0:x2}", bytes(index))
        Next
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Losing the connection makes the poll loop reconnect and pauses the send thread.
    ''' </summary>
    Private Sub tcpClientAirTouch_ConnectionClosed(ByVal sender As Object, ByVal e As ConnectionEventArgs) Handles tcpClientAirTouch.ConnectionClosed
        bConnectedAirTouch = False
    End Sub

    Private Sub tcpClientAirTouch_ConnectionFailed(ByVal sender As Object, ByVal e As ConnectionEventArgs) Handles tcpClientAirTouch.ConnectionFailed
        bConnectedAirTouch = False
    End Sub

    ''' <summary>
    ''' The only place the connected flag becomes true, which releases the poll and send loops.
    ''' </summary>
    Private Sub tcpClientAirTouch_ConnectionAccepted(ByVal sender As Object, ByVal e As ConnectionEventArgs) Handles tcpClientAirTouch.ConnectionAccepted
        bConnectedAirTouch = True
    End Sub

End Class
