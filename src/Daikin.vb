' Drives one air-conditioning unit over either of two transports chosen by Protocols: HTTP GET
' requests to the unit's /aircon paths, or a line-based text protocol on TCP port 3310 (WMP). The
' unit's state lives in private fields. HTTP readings are polled on a background thread and parsed
' into those fields, while WMP replies arrive through the client's MessageReceived event and are
' decoded into the fields and into JSON messages. Commands from HomeSeer features enter through
' CommandDaikin. There they either set a property, whose setter resends the whole control state
' under Lock, or queue a WMP line for a dedicated send thread. UpdateHS mirrors the fields into
' HomeSeer features and builds them under a parent device the first time, and GetDaikenLastState
' seeds the fields from those features during construction.
Imports System.Text
Imports System.Threading
Imports System.Web
Imports Microsoft.VisualBasic.FileIO
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Devices.Identification
Imports Newtonsoft.Json

''' <summary>
''' One instance serves one unit, and its constructor starts the background threads. The polling
''' thread exits only when gShutdown is set. Shutdown aborts only the WMP send thread, and
''' ShutdownWMP closes only the socket.
''' </summary>
Class Daikin

    ''' <summary>
    ''' Values are the mode numbers sent as mode= and stored in the Mode feature; 5 is unused. The
    ''' number 1 is also the Mode feature's Off entry, which is why GetDaikenLastState and
    ''' CommandDaikin treat 1 as power off rather than as a mode.
    ''' </summary>
    Enum DaikinModes
        None = 1
        Dry = 2
        Cool = 3
        Heat = 4
        Fan = 6
        Auto = 7
    End Enum

    ''' <summary>
    ''' Numbers match the Fan feature's values and GetFanValue. Over HTTP, 0 and 1 go out as the
    ''' f_rate letters A and B and 3 to 7 as digits. 2 (None) is what the parsers return for text
    ''' they do not recognise.
    ''' </summary>
    Enum FanModes
        Auto = 0
        Silence = 1
        None = 2
        F1 = 3
        F2 = 4
        F3 = 5
        F4 = 6
        F5 = 7
    End Enum

    ''' <summary>
    ''' Over HTTP this is the f_dir number, sent as it is. For WMP the value read back comes from
    ''' iVaneUD and iVaneLR instead of the stored field.
    ''' </summary>
    Enum FanDirections
        None = 0
        Vertical = 1
        Horizontal = 2
        VerticalAndHorizontal = 3
    End Enum

    ''' <summary>
    ''' Feature values for the special mode. Commands select them with spmode_kind 1 and 2, and the
    ''' unit reports them back as adv 2 and adv 12.
    ''' </summary>
    Enum PowerModes
        None = 0
        Powerful = 1
        Economy = 2
    End Enum

    ''' <summary>
    ''' Fixes the transport for the whole instance: Original polls and sets over HTTP, and WMP uses
    ''' the persistent TCP connection and the send queue. Protocol exposes this as 0 or 1.
    ''' </summary>
    Enum Protocols
        Original = 0
        WMP = 1
    End Enum

    ''' <summary>
    ''' Over WMP these two positions together stand for a FanDirections value; GetFanDirectionValue
    ''' and CommandDaikin convert between the pair and the number.
    ''' </summary>
    Enum VaneUDs
        Up = 0
        Down = 1
    End Enum

    Enum VaneLRs
        Left = 0
        Right = 1
    End Enum


    Private iProtocol As Protocols
    ''' <summary>
    ''' Milliseconds. HTTP polling sleeps this long between reads, and WMP pings wait twice as long.
    ''' </summary>
    Private iRefreshInterval As Integer
    ''' <summary>
    ''' Host with any scheme prefix removed. It is used as the TCP host for WMP and inside every
    ''' dictionary key of the form Daikin/&lt;id&gt;:&lt;item&gt;.
    ''' </summary>
    Private sID As String
    ''' <summary>
    ''' Base URL including a scheme, to which the /aircon paths are appended.
    ''' </summary>
    Private sHost As String
    ''' <summary>
    ''' Extra request header passed to every SubmitGet. For an https unit with a key it carries the
    ''' generated uuid.
    ''' </summary>
    Private sHeader As String
    Private sKey As String
    Private bOn As Boolean
    Private bStreamerOn As Boolean
    Private iPowerMode As PowerModes
    Private iMode As DaikinModes
    Private iFan As FanModes
    Private iSetPoint As Double
    Private iHumidity As Double
    Private iFanDirection As FanDirections
    Private iInsideTemperature As Double
    Private iOutsideTemperature As Double
    Private iVaneUD As VaneUDs
    Private iVaneLR As VaneLRs
    Private oTimer As Object
    ''' <summary>
    ''' Taken by every value setter and around each HTTP read, so a set request and a poll do not
    ''' interleave. Because it is non-reentrant, code that holds it must not call a setter.
    ''' </summary>
    Private Lock As New Lock '//non-reentrant lock
    Private RestConnector As New RestConnector
    Private DaikinThread As Thread
    ''' <summary>
    ''' WithEvents rewires the MessageReceived and connection handlers below to whichever client
    ''' ConnectWMP assigns.
    ''' </summary>
    Private WithEvents tcpClientWMP As MessageClient

    ''' <summary>
    ''' Counts connect failures and closed connections. When a failing connect brings it to five,
    ''' ConnectWMP stops retrying, logs the failure and resets the count.
    ''' </summary>
    Private iCloseCount As Integer = 0
    ''' <summary>
    ''' Set by ConnectionAccepted and cleared on close or failure. The send thread dequeues only
    ''' while it is True.
    ''' </summary>
    Private bConnectedWMP As Boolean = False
    ''' <summary>
    ''' Re-entry guard for UpdateHS: a call that arrives while one is running returns at once
    ''' without updating anything.
    ''' </summary>
    Private bBusyCreatingDevices As Boolean = False
    ''' <summary>
    ''' WMPSendQueue is the synchronized wrapper over WMPSendQueue_Sync. Enqueue, dequeue and clear
    ''' still lock SyncRoot, while Count is read without the lock.
    ''' </summary>
    Private WMPSendQueue_Sync As Queue
    Private WMPSendQueue As Queue
    Private oWMPSendThread As Thread
    ''' <summary>
    ''' Auto-reset event that SendTCPWMP sets after each enqueue. The send thread waits on it once
    ''' the queue has drained and wakes for one pass per signal.
    ''' </summary>
    Private oWMPSendQueueWaiting As AutoResetEvent
    ''' <summary>
    ''' Time of the last WMP text received. The send thread holds queued commands until more than a
    ''' second after it.
    ''' </summary>
    Private dLastWMPReceivedDate As Date = Now
    ''' <summary>
    ''' Paths appended to sHost. The set paths take the query strings built by the Get...Command
    ''' helpers.
    ''' </summary>
    Private GET_CONTROL_INFO As String = "/aircon/get_control_info"
    Private SET_CONTROL_INFO As String = "/aircon/set_control_info"
    Private GET_SENSOR_INFO As String = "/aircon/get_sensor_info"
    Private SET_SPECIAL_CONTROL_INFO As String = "/aircon/set_special_mode"
    ''' <summary>
    ''' TCP port for the WMP connection.
    ''' </summary>
    Private Const PORTWMP As Integer = 3310

    ''' <summary>
    ''' Chooses the startup path by protocol. Both paths seed the fields from existing features and
    ''' then call DaikinBase with a 15 second interval, which does one read and starts the polling
    ''' thread.
    ''' </summary>
    Sub New(host As String, iProtocolIn As Protocols, sKeyIn As String, sHeaderIn As String)

        '//connect to the device at IP and set up some device characteristics
        Dim i As Integer = InStr(host, "//")
        If i = 0 Then
            sHost = "http://" & host
            sID = host
        Else
            sHost = host
            sID = host.Substring(i + 1)
        End If

        iProtocol = iProtocolIn
        sKey = sKeyIn
        sHeader = sHeaderIn

        ' WMP builds the send queue, event and send thread before DaikinBase. DaikinBase's first
        ' ReadDaikinState enqueues the ID, INFO and GET lines, and SendTCPWMP drops commands while
        ' the queue is Nothing. UpdateHS(True) runs before the connection opens, so the feature
        ' entries that PowerStatusExists checks are already in place when replies arrive.
        If iProtocolIn = Protocols.WMP Then
            GetDaikenLastState()
            UpdateHS(True)

            '//connect to TCP port and listen for status updates
            ConnectWMP()
            WMPSendQueue_Sync = New Queue
            WMPSendQueue = Queue.Synchronized(WMPSendQueue_Sync)
            oWMPSendQueueWaiting = New AutoResetEvent(False)
            oWMPSendThread = New Thread(AddressOf WMPSendThread)
            oWMPSendThread.Start()
            DaikinBase(sHost, 15)
        Else
            ' Registration happens only for an https host with a non-empty key. The match on
            ' "https:" ignores case.
            If InStr(host, "https:", CompareMethod.Text) > 0 AndAlso sKey <> "" Then
                ' A missing header is generated once as a GUID with its dashes removed. It is
                ' written back to this host's INI entry as protocol;key;header.
                If (sHeader = "") Then
                    Dim oGuid As Guid = Guid.NewGuid()
                    Dim result As String = oGuid.ToString.Replace("-", "")
                    sHeader = "X-Daikin-uuid: " & result
                    MqttAppModule.hs.SaveINISetting("DAIKIN", host, iProtocol.ToString & ";" & sKey & ";" & sHeader, MQTT_INI_FILE)
                End If
                ' register_terminal is called with the key each time an https unit is constructed.
                ' The reply is only logged, not checked.
                Dim url As String = host & "/common/register_terminal?key=" & sKey
                Dim connector As New RestConnector
                Dim response As String = connector.SubmitGet(url, sHeader)
                hsCommon.hsWritelog("zalreVex Debug", "Register Daikin Key response for " & host & " = " & response)
            End If
            GetDaikenLastState()
            DaikinBase(sHost, 15)
        End If

    End Sub

    ''' <summary>
    ''' Only the WMP send thread is aborted here, and any error from Abort is ignored. The polling
    ''' thread keeps running until gShutdown is set.
    ''' </summary>
    Public Sub Shutdown()
        Try
            If oWMPSendThread IsNot Nothing Then oWMPSendThread.Abort()
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Does one read before returning, so the fields are current when the constructor ends. A
    ''' refreshSeconds of 0 or less skips the polling thread entirely; the default 15 gives
    ''' iRefreshInterval 15000 ms.
    ''' </summary>
    Public Sub DaikinBase(host As String, refreshSeconds As Integer)

        sHost = host
        iRefreshInterval = refreshSeconds * 1000
        '//update status
        ReadDaikinState()

        If refreshSeconds > 0 Then
            DaikinThread = New Thread(AddressOf StartDaikinThread)
            DaikinThread.Start()
        End If

    End Sub

    ''' <summary>
    ''' The getter returns 1 only for WMP and 0 otherwise. The setter maps 0 to Original and any
    ''' other number to WMP. Setting it changes only the field and does not start or stop threads or
    ''' connections.
    ''' </summary>
    Public Property Protocol As Integer
        Get
            If iProtocol = 1 Then
                Return 1
            Else
                Return 0
            End If
        End Get
        Set(value As Integer)
            If value = 0 Then
                iProtocol = Protocols.Original
            Else
                iProtocol = Protocols.WMP
            End If
        End Set
    End Property

    Public Property Key As String
        Get
            Return sKey
        End Get
        Set(value As String)
            sKey = value
        End Set
    End Property

    Public Property Id As String
        Get
            Return sID
        End Get
        Set(value As String)
            sID = value
        End Set
    End Property

    ''' <summary>
    ''' Read on every HTTP request, so a new value applies from the next poll or command.
    ''' </summary>
    Public Property Header As String
        Get
            Return sHeader
        End Get
        Set(value As String)
            sHeader = value
        End Set
    End Property

    ''' <summary>
    ''' Polling loop run on DaikinThread until gShutdown. For HTTP it sleeps first and then reads,
    ''' so reads follow the constructor's first read at every iRefreshInterval. For WMP it sends a
    ''' PING every two intervals, which is 30 s with the 15 s default. An exception ends the loop
    ''' and is logged.
    ''' </summary>
    Public Sub StartDaikinThread()
        Try
            Console.WriteLine("Daikin/Intesis Started")
            hsCommon.hsWritelog("zalreVex Debug", "Daikin/Intesis Started")
            While Not gShutdown
                If iProtocol <> Protocols.WMP Then
                    Thread.Sleep(iRefreshInterval)
                    ReadDaikinState(False)
                Else
                    ' Repeats the constructor's WMP setup when the queue is missing and requests
                    ' the full state. Once the queue exists, every later pass takes the ping
                    ' branch.
                    If WMPSendQueue Is Nothing Then
                        ConnectWMP()
                        WMPSendQueue_Sync = New Queue
                        WMPSendQueue = Queue.Synchronized(WMPSendQueue_Sync)
                        oWMPSendQueueWaiting = New AutoResetEvent(False)
                        oWMPSendThread = New Thread(AddressOf WMPSendThread)
                        oWMPSendThread.Start()
                        ReadDaikinState(False)
                    Else
                        '//send a PING through
                        Thread.Sleep(iRefreshInterval + iRefreshInterval)
                        ReadDaikinState(True)
                    End If
                End If

            End While
            Console.WriteLine("Daiken/Intesis Shutdown")
            hsCommon.hsWritelog("zalreVex Debug", "Daikin/Intesis Shutdown")
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "StartDaikinThread", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Seeds the fields from features already present in HomeSeer, so the first command or
    ''' UpdateHS does not reset the unit to defaults. A missing entry or a failed read falls
    ''' back to that field's default: off, Auto, fan Auto, 25 degrees, humidity 50. An HTTP unit
    ''' keeps its setpoint in °C, so a setpoint saved in °F is converted back.
    ''' </summary>
    Private Sub GetDaikenLastState()

        Dim oMQTTReport As New MqttReport
        Dim sKeyFind As String = "Daikin/" & Me.GetID

        If MQTTReceiveDictionary.TryGetValue(sKeyFind & ":Power", oMQTTReport) Then
            ' A Power entry with Ref -1 has no feature, so power is taken from the Mode feature
            ' instead. Value 1 is that feature's Off entry, and any other value means on.
            If oMQTTReport.Ref = -1 Then
                oMQTTReport = New MqttReport
                If MQTTReceiveDictionary.TryGetValue(sKeyFind & ":Mode", oMQTTReport) Then
                    Try
                        If hs.GetPropertyByRef(oMQTTReport.Ref, EProperty.Value) = 1 Then
                            bOn = False
                        Else
                            bOn = True
                        End If
                    Catch ex As Exception
                        bOn = False
                    End Try
                Else
                    bOn = False
                End If
            Else
                Try
                    Dim nValue As Integer = hs.GetPropertyByRef(oMQTTReport.Ref, EProperty.Value)
                    If nValue = 0 Then
                        bOn = False
                    Else
                        bOn = True
                    End If
                Catch ex As Exception
                    bOn = False
                End Try
            End If
        End If

        ' A missing Mode entry also forces bOn to False, which overrides the Power result above.
        If MQTTReceiveDictionary.TryGetValue(sKeyFind & ":Mode", oMQTTReport) Then
            Try
                Dim iModeValue As Double = hs.GetPropertyByRef(oMQTTReport.Ref, EProperty.Value)
                iMode = CType(iModeValue, DaikinModes)
                ' Mode value 1 is the Off entry, not a mode, so it is replaced with Auto. This
                ' keeps a real mode for the next set request.
                If iMode = DaikinModes.None Then iMode = DaikinModes.Auto
            Catch ex As Exception
                iMode = DaikinModes.Auto
            End Try
        Else
            bOn = False
        End If

        If MQTTReceiveDictionary.TryGetValue(sKeyFind & ":Fan", oMQTTReport) Then
            Try
                Dim nValue As Integer = hs.GetPropertyByRef(oMQTTReport.Ref, EProperty.Value)
                ' The feature value is assigned straight to the FanModes field because the Fan
                ' feature uses the same numbers: 0 Auto, 1 Quiet, 3 to 7 for F1 to F5.
                iFan = nValue
            Catch ex As Exception
                iFan = FanModes.Auto
            End Try
        Else
            iFan = FanModes.Auto
        End If

        If MQTTReceiveDictionary.TryGetValue(sKeyFind & ":TempSetpoint", oMQTTReport) Then
            Try
                iSetPoint = hs.GetPropertyByRef(oMQTTReport.Ref, EProperty.Value)
                ' For example, 77 °F becomes (77 - 32) / 1.8 = 25. A WMP setpoint stays in the
                ' display scale, because DecodeWMP stores it that way.
                If gGlobalTempScaleF AndAlso iProtocol <> Protocols.WMP Then iSetPoint = (iSetPoint - 32) / 1.8
            Catch ex As Exception
                iSetPoint = 25
            End Try
        Else
            iSetPoint = 25
        End If

        ' Only HTTP units have these features. WMP units instead restore the two vane positions
        ' that make up their fan direction.
        If iProtocol <> Protocols.WMP Then

            If MQTTReceiveDictionary.TryGetValue(sKeyFind & ":FanDirection", oMQTTReport) Then
                Try
                    Dim nValue As Integer = hs.GetPropertyByRef(oMQTTReport.Ref, EProperty.Value)
                    iFanDirection = nValue
                Catch ex As Exception
                    iFanDirection = FanDirections.None
                End Try
            Else
                iFanDirection = FanDirections.None
            End If

            If MQTTReceiveDictionary.TryGetValue(sKeyFind & ":Streamer", oMQTTReport) Then
                Try
                    Dim nValue As Integer = hs.GetPropertyByRef(oMQTTReport.Ref, EProperty.Value)
                    If nValue = 0 Then
                        bStreamerOn = False
                    Else
                        bStreamerOn = True
                    End If
                Catch ex As Exception
                    bStreamerOn = False
                End Try
            Else
                bStreamerOn = False
            End If

            If MQTTReceiveDictionary.TryGetValue(sKeyFind & ":PowerMode", oMQTTReport) Then
                Try
                    Dim nValue As Integer = hs.GetPropertyByRef(oMQTTReport.Ref, EProperty.Value)
                    If nValue = 1 Then
                        iPowerMode = PowerModes.Powerful
                    ElseIf nValue = 2 Then
                        iPowerMode = PowerModes.Economy
                    Else
                        iPowerMode = PowerModes.None
                    End If
                Catch ex As Exception
                    iPowerMode = PowerModes.None
                End Try
            Else
                iPowerMode = PowerModes.None
            End If

            If MQTTReceiveDictionary.TryGetValue(sKeyFind & ":HumSetpoint", oMQTTReport) Then
                Try
                    iHumidity = hs.GetPropertyByRef(oMQTTReport.Ref, EProperty.Value)
                Catch ex As Exception
                    iHumidity = 50
                End Try
            Else
                iHumidity = 50
            End If


        Else

            If MQTTReceiveDictionary.TryGetValue(sKeyFind & ":VaneUD", oMQTTReport) Then
                Try
                    Dim value2 As String = hs.GetPropertyByRef(oMQTTReport.Ref, EProperty.Value)
                    ' The value is compared as text, so only a value that converts to "1" restores
                    ' Up. Everything else, including a failed read, gives Down.
                    If value2 = "1" Then
                        iVaneUD = VaneUDs.Up
                    Else
                        iVaneUD = VaneUDs.Down
                    End If
                Catch ex As Exception
                    iVaneUD = VaneUDs.Down
                End Try
            Else
                iVaneUD = VaneUDs.Down
            End If

            If MQTTReceiveDictionary.TryGetValue(sKeyFind & ":VaneLR", oMQTTReport) Then
                Try
                    Dim nValue As Integer = hs.GetPropertyByRef(oMQTTReport.Ref, EProperty.Value)
                    ' Feature value 1 restores Right. Any other value, a missing entry or a failed
                    ' read gives Left.
                    If nValue = 1 Then
                        iVaneLR = VaneLRs.Right
                    Else
                        iVaneLR = VaneLRs.Left
                    End If
                Catch ex As Exception
                    iVaneLR = VaneLRs.Left
                End Try
            Else
                iVaneLR = VaneLRs.Left
            End If


        End If

    End Sub


    ''' <summary>
    ''' Queues one command line for WMPSendThread and wakes it. Callers add the CRLF terminator
    ''' themselves. While the queue has not been built yet, the command is dropped without error.
    ''' </summary>
    Private Sub SendTCPWMP(sCommand As String)

        If WMPSendQueue IsNot Nothing Then
            SyncLock WMPSendQueue.SyncRoot
                WMPSendQueue.Enqueue(sCommand)
            End SyncLock
            oWMPSendQueueWaiting.Set()
        End If

    End Sub

    ''' <summary>
    ''' The only code path that writes to the TCP client. A command is sent only while connected and
    ''' only after more than 1000 ms have passed since the last received text. Otherwise the item
    ''' stays queued for a later pass.
    ''' </summary>
    Private Sub WMPSendThread()

        Dim sTemp As String
        Console.WriteLine("WMP Send Started")
        While Not gShutdown
            If WMPSendQueue.Count > 0 AndAlso bConnectedWMP Then
                If (Now - dLastWMPReceivedDate).TotalMilliseconds > 1000 Then
                    SyncLock WMPSendQueue.SyncRoot
                        sTemp = WMPSendQueue.Dequeue
                    End SyncLock
                    ' CRLF in the command is logged as the literal text \r\n, so each log entry
                    ' stays on one line.
                    Dim sOutput As String = Replace("Send: " & sTemp & "  QueueDept=" & WMPSendQueue.Count.ToString & " Connected=" & bConnectedWMP.ToString & " ", vbCrLf, "\r\n")
                    Console.WriteLine(sOutput)
                    hsCommon.hsWritelog("zalreVex Debug", sOutput)
                    tcpClientWMP.Send(sTemp)
                End If
                ' Once the queue is empty, the thread blocks on the event until SendTCPWMP adds
                ' something.
                If WMPSendQueue.Count = 0 Then
                    If Not gShutdown Then oWMPSendQueueWaiting.WaitOne()
                End If
            Else
                ' Reached when the queue is empty or the link is down. Each pass sleeps a second.
                ' A backlog above 25 commands is discarded instead of being sent after
                ' reconnection, and a lost connection is reopened from here.
                If WMPSendQueue.Count > 25 Then
                    SyncLock WMPSendQueue.SyncRoot
                        WMPSendQueue.Clear()
                    End SyncLock
                End If
                Thread.Sleep(1000)
                If Not bConnectedWMP Then ConnectWMP()
            End If
        End While
        Console.WriteLine("WMP Send Thread Shutdown")
    End Sub


    ''' <summary>
    ''' True only when this unit has a Power entry and its Accept flag is set. DecodeWMP uses a
    ''' False result to report power through the Mode topic instead.
    ''' </summary>
    Private Function PowerStatusExists() As Boolean

        Dim sKey As String = "Daikin/" & GetID & ":Power"
        Dim oMQTTReport As New MqttReport
        If MQTTReceiveDictionary.TryGetValue(sKey, oMQTTReport) Then
            Return oMQTTReport.Accept
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Handles one received block, which may hold several CRLF-separated lines. Each line is split
    ''' at its first colon. The head's first comma field is the command, and the tail's fields are
    ''' name and value, so "CHN,1:MODE,COOL" gives command CHN, name MODE and value COOL. Most lines
    ''' update a field and end in one JSON message {"item":"value"} on topic Daikin/&lt;id&gt;. An
    ''' exception abandons the rest of the block and is logged with the raw text.
    ''' </summary>
    Private Sub DecodeWMP(wmpString As String)

        ' Stamped before parsing. WMPSendThread sends nothing until more than a second after this
        ' time.
        dLastWMPReceivedDate = Now
        Try
            hsCommon.hsWritelog("zalreVex Debug", "DecodeWMP Received " & wmpString)
            Dim newQueue As New Queue(Of String)
            Dim res() As String = Split(wmpString, vbCrLf)
            For Each s As String In res
                If s <> "" Then
                    newQueue.Enqueue(s)
                End If
            Next
            Do While newQueue.Count > 0
                Dim x As String = newQueue.Dequeue
                Dim i As Integer = InStr(x, ":")
                Dim newData(1) As String
                ' A line without a colon keeps the whole text as the head and uses "," as the
                ' tail, which splits into an empty name and an empty value. PONG depends on this
                ' because its number sits in the head: "PONG,45" gives dData2(1) = "45".
                If i > 0 Then
                    newData(0) = x.Substring(0, i - 1)
                    newData(1) = x.Substring(i)
                Else
                    newData(0) = x
                    newData(1) = ","
                End If

                Dim dData2() As String = newData(0).Split(",")
                Dim sCommand As String = dData2(0)
                Dim sItem As String = ""
                Dim sValue As String
                Dim bVaneDirection As Boolean = False
                Dim dData() As String = newData(1).Split(",")
                Dim nNameValue As String = dData(0)
                If dData.Length > 1 Then
                    sValue = dData(1)
                Else
                    sValue = ""
                End If
                If sValue = "" Then
                    Console.WriteLine("Recv: " & sCommand & " " & nNameValue)
                Else
                    Console.WriteLine("Recv: " & sCommand & " " & nNameValue & "," & sValue)
                End If

                Select Case sCommand
                    ' ID needs at least six tail fields: model, MAC, IP, protocol, version and
                    ' RSSI. With fewer, dData(2) to dData(5) throw, and the remaining lines of the
                    ' block are skipped.
                    Case "ID"
                        Dim sb As New StringBuilder
                        sb.Append("{""ID"":{")
                        sb.Append("""Model:"":""")
                        sb.Append(nNameValue)
                        sb.Append(""",""MAC"":""")
                        sb.Append(sValue)
                        sb.Append(""",""IP"":""")
                        sb.Append(dData(2))
                        sb.Append(""",""Protocol"":""")
                        sb.Append(dData(3))
                        sb.Append(""",""Version"":""")
                        sb.Append(dData(4))
                        sb.Append(""",""RSSI"":""")
                        sb.Append(dData(5))
                        sb.Append("""}}")
                        SendMQTTInternal("Daikin/" & GetID, sb.ToString)
                        sb = Nothing

                    ' INFO lines are forwarded as {"INFO":{"name":"value"}} without changing any
                    ' field.
                    Case "INFO"
                        Dim sb As New StringBuilder
                        sb.Append("{""INFO"":{""")
                        sb.Append(nNameValue)
                        sb.Append(""":""")
                        sb.Append(sValue)
                        sb.Append("""}}")
                        SendMQTTInternal("Daikin/" & GetID, sb.ToString)
                        sb = Nothing

                    Case "CHN"
                        Dim nValue As Double
                        ' A value that does not parse counts as 0. Only the temperature cases use
                        ' this number; the other cases work on the text.
                        If Not Double.TryParse(sValue, nValue) Then
                            nValue = 0
                        End If
                        Select Case nNameValue.ToUpper
                            ' When no accepted Power feature exists, power is shown through the
                            ' Mode topic instead. On publishes the current mode's name from the
                            ' table (Cool, value 3, gives "Cool"), and off publishes "Off". In
                            ' both cases the Power item itself is published at the end as "On" or
                            ' "Off".
                            Case "ONOFF"
                                '//OnOff To Daikin object and flag for secondary processing after H1SVR parameters are known
                                bOn = sValue.ToUpper = "ON"

                                sItem = "Power"
                                If bOn Then
                                    If (Not PowerStatusExists()) Then
                                        '//create topic for mode vgp
                                        Dim oSDP1 = New String() {"None", "Off", "Dry", "Cool", "Heat", "None", "Fan", "Auto"}
                                        sValue = oSDP1(GetModeValue())
                                        Dim sb As New StringBuilder
                                        sb.Append("{""")
                                        sb.Append("Mode")
                                        sb.Append(""":""")
                                        sb.Append(sValue)
                                        sb.Append("""}")
                                        SendMQTTInternal("Daikin/" & GetID, sb.ToString)
                                        sb = Nothing
                                    End If
                                    sValue = "On"
                                Else
                                    sValue = "Off"
                                    If (Not PowerStatusExists()) Then
                                        Dim sb As New StringBuilder
                                        sb.Append("{""")
                                        sb.Append("Mode")
                                        sb.Append(""":""")
                                        sb.Append(sValue)
                                        sb.Append("""}")
                                        SendMQTTInternal("Daikin/" & GetID, sb.ToString)
                                        sb = Nothing
                                    End If

                                End If

                            Case "MODE"
                                '//Mode To Daikin object
                                iMode = ParseMode(sValue)
                                ' Names are indexed by GetModeValue, so a parsed mode never
                                ' produces position 1 (Off) or 5. An unrecognised mode parses to
                                ' None, which gives index 0, "None".
                                Dim oSDP1 = New String() {"None", "Off", "Dry", "Cool", "Heat", "None", "Fan", "Auto"}
                                sValue = oSDP1(GetModeValue())
                                sItem = "Mode"

                            Case "SETPTEMP"
                                '//Command the Daikin device to Setpoint
                                Dim dTemp As Double
                                ' Values arrive in tenths of a degree Celsius. 215 becomes 21.5,
                                ' or 215 * 0.18 + 32 = 70.7 when the global scale is Fahrenheit.
                                ' The stored setpoint is therefore in the display scale.
                                If gGlobalTempScaleF Then
                                    dTemp = (nValue * 0.18) + 32
                                    sValue = Math.Round(dTemp, 1).ToString
                                Else
                                    sValue = Math.Round(nValue * 0.1, 1).ToString
                                End If
                                iSetPoint = sValue
                                sItem = "TempSetpoint"
                                ' TempSetpoint2 to 4 are published here, one message each.
                                ' TempSetpoint itself is published by the common step at the end,
                                ' so all four setpoint features get the same value.
                                For i = 2 To 4
                                    Dim sb As New StringBuilder
                                    sb.Append("{""")
                                    sb.Append(sItem & i.ToString)
                                    sb.Append(""":""")
                                    sb.Append(sValue)
                                    sb.Append("""}")
                                    SendMQTTInternal("Daikin/" & GetID, sb.ToString)
                                    sb = Nothing
                                Next

                            Case "FANSP"
                                '//FanMode To Daikin object
                                iFan = parseFan(sValue)
                                ' The index comes from GetFanValue. FANSP "3" parses to F3, value
                                ' 5, name "F3". An unrecognised value parses to None, value 2,
                                ' which shows as "Auto".
                                Dim oSDP1 = New String() {"Auto", "Quiet", "Auto", "F1", "F2", "F3", "F4", "F5"}
                                sValue = oSDP1(GetFanValue)
                                sItem = "Fan"

                            Case "VANEUD"
                                '//FanDirection To Daikin object
                                iVaneUD = ParseVaneUD(sValue)
                                sItem = "VaneUD"
                                ' A change to either vane also republishes FanDirection, derived
                                ' from both vanes. For example, VaneLR Right with VaneUD Down
                                ' gives 3, "HorAndVert".
                                bVaneDirection = True

                            Case "VANELR"
                                '//FanDirection To Daikin object
                                iVaneLR = ParseVaneLR(sValue)
                                sItem = "VaneLR"
                                bVaneDirection = True

                                '//WMP does not have HumiditySetpoint

                            Case "AMBTEMP", "AMBTMP"
                                '//InsideTemperature
                                Dim dTemp As Double
                                ' Same tenths scaling as SETPTEMP: 235 becomes 23.5 °C, or 74.3
                                ' °F.
                                If gGlobalTempScaleF Then
                                    dTemp = (nValue * 0.18) + 32
                                    sValue = Math.Round(dTemp, 1).ToString
                                Else
                                    sValue = Math.Round(nValue * 0.1, 1).ToString
                                End If
                                iInsideTemperature = sValue
                                sItem = "InsideTemp"

                            ' ERRSTATUS is forwarded as {"ERROR":{"name":"value"}} and sets no
                            ' item, so nothing else is published for it.
                            Case "ERRSTATUS"
                                Dim sb As New StringBuilder
                                sb.Append("{""ERROR"":{""")
                                sb.Append(nNameValue)
                                sb.Append(""":""")
                                sb.Append(sValue)
                                sb.Append("""}}")
                                SendMQTTInternal("Daikin/" & GetID, sb.ToString)
                                sb = Nothing

                            Case Else
                                Console.WriteLine("Unknown CHN Response " & nNameValue)
                        End Select

                    ' The reply number is rounded to a whole number and published as PingPong. A
                    ' missing or non-numeric number gives 0.
                    Case "PONG"
                        Dim nValue As Double
                        If dData2.Length > 1 Then
                            If Not Double.TryParse(dData2(1), nValue) Then
                                nValue = 0
                            End If
                        Else
                            nValue = 0
                        End If
                        sValue = Math.Round(nValue, 0).ToString
                        sItem = "PingPong"

                    ' ACK lines are accepted silently and publish nothing.
                    Case "ACK"

                    Case Else
                        Console.WriteLine("Unknown Response " & sCommand)
                End Select

                ' Only cases that set sItem reach this message. When bVaneDirection is set, the
                ' same object also carries the derived FanDirection name.
                If sItem <> "" Then
                    Dim sb As New StringBuilder
                    sb.Append("{""")
                    sb.Append(sItem)
                    sb.Append(""":""")
                    sb.Append(sValue)
                    If bVaneDirection Then
                        sb.Append(""",""FanDirection"":""")
                        Dim oTempSDP = New String() {"None", "Vertical", "Horizontal", "HorAndVert"}
                        sb.Append(oTempSDP(GetFanDirectionValue))
                        sb.Append("""}")
                    Else
                        sb.Append("""}")
                    End If
                    SendMQTTInternal("Daikin/" & GetID, sb.ToString)
                    sb = Nothing
                End If

            Loop

        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex Debug", "DecodeWMP " & wmpString, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Looks up every key registered for the feature ref and swaps "Mode" for "Power" in it. It
    ''' returns Accept of the first Power entry found, so "Daikin/x:Mode" checks "Daikin/x:Power". A
    ''' ref with no registered keys, or with no matching Power entry, gives False.
    ''' </summary>
    Private Function PowerDeviceExists(iRef As Integer) As Boolean

        Dim oMQTTReport As New MqttReport
        Dim GroupKeys() As String
        If MQTTReceiveRefDictionary.ContainsKey(iRef) Then
            GroupKeys = MQTTReceiveRefDictionary(iRef)
            For Each key As String In GroupKeys
                Dim sPowerKey As String = Replace(key, "Mode", "Power")
                If MQTTReceiveDictionary.TryGetValue(sPowerKey, oMQTTReport) Then
                    Return oMQTTReport.Accept
                End If
            Next
        End If
        Return False

    End Function

    ''' <summary>
    ''' Entry point for a value set on one of this unit's features, named by sEndPoint. HTTP units
    ''' change a property, whose setter sends the full control state. WMP units queue one or two SET
    ''' lines. Unknown endpoints do nothing, and errors are logged rather than raised.
    ''' </summary>
    Public Sub CommandDaikin(sEndPoint As String, nValue As Double, iRef As Integer)
        Try
            Console.WriteLine("CommandDaikin " & sEndPoint & " to " & nValue.ToString)
            Dim sValue As String = nValue.ToString
            If iProtocol <> Protocols.WMP Then
                '//Using HTTP instead of Monitor via TCP
                Select Case sEndPoint
                    Case "Mode"
                        ' Mode value 1 is the feature's Off entry, so it turns power off and keeps
                        ' the last mode. Any other value sets the mode and also switches the unit
                        ' on, unless the unit has an accepted Power feature that controls power by
                        ' itself.
                        If nValue = 1 Then
                            OffOn = False
                        Else
                            Mode = ParseMode(sValue)
                            If Not PowerDeviceExists(iRef) Then '//don't issue On if Turning parent Mode on from antoher Device
                                OffOn = True
                            End If
                        End If

                    Case "Power"
                        OffOn = nValue = 1

                    ' Values above 100 are taken as tenths. Fahrenheit is then converted to the
                    ' Celsius the unit expects: 705 becomes 70.5, then (70.5 - 32) / 1.8 ≈ 21.4.
                    Case "TempSetpoint", "TempSetpoint2", "TempSetpoint3", "TempSetpoint4"
                        Dim dTemp As Double = nValue
                        If nValue > 100 Then dTemp = nValue * 0.1
                        If gGlobalTempScaleF Then
                            dTemp = (dTemp - 32) / 1.8
                        End If
                        SetPoint = dTemp

                    Case "HumSetpoint"
                        Humidity = nValue

                    ' parseFan reads the feature number here: 0 is Auto, 1 Silence, and 3 to 7 are
                    ' F1 to F5. 2 has no match and gives None.
                    Case "Fan"
                        Fan = parseFan(sValue)

                    Case "FanDirection"
                        FanDirection = ParseFanDirection(sValue)

                    Case "Streamer"
                        StreamerOffOn = ParseStreamer(sValue)

                    ' PowerMode's setter does not store the requested value. The field is updated
                    ' from the unit's reply in UpdateDaikinPowerState.
                    Case "PowerMode"
                        Dim iValue As PowerModes
                        If nValue = 1 Then
                            iValue = PowerModes.Powerful
                        ElseIf nValue = 2 Then
                            iValue = PowerModes.Economy
                        Else
                            iValue = PowerModes.None
                        End If
                        PowerMode = iValue

                    Case Else

                End Select
            Else
                '//Use Monitor via TCP
                Select Case sEndPoint
                    Case "Mode"
                        If nValue = 1 Then
                            SendTCPWMP("SET,1:ONOFF,OFF" + vbCrLf)
                        Else
                            ' The mode goes out as the enum name, so 3 gives "SET,1:MODE,Cool". As
                            ' over HTTP, ON follows only when no accepted Power feature takes that
                            ' role.
                            SendTCPWMP("SET,1:MODE," & ParseMode(nValue.ToString).ToString & vbCrLf)
                            If Not PowerDeviceExists(iRef) Then '//don't issue On if Turning parent Mode on from antoher Device
                                SendTCPWMP("SET,1:ONOFF,ON" + vbCrLf)
                            End If
                        End If

                    Case "Power"
                        Dim sValueX As String
                        If nValue = 1 Then
                            sValueX = "ON"
                        Else
                            sValueX = "OFF"
                        End If
                        SendTCPWMP("SET,1:ONOFF," & sValueX & vbCrLf)

                    Case "TempSetpoint", "TempSetpoint2", "TempSetpoint3", "TempSetpoint4"
                        Dim dTemp As Double = nValue
                        If nValue > 100 Then dTemp = nValue * 0.1
                        If gGlobalTempScaleF Then
                            dTemp = (dTemp - 32) / 1.8
                        End If
                        ' The unit takes tenths of a degree Celsius, so 21.5 is sent as 215.
                        SendTCPWMP("SET,1:SETPTEMP," & Math.Round(dTemp * 10, 0).ToString & vbCrLf)

                    Case "Fan"
                        ' Indexed by the feature value: 0 to 2 send Auto, and 3 to 7 send fan
                        ' speeds 1 to 5. A value above 7 throws, and the Catch below logs it.
                        Dim oSDP1 = New String() {"Auto", "Auto", "Auto", "1", "2", "3", "4", "5"}
                        SendTCPWMP("SET,1:FANSP," & oSDP1(nValue) & vbCrLf)

                    Case "FanDirection"
                        ' Each direction is sent as two vane commands: 0 is UP/LEFT, 1 DOWN/LEFT,
                        ' 2 UP/RIGHT, and anything else DOWN/RIGHT. GetFanDirectionValue reads
                        ' these same pairs back as 0 to 3.
                        If nValue = 0 Then
                            SendTCPWMP("SET,1:VANEUD,UP" + vbCrLf)
                            SendTCPWMP("SET,1:VANELR,LEFT" + vbCrLf)
                        ElseIf nValue = 1 Then
                            SendTCPWMP("SET,1:VANEUD,DOWN" + vbCrLf)
                            SendTCPWMP("SET,1:VANELR,LEFT" + vbCrLf)
                        ElseIf nValue = 2 Then
                            SendTCPWMP("SET,1:VANEUD,UP" + vbCrLf)
                            SendTCPWMP("SET,1:VANELR,RIGHT" + vbCrLf)
                        Else
                            SendTCPWMP("SET,1:VANEUD,DOWN" + vbCrLf)
                            SendTCPWMP("SET,1:VANELR,RIGHT" + vbCrLf)
                        End If

                    Case Else

                End Select
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex Debug", "CommandDaikin " & sEndPoint & " to " & nValue.ToString, ex)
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

    ''' <summary>
    ''' Each value setter below takes Lock, stores its field and sends the full control state with
    ''' UpdateDaikinState. One change therefore resends power, mode, setpoint, humidity, fan and
    ''' direction together.
    ''' </summary>
    Public Property OffOn As Boolean
        Get
            Return bOn
        End Get
        Set(value As Boolean)
            Lock.dl()
            bOn = value
            UpdateDaikinState()
            Lock.Unlock()
        End Set
    End Property

    ''' <summary>
    ''' The streamer uses its own request instead of the full state. The field is set before the
    ''' request and then overwritten from the reply's adv value when that value is recognised.
    ''' </summary>
    Public Property StreamerOffOn As Boolean
        Get
            Return bStreamerOn
        End Get
        Set(value As Boolean)
            Lock.dl()
            bStreamerOn = value
            UpdateDaikinStreamerState(value)
            Lock.Unlock()
        End Set
    End Property

    Public Property Mode As DaikinModes
        Get
            Return iMode
        End Get
        Set(value As DaikinModes)
            Lock.dl()
            iMode = value
            UpdateDaikinState()
            Lock.Unlock()
        End Set
    End Property

    Public Property SetPoint As Double
        Get
            Return iSetPoint
        End Get
        Set(value As Double)
            Lock.dl()
            iSetPoint = value
            UpdateDaikinState()
            Lock.Unlock()
        End Set
    End Property

    Public Property Humidity As Double
        Get
            Return iHumidity
        End Get
        Set(value As Double)
            Lock.dl()
            iHumidity = value
            UpdateDaikinState()
            Lock.Unlock()
        End Set
    End Property

    ''' <summary>
    ''' Nothing changes unless the unit has an accepted PowerMode feature entry. In that case the
    ''' stored mode is taken from the reply.
    ''' </summary>
    Public Property PowerMode As PowerModes
        Get
            Return iPowerMode
        End Get
        Set(value As PowerModes)
            Lock.dl()
            UpdateDaikinPowerState(value)
            Lock.Unlock()
        End Set
    End Property

    Public Property Fan As FanModes
        Get
            Return iFan
        End Get
        Set(value As FanModes)
            Lock.dl()
            iFan = value
            UpdateDaikinState()
            Lock.Unlock()
        End Set
    End Property

    ''' <summary>
    ''' For WMP the getter derives the value from the vanes: Right+Down gives VerticalAndHorizontal,
    ''' Right+Up Vertical, Left+Down Horizontal and Left+Up None. The setter stores iFanDirection
    ''' for either protocol.
    ''' </summary>
    Public Property FanDirection As FanDirections
        Get
            If iProtocol <> Protocols.WMP Then
                Return iFanDirection
            Else
                Dim iValue As FanDirections
                If iVaneLR = VaneLRs.Right Then
                    If iVaneUD = VaneUDs.Down Then
                        iValue = FanDirections.VerticalAndHorizontal
                    Else
                        iValue = FanDirections.Vertical
                    End If
                Else
                    If iVaneUD = VaneUDs.Down Then
                        iValue = FanDirections.Horizontal
                    Else
                        iValue = FanDirections.None
                    End If
                End If
                Return iValue
            End If
        End Get
        Set(value As FanDirections)
            Lock.dl()
            iFanDirection = value
            UpdateDaikinState()
            Lock.Unlock()
        End Set
    End Property

    ''' <summary>
    ''' The timer is not part of the query string, yet setting it still resends the control state.
    ''' </summary>
    Public Property Timer As Object
        Get
            Return oTimer
        End Get
        Set(value As Object)
            Lock.dl()
            oTimer = value
            UpdateDaikinState()
            Lock.Unlock()
        End Set
    End Property

    Public ReadOnly Property InsideTemperature As Double
        Get
            Return iInsideTemperature
        End Get
    End Property

    Public ReadOnly Property OutsideTemperature As Double
        Get
            Return iOutsideTemperature
        End Get
    End Property

    ''' <summary>
    ''' Sends one set_control_info request carrying every setting. With power on, Cool, setpoint
    ''' 21.4, humidity 0, fan Auto and direction None, the query is
    ''' pow=1&amp;mode=3&amp;stemp=21&amp;shum=50&amp;f_rate=A&amp;f_dir=0. The reply is not
    ''' examined, and the fields are not reread until the next poll.
    ''' </summary>
    Private Sub UpdateDaikinState()

        '{"pow":"1","mode":"4","stemp":"21","shum":"0","f_rate":"5","f_dir":"2"}

        Dim sb As New StringBuilder
        sb.Append("pow=")
        sb.Append(GetPowerCommand)
        sb.Append("&mode=")
        sb.Append(GetModeCommand)
        sb.Append("&stemp=")
        sb.Append(GetSetpointCommand)
        sb.Append("&shum=")
        sb.Append(GetHumidityCommand)
        sb.Append("&f_rate=")
        sb.Append(GetFanCommand)
        sb.Append("&f_dir=")
        sb.Append(GetFanDirectionCommand)

        Dim response As String = RestConnector.SubmitGet(Me.GetHost & SET_CONTROL_INFO & "?" & sb.ToString, Header)

    End Sub

    ''' <summary>
    ''' Acts only when the unit has an accepted PowerMode feature entry. The reply's adv value
    ''' decides the stored mode: "12" is Economy, "2" Powerful, and "0" or an empty adv None. Any
    ''' other value, or no adv key at all, keeps the previous mode. The resulting number is then
    ''' written to the feature.
    ''' </summary>
    Private Sub UpdateDaikinPowerState(requestedPowerMode As PowerModes)
        '//{"set_spmode": "1" ,  "spmode_kind": "1"} Powerful
        '//{"set_spmode": "1" ,  "spmode_kind": "2"} Economy
        '//{"set_spmode": "0" ,  "spmode_kind": "1"} None

        '//First blind issue Powerful or Economy powermode
        '//Then check -   {'adv': '', 'stemp': '26.0', 'shum': '--', 'dt1': '27.0', 'dt2': 'M', 'dt3': '26.0', 'dt4': '26.0', 'dt5': '26.0', 'dt7': '--', 'dh1': 'AUTO', 'dh2': '50', 'dh3': 'AUTO', 'dh4': '--', 'dh5': '0', 'dh7': '--', 'dhh': '32', 'b_mode': '3', 'b_stemp': '18.0', 'b_shum': '--', 'alert': '255'}
        '//for the Economy or Powerful status from adv value

        Dim sDevice As String = "Daikin/" & Me.GetID
        Dim oMQTTReport As New MqttReport
        If MQTTReceiveDictionary.TryGetValue(sDevice & ":PowerMode", oMQTTReport) Then
            If oMQTTReport.Accept Then
                Dim response As String = RestConnector.SubmitGet(Me.GetHost & SET_SPECIAL_CONTROL_INFO & "?" & GetPowerModeCommmand(requestedPowerMode), Header)
                Dim sAdv As String = GetAdvKey(response)
                If sAdv = "12" Then
                    iPowerMode = PowerModes.Economy
                ElseIf sAdv = "2" Then
                    iPowerMode = PowerModes.Powerful
                ElseIf sAdv = "0" Then
                    iPowerMode = PowerModes.None
                End If
                oMQTTReport.Payload = GetPowerModeValue.ToString
                oMQTTReport.LastDate = Now
                SetDeviceValueString(oMQTTReport)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Acts only when an accepted Streamer entry exists. An adv of "13" means on, and "0" or an
    ''' empty adv means off. Any other reply keeps the value the setter stored before the request.
    ''' </summary>
    Private Sub UpdateDaikinStreamerState(requestedStreamerState As Boolean)
        '//{"set_streamer" "OnOff"}
        '//Response example: pow=1&mode=3&stemp=22.0&shum=0&f_rate=B&f_dir=0&streamer=13,100,1 fCloudMapStatus= StreamerMapping=2 HumidificationMapping=2 batchPartPowerMap=2

        Dim sDevice As String = "Daikin/" & Me.GetID
        Dim oMQTTReport As New MqttReport
        If MQTTReceiveDictionary.TryGetValue(sDevice & ":Streamer", oMQTTReport) Then
            If oMQTTReport.Accept Then
                Dim response As String = RestConnector.SubmitGet(Me.GetHost & SET_SPECIAL_CONTROL_INFO & "?" & GetStreamerCommmand(requestedStreamerState), Header)
                Dim sAdv As String = GetAdvKey(response)
                If sAdv = "13" Then
                    bStreamerOn = True
                ElseIf sAdv = "0" Then
                    bStreamerOn = False
                End If
                oMQTTReport.Payload = bStreamerOn.ToString
                oMQTTReport.LastDate = Now
                SetDeviceValueString(oMQTTReport)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Searches comma-separated key=value pairs for a key that is exactly "adv". "ret=OK,adv=12"
    ''' gives "12", "adv=" gives "0", and no adv key gives "". Pairs that do not split into exactly
    ''' two parts on "=" are skipped.
    ''' </summary>
    Public Function GetAdvKey(controlInfo As String) As String

        Dim pairs() As String = controlInfo.Split(",")
        For Each sKeyValue As String In pairs
            Dim sKeyValueData() As String = sKeyValue.Split("=")
            If sKeyValueData.Length = 2 Then
                Dim sKey As String = sKeyValueData(0)
                Dim sValue2 As String = sKeyValueData(1)
                If sKey = "adv" Then
                    If sValue2 = "" Then
                        Return "0"
                    Else
                        Return sValue2
                    End If
                End If
            End If
        Next
        Return ""
    End Function

    Private Function GetPowerCommand() As String
        Return GetPowerValue()
    End Function

    Private Function GetPowerValue() As String
        If OffOn Then
            Return "1"
        Else
            Return "0"
        End If
    End Function

    Private Function GetModeCommand() As String
        Return GetModeValue().ToString
    End Function

    ''' <summary>
    ''' Uses an explicit mapping rather than a cast, so None (enum value 1) yields 0. The WMP name
    ''' tables read 0 as "None" and keep 1 for Off.
    ''' </summary>
    Private Function GetModeValue() As Double
        If iMode = DaikinModes.Auto Then
            Return 7
        ElseIf iMode = DaikinModes.Cool Then
            Return 3
        ElseIf iMode = DaikinModes.Dry Then
            Return 2
        ElseIf iMode = DaikinModes.Fan Then
            Return 6
        ElseIf iMode = DaikinModes.Heat Then
            Return 4
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' The unit's f_rate uses letters for the first two speeds. Auto (0) becomes "A" and Silence
    ''' (1) becomes "B". F1 to F5 are sent as "3" to "7", and None as "2".
    ''' </summary>
    Private Function GetFanCommand() As String
        Dim nValue As Integer = GetFanValue()
        Select Case nValue
            Case 0
                Return "A"
            Case 1
                Return "B"
            Case Else
                Return nValue.ToString
        End Select

    End Function

    Private Function GetFanValue() As Double

        If iFan = FanModes.Auto Then
            Return 0
        ElseIf iFan = FanModes.Silence Then
            Return 1
        ElseIf iFan = FanModes.None Then
            Return 2
        ElseIf iFan = FanModes.F1 Then
            Return 3
        ElseIf iFan = FanModes.F2 Then
            Return 4
        ElseIf iFan = FanModes.F3 Then
            Return 5
        ElseIf iFan = FanModes.F4 Then
            Return 6
        ElseIf iFan = FanModes.F5 Then
            Return 7
        Else
            Return 8
        End If

    End Function

    Private Function GetFanDirectionCommand() As String
        Return GetFanDirectionValue().ToString
    End Function

    ''' <summary>
    ''' For HTTP it returns the stored f_dir number. For WMP it combines the vanes: Left+Up is 0,
    ''' Left+Down 1, Right+Up 2 and Right+Down 3. A stored HTTP value outside 0 to 3 falls through
    ''' to 0.
    ''' </summary>
    Private Function GetFanDirectionValue() As Double
        If iProtocol <> Protocols.WMP Then
            If iFanDirection = FanDirections.Horizontal Then
                Return 2
            ElseIf iFanDirection = FanDirections.None Then
                Return 0
            ElseIf iFanDirection = FanDirections.Vertical Then
                Return 1
            ElseIf iFanDirection = FanDirections.VerticalAndHorizontal Then
                Return 3
            End If
        Else
            If iVaneLR = VaneLRs.Right Then
                If iVaneUD = VaneUDs.Down Then
                    Return 3
                Else
                    Return 2
                End If
            Else
                If iVaneUD = VaneUDs.Down Then
                    Return 1
                Else
                    Return 0
                End If
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Leaving special mode sends set_spmode=0, and spmode_kind is still included as 1.
    ''' </summary>
    Private Function GetPowerModeCommmand(requestedPowerMode As PowerModes) As String
        If requestedPowerMode = PowerModes.Powerful Then
            '//Powerful
            Return "set_spmode=1&spmode_kind=1"
        ElseIf requestedPowerMode = PowerModes.Economy Then
            '//Economy
            Return "set_spmode=1&spmode_kind=2"
        Else
            '//Off
            Return "set_spmode=0&spmode_kind=1"
        End If
    End Function

    Private Function GetStreamerCommmand(requestedStreamerState As Boolean) As String
        If requestedStreamerState Then
            '//On
            Return "en_streamer=1"
        Else
            '//Off
            Return "en_streamer=0"
        End If
    End Function

    ''' <summary>
    ''' Numbers match the PowerMode feature's list order: 0 None, 1 Powerful, 2 Economy.
    ''' </summary>
    Private Function GetPowerModeValue() As Double

        If iPowerMode = PowerModes.Powerful Then
            Return 1
        ElseIf iPowerMode = PowerModes.Economy Then
            Return 2
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Converts to Integer first, so the unit receives whole degrees (21.4 becomes 21). It then
    ''' clamps to the range for the mode: Auto 18 to 31, Cool 18 to 33, and every other mode 10 to
    ''' 31. For example, Heat at 35 gives 31 and Cool at 15 gives 18.
    ''' </summary>
    Private Function GetSetpointCommand() As String

        Dim nValue As Integer = iSetPoint

        If iMode = DaikinModes.Auto Then
            If nValue > 31 Then
                nValue = 31
            ElseIf nValue < 18 Then
                nValue = 18
            End If
        ElseIf iMode = DaikinModes.Cool Then
            If nValue > 33 Then
                nValue = 33
            ElseIf nValue < 18 Then
                nValue = 18
            End If
        Else
            If nValue > 31 Then
                nValue = 31
            ElseIf nValue < 10 Then
                nValue = 10
            End If
        End If
        Return nValue.ToString

    End Function

    ''' <summary>
    ''' Sends whole percent. Any value below 10 or above 90 is sent as 50.
    ''' </summary>
    Private Function GetHumidityCommand() As String


        Dim nValue As Integer = iHumidity
        If nValue < 10 OrElse nValue > 90 Then nValue = 50
        Return nValue.ToString

    End Function

    ''' <summary>
    ''' Ignores case. Every value other than UP, including empty text, gives Down.
    ''' </summary>
    Private Function ParseVaneUD(value As String) As VaneUDs

        If value.ToUpper = "UP" Then
            Return VaneUDs.Up
        Else
            Return VaneUDs.Down
        End If

    End Function

    ''' <summary>
    ''' Ignores case. Every value other than RIGHT gives Left.
    ''' </summary>
    Private Function ParseVaneLR(value As String) As VaneLRs

        If value.ToUpper = "RIGHT" Then
            Return VaneLRs.Right
        Else
            Return VaneLRs.Left
        End If

    End Function

    ''' <summary>
    ''' Only "1" means on; "0" and any other text mean off.
    ''' </summary>
    Private Function ParsePower(value As String) As Boolean

        Return value = "1"

    End Function

    ''' <summary>
    ''' Accepts both the unit's mode numbers and WMP mode names. "0", "1" and "7" all give Auto, and
    ''' names match regardless of case. Anything else gives None, which GetModeValue turns into 0.
    ''' </summary>
    Private Function ParseMode(value As String) As DaikinModes

        If value = "0" OrElse value = "1" OrElse value = "7" Then
            Return DaikinModes.Auto
        ElseIf value = "2" Then
            Return DaikinModes.Dry
        ElseIf value = "3" Then
            Return DaikinModes.Cool
        ElseIf value = "4" Then
            Return DaikinModes.Heat
        ElseIf value = "6" Then
            Return DaikinModes.Fan
        Else

            Select Case value.ToLower
                Case "heat"
                    Return DaikinModes.Heat
                Case "cool"
                    Return DaikinModes.Cool
                Case "fan"
                    Return DaikinModes.Fan
                Case "dry"
                    Return DaikinModes.Dry
                Case "auto"
                    Return DaikinModes.Auto
                Case Else
                    Return DaikinModes.None
            End Select
        End If

    End Function

    ''' <summary>
    ''' Only "1" turns the streamer on.
    ''' </summary>
    Private Function ParseStreamer(value As String) As Boolean

        Return value = "1"

    End Function

    ''' <summary>
    ''' HTTP accepts the f_rate letters and the matching feature numbers. WMP accepts AUTO in any
    ''' case and speeds 1 to 5, so FANSP "1" gives F1 (value 3). Unmatched text, including the HTTP
    ''' value "2", returns None.
    ''' </summary>
    Private Function parseFan(value As String) As FanModes

        If iProtocol <> Protocols.WMP Then

            If value = "A" OrElse value = "0" Then
                Return FanModes.Auto
            ElseIf value = "B" OrElse value = "1" Then
                Return FanModes.Silence
            ElseIf value = "3" Then
                Return FanModes.F1
            ElseIf value = "4" Then
                Return FanModes.F2
            ElseIf value = "5" Then
                Return FanModes.F3
            ElseIf value = "6" Then
                Return FanModes.F4
            ElseIf value = "7" Then
                Return FanModes.F5
            End If

        Else

            Select Case value.ToLower
                Case "auto"
                    Return FanModes.Auto
                Case "1"
                    Return FanModes.F1
                Case "2"
                    Return FanModes.F2
                Case "3"
                    Return FanModes.F3
                Case "4"
                    Return FanModes.F4
                Case "5"
                    Return FanModes.F5
            End Select
        End If

        Return FanModes.None

    End Function

    ''' <summary>
    ''' Any other text reaches no Return, so the function returns the enum's zero value, None.
    ''' </summary>
    Private Function ParseFanDirection(value As String) As FanDirections

        If value = "0" Then
            Return FanDirections.None
        ElseIf value = "1" Then
            Return FanDirections.Vertical
        ElseIf value = "2" Then
            Return FanDirections.Horizontal
        ElseIf value = "3" Then
            Return FanDirections.VerticalAndHorizontal
        Else

        End If


    End Function

    ''' <summary>
    ''' An empty adv means no special mode, "2" means Powerful and "12" Economy. Any other text
    ''' reaches no Return and gives the zero value, None.
    ''' </summary>
    Private Function ParsePowerMode(value As String) As PowerModes


        If value = "" Then
            Return PowerModes.None
        ElseIf value = "2" Then
            Return PowerModes.Powerful
        ElseIf value = "12" Then
            Return PowerModes.Economy
        Else

        End If


    End Function


    ''' <summary>
    ''' For WMP this only queues requests: a PING, or ID, INFO and seven GETs, whose answers come
    ''' back through DecodeWMP. For HTTP it reads control info and sensor info synchronously and
    ''' updates the fields and the stored payloads. It then refreshes the features through UpdateHS.
    ''' </summary>
    Private Sub ReadDaikinState(Optional ping As Boolean = False)
        Try
            Try
                If iProtocol = Protocols.WMP Then
                    If ping Then
                        SendTCPWMP("PING" + vbCrLf)
                    Else
                        SendTCPWMP("ID" + vbCrLf)
                        SendTCPWMP("INFO" + vbCrLf)
                        ' These GETs cover each CHN item that DecodeWMP turns into a field.
                        Dim LookUp = New String() {"ONOFF", "MODE", "SETPTEMP", "FANSP", "VANEUD", "VANELR", "AMBTEMP"}
                        For Each sCommand As String In LookUp
                            SendTCPWMP("GET,1:" & sCommand + vbCrLf)
                        Next
                    End If
                Else
                    '//http://<device_hostname_or_ip>/aircon/get_control_info
                    Lock.dl()
                    ' Each HTTP read holds Lock, so a property setter cannot send a set request in
                    ' the middle of it.
                    Dim response As String = RestConnector.SubmitGet(GetHost & GET_CONTROL_INFO, Header)
                    '//ret=OK,pow=0,mode=3,adv=,stemp=18.0,shum=--,dt1=18.0,dt2=M,dt3=18.0,dt4=18.0,dt5=18.0,dt7=18.0,dh1=AUTO,dh2=50,dh3=AUTO,dh4=0,dh5=0,dh7=AUTO,dhh=50,b_mode=3,b_stemp=18.0,b_shum=--,alert=255,f_rate=B,f_dir=0,b_f_rate=A,b_f_dir=0
                    If response IsNot Nothing AndAlso response <> "" Then

                        ' The reply is a comma-separated list of key=value pairs. A pair without
                        ' exactly one "=" is skipped.
                        Dim pairs() As String = response.Split(",")
                        For Each sKeyValue As String In pairs
                            Dim sKeyValueData() As String = sKeyValue.Split("=")
                            Dim publishToHS As Boolean = False
                            If sKeyValueData.Length = 2 Then
                                Dim sKey As String = sKeyValueData(0)
                                Dim sValue As String = sKeyValueData(1)
                                Dim sKeyFind As String = "Daikin/" & Me.GetID & ":" & sKey
                                Dim oMqttReport As MqttReport
                                Select Case sKey
                                    Case "ret"

                                    Case "pow"
                                        bOn = ParsePower(sValue)
                                    Case "mode"
                                        iMode = ParseMode(sValue)
                                    Case "stemp"
                                        ' "--" and other non-numeric text come back from
                                        ' ParseDecimal as -99.9 and leave the field unchanged.
                                        Dim nTemp As Double = ParseDecimal(sValue)
                                        If nTemp > -99 Then iSetPoint = nTemp
                                    Case "shum"
                                        Dim nTemp As Double = ParseDecimal(sValue)
                                        If nTemp > -99 Then iHumidity = nTemp
                                    Case "f_rate"
                                        iFan = parseFan(sValue)
                                    Case "f_dir"
                                        iFanDirection = ParseFanDirection(sValue)
                                    Case "adv"
                                        iPowerMode = ParsePowerMode(sValue)
                                    ' An unknown key, such as dt1 or b_mode, gets a dictionary
                                    ' entry the first time it is seen, and that entry is saved to
                                    ' the database. Later polls can then store its payload. Only
                                    ' these keys are pushed to a feature, and only when Accept is
                                    ' set.
                                    Case Else
                                        publishToHS = True
                                        Dim oMqttReportX As New MqttReport
                                        If Not MQTTReceiveDictionary.ContainsKey(sKeyFind) Then

                                            oMqttReportX = New MqttReport
                                            With oMqttReportX
                                                .Init()
                                                .Source = sKeyFind
                                                .PluginDevice = 1
                                            End With
                                            MQTTReceiveDictionaryAdd(sKeyFind, oMqttReportX)
                                            Database.SaveReceive(oMqttReportX)

                                        End If

                                End Select
                                ' Known keys also get their payload and date refreshed when an
                                ' entry exists, but their features are updated from the fields by
                                ' UpdateHS.
                                oMqttReport = New MqttReport
                                If MQTTReceiveDictionary.TryGetValue(sKeyFind, oMqttReport) Then
                                    oMqttReport.Payload = sValue
                                    oMqttReport.LastDate = Now
                                    If publishToHS Then
                                        If oMqttReport.Accept Then
                                            SetDeviceValueString(oMqttReport)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                    Lock.Unlock()

                    '//http://<device_hostname_or_ip>/aircon/get_sensor_info
                    Lock.dl()
                    ' Sensor info supplies the indoor and outdoor temperatures. The ret, err, hhum
                    ' and cmpfreq keys are read but not used.
                    Dim response2 As String = RestConnector.SubmitGet(GetHost & GET_SENSOR_INFO, Header)
                    '//ret=OK,htemp=26,hhum=--,otemp=22,err=0,cmpfreq=0

                    If response2 IsNot Nothing AndAlso response2 <> "" Then

                        Dim pairs() As String = response2.Split(",")
                        For Each sKeyValue As String In pairs
                            Dim sKeyValueData() As String = sKeyValue.Split("=")
                            If sKeyValueData.Length = 2 Then
                                Dim sKey As String = sKeyValueData(0)
                                Dim sValue As String = sKeyValueData(1)
                                Dim bPublish As Boolean = False
                                Dim sUpdate As String = ""
                                Select Case sKey
                                    Case "ret"

                                    Case "htemp"
                                        iInsideTemperature = ParseDecimal(sValue)
                                        bPublish = True
                                        sUpdate = "InsideTemp"
                                    Case "otemp"
                                        iOutsideTemperature = ParseDecimal(sValue)
                                        bPublish = True
                                        sUpdate = "OutsideTemp"
                                    Case "err"

                                    Case "hhum"

                                    Case "cmpfreq"

                                    Case Else

                                End Select
                                ' Only the payload and date are stored here. The feature values
                                ' follow from the fields when UpdateHS runs below.
                                If bPublish Then
                                    Dim sKeyFind As String = "Daikin/" & GetID & ":" & sUpdate
                                    Dim oMqttReport As New MqttReport
                                    If MQTTReceiveDictionary.TryGetValue(sKeyFind, oMqttReport) Then
                                        oMqttReport.Payload = sValue
                                        oMqttReport.LastDate = Now
                                    End If
                                End If
                            End If
                        Next
                    End If
                    ' This call sits inside the HTTP branch, so it always passes False and the
                    ' HTTP-only features are refreshed too.
                    UpdateHS(iProtocol = Protocols.WMP)
                End If

            Catch ex As Exception
                hsCommon.hsWritelogEx("zalreVex Debug", "ReadDaikinState", ex)
            End Try
        Finally
            Lock.Unlock()
        End Try
    End Sub

    ''' <summary>
    ''' Returns -99.9 for non-numeric text such as "--", and callers screen that out with "&gt;
    ''' -99". The integral and fractional digits are converted separately, so only "." acts as
    ''' the decimal point. "26.5" gives 26 + 5 * 0.1 = 26.5, and "18.25" gives 18 + 25 * 0.01 =
    ''' 18.25. After a leading "-" the fraction is subtracted, so "-5.5" gives -5 - 0.5 = -5.5.
    ''' </summary>
    Private Function ParseDecimal(value As String) As Double
        Dim i As Integer = InStr(value, ".")
        Dim dFraction As Double = 0
        Dim dIntegral As Double = 0
        Dim sFraction As String = ""
        Dim sIntegral As String = value
        If Not IsNumeric(value) Then Return -99.9
        ' InStr is 1-based. For "-0.5", i is 3, so the fraction text is "5" and the integral text
        ' "-0", giving -0 - 0.5 = -0.5.
        If i > 0 Then
            sFraction = value.Substring(i)
            sIntegral = value.Substring(0, i - 1)
        End If
        If IsNumeric(sFraction) Then
            dFraction = sFraction
            For j = 0 To sFraction.Length - 1
                dFraction *= 0.1
            Next
        End If
        If IsNumeric(sIntegral) Then dIntegral = sIntegral + If(value.StartsWith("-"), -dFraction, dFraction)
        hsCommon.hsWritelog("zalreVex Debug", "ParseDecimal input=" & value & ", output=" & dIntegral.ToString)
        Return dIntegral
    End Function

    ''' <summary>
    ''' The parent device is stored under the plain key Daikin/&lt;id&gt;. A stored ref that no
    ''' longer exists in HomeSeer is dropped from the dictionary. In that case, or when no entry
    ''' exists, the ref comes from NewParent.
    ''' </summary>
    Private Function FindDaikinParent(sTopic As String) As Integer
        Dim oMqtt As New MqttReport
        If MQTTReceiveDictionary.TryGetValue(sTopic, oMqtt) Then
            Dim i As Integer = oMqtt.Ref
            If hs.DoesRefExist(i) Then
                Return i
            Else
                MQTTReceiveDictionaryRemove(sTopic)
            End If
        End If
        Return NewParent(sTopic)
    End Function

    ''' <summary>
    ''' Used when the Power entry is not accepted. Power "0" shows as Mode value 1 (Off), and power
    ''' on shows as the current mode number. The Mode feature is written only if its own entry is
    ''' accepted.
    ''' </summary>
    Private Sub UpdateHSModeOffOn(sPowerState As String)
        Dim d As Double
        If sPowerState = "0" Then
            d = 1
        Else
            d = GetModeValue()
        End If
        Dim sKey As String = "Daikin/" & Me.GetID
        Dim item As String = "Mode"
        Dim oMqttReport As New MqttReport
        If MQTTReceiveDictionary.TryGetValue(sKey & ":" & item, oMqttReport) Then
            Dim nRef As Integer = oMqttReport.Ref
            If oMqttReport.Accept Then
                hs.UpdateFeatureValueByRef(nRef, d)
            End If
            oMqttReport.LastDate = Now
        End If
    End Sub

    ''' <summary>
    ''' Refreshes or creates one feature per item under the unit's parent device. An existing
    ''' entry gets the current value only when Accept is set. A missing one is created,
    ''' registered in both dictionaries, saved, and given graphics, controls and a type. bWMP
    ''' skips the features a WMP unit does not have: humidity, streamer, power mode and outside
    ''' temperature. An HTTP unit's Celsius setpoint and temperatures are shown in °F when the
    ''' global scale is Fahrenheit; a WMP unit's are converted when DecodeWMP parses them.
    ''' </summary>
    Private Sub UpdateHS(bWMP As Boolean)
        ' A second call while features are being built returns at once and refreshes no values.
        If bBusyCreatingDevices Then Exit Sub
        Try
            bBusyCreatingDevices = True
            Dim oMqttReport As New MqttReport
            Dim sKey As String = "Daikin/" & Me.GetID
            ' The virtual-device name uses "@" in place of "/", as in "Daikin@<id>-Mode".
            Dim sKeyFind As String = sKey.Replace("/", "@")
            Dim sLocation As String = "images/HomeSeer/status/"
            Dim iRef As Integer
            Dim nParent As Integer
            Dim tinfo As TypeInfo
            Dim item As String
            Dim sValue As String
            Dim sOutput As String

            '//change order of properties

            item = "Mode"
            sValue = GetModeValue.ToString
            sOutput = sValue
            If MQTTReceiveDictionary.TryGetValue(sKey & ":" & item, oMqttReport) Then
                iRef = oMqttReport.Ref
                If oMqttReport.Accept Then
                    hs.UpdateFeatureValueByRef(iRef, CDbl(sValue))
                End If
                oMqttReport.LastDate = Now
            Else
                oMqttReport = New MqttReport
                With oMqttReport
                    .Init()
                    .Accept = True
                    .Payload = sOutput
                    .PluginDevice = 1
                    .Topic = sKey & "/set"
                    .StatusType = StatusTypes.Status
                    .Source = sKey & ":" & item
                    ' X0 and X5 are added only to fill positions 0 and 5 and are then removed.
                    ' This leaves Off, Dry, Cool, Heat, Fan and Auto at positions 1, 2, 3, 4, 6
                    ' and 7, the numbers GetModeValue produces.
                    .AddVGPNew("X0", "", "")
                    .AddVGPNew("Off", "", "")
                    .AddVGPNew("Dry", "", "")
                    .AddVGPNew("Cool", "", "")
                    .AddVGPNew("Heat", "", "")
                    .AddVGPNew("X5", "", "")
                    .AddVGPNew("Fan", "", "")
                    .AddVGPNew("Auto", "", "")
                    .RemoveVGP("X0")
                    .RemoveVGP("X5")
                    .Misc = DEFAULTMISC Or EnumMisc.ShowValues
                    nParent = FindDaikinParent(sKey)
                    iRef = UseNextVirtualDevice(sKeyFind & "-" & item, sKey, "DAIKIN", nParent, False)
                    .Ref = iRef
                    MQTTReceiveDictionaryAdd(.Source, oMqttReport)
                    AddToMQTTRefDictionary(iRef, .Source)
                    Database.SaveReceive(oMqttReport)
                    UpdateDeviceProperties(oMqttReport, False)

                    ' The three arrays line up by index: value 1 is Off, 7 Auto, 2 Dry (idle
                    ' image, ThermFanAuto use), 3 Cool, 4 Heat and 6 Fan.
                    Dim oSDP = New String() {"off.gif", "auto-mode.png", "idle.png", "cool.png", "heat.png", "fanonly.png"}
                    Dim oUseAs = New EControlUse() {EControlUse.ThermModeOff, EControlUse.ThermModeAuto, EControlUse.ThermFanAuto, EControlUse.ThermModeCool, EControlUse.ThermModeHeat, EControlUse.ThermFanOn}
                    Dim oValue() = New Double() {1, 7, 2, 3, 4, 6}

                    Dim oStatusControlCollection As StatusControlCollection
                    oStatusControlCollection = hs.GetStatusControlCollectionByRef(iRef)
                    Dim i As Integer
                    For i = 0 To oSDP.Length - 1
                        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sLocation + oSDP(i), oValue(i), ""))
                    Next
                    Dim oStatusControls = oStatusControlCollection.GetControlsForRange(1, 7)
                    If oStatusControls IsNot Nothing Then
                        hs.ClearStatusControlsByRef(iRef)
                        ' Each generated control's target value is looked up in oValue, and the
                        ' ControlUse at that index is applied. Target 3 sits at index 3 and
                        ' becomes ThermModeCool; target 7 sits at index 1 and becomes
                        ' ThermModeAuto.
                        For Each oStatusControl In oStatusControls
                            Dim nValue As Integer = oStatusControl.TargetValue
                            For j = 0 To oValue.Length - 1
                                If oValue(j) = nValue Then
                                    nValue = j
                                    Exit For
                                End If
                            Next

                            oStatusControl.ControlUse = oUseAs(nValue)
                            hs.AddStatusControlToFeature(iRef, oStatusControl)
                        Next
                    End If
                    tinfo = New TypeInfo()
                    tinfo.ApiType = EApiType.Feature
                    tinfo.Type = 17
                    tinfo.SubTypeDescription = "Mode"
                    tinfo.SubType = 0
                    hs.UpdatePropertyByRef(nParent, EProperty.Interface, tinfo)
                    hs.UpdateFeatureValueByRef(iRef, CDbl(sValue))
                End With

                ' Set only when the Mode feature is first created. It marks the parent as the
                ' thermostat root that the other features sit under.
                tinfo = New TypeInfo()
                tinfo.ApiType = EApiType.Device
                tinfo.Type = 8
                tinfo.SubType = 0
                tinfo.SubTypeDescription = "Thermostat Root"
                hs.UpdatePropertyByRef(nParent, EProperty.Interface, tinfo)

            End If

            item = "Power"
            If OffOn Then
                sValue = "1"
            Else
                sValue = "0"
            End If
            sOutput = sValue
            If MQTTReceiveDictionary.TryGetValue(sKey & ":" & item, oMqttReport) Then
                iRef = oMqttReport.Ref
                If oMqttReport.Accept Then
                    hs.UpdateFeatureValueByRef(iRef, CDbl(sValue))
                Else
                    ' When Power is not accepted, the power state is shown through the Mode
                    ' feature instead.
                    UpdateHSModeOffOn(sValue)
                End If
                oMqttReport.LastDate = Now
            Else
                oMqttReport = New MqttReport
                With oMqttReport
                    .Init()
                    .Accept = True
                    .Payload = sOutput
                    .PluginDevice = 1
                    .Topic = sKey & "/set"
                    .StatusType = StatusTypes.Status
                    .Source = sKey & ":" & item
                    .AddVGPNew("Off", "", "")
                    .AddVGPNew("On", "", "")
                    .Misc = DEFAULTMISC Or EnumMisc.ShowValues
                    nParent = FindDaikinParent(sKey)
                    iRef = UseNextVirtualDevice(sKeyFind & "-" & item, sKey, "DAIKIN", nParent, False)
                    .Ref = iRef
                    MQTTReceiveDictionaryAdd(.Source, oMqttReport)
                    AddToMQTTRefDictionary(iRef, .Source)
                    Database.SaveReceive(oMqttReport)
                    UpdateDeviceProperties(oMqttReport, False)

                    Dim oSDP = New String() {"off.gif", "on.gif"}
                    For i = 0 To oSDP.Length - 1
                        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sLocation + oSDP(i), i, ""))
                    Next
                    hs.UpdateFeatureValueByRef(iRef, CDbl(sValue))
                End With
            End If
            item = "TempSetpoint"
            ' For example, an HTTP setpoint of 21 °C shows as 21 * 1.8 + 32 = 69.8 when the global
            ' scale is Fahrenheit.
            sValue = If(gGlobalTempScaleF AndAlso Not bWMP, Math.Round(SetPoint * 1.8 + 32, 1), SetPoint).ToString
            sOutput = sValue
            Dim iDeviceType() As Integer = {1, 2, 8, 10}

            Dim sDescription() = New String() {"Heating Setpoint",
                                               "Cooling Setpoint",
                                               "Dry Air Setpoint",
                                               "Auto Setpoint"}
            Dim iControlType() = New EControlUse() {EControlUse.HeatSetPoint,
                                                    EControlUse.CoolSetPoint,
                                                    EControlUse.NotSpecified,
                                                    EControlUse.NotSpecified}

            For i As Integer = 1 To 4

                ' Replace strips the digit only on the first pass, so the keys are TempSetpoint,
                ' TempSetpoint2, TempSetpoint3 and TempSetpoint4, all given the same value.
                Dim sKeyNew As String = item & i.ToString.Replace("1", "")
                If MQTTReceiveDictionary.TryGetValue(sKey & ":" & sKeyNew, oMqttReport) Then
                    iRef = oMqttReport.Ref
                    If oMqttReport.Accept Then
                        hs.UpdateFeatureValueByRef(iRef, CDbl(sValue))
                    End If
                    oMqttReport.LastDate = Now

                Else
                    oMqttReport = New MqttReport
                    With oMqttReport
                        .Init()
                        .Accept = True
                        .Payload = sOutput
                        .PluginDevice = 1
                        .Topic = sKey & "/set"
                        .StatusType = StatusTypes.Config
                        .Source = sKey & ":" & sKeyNew
                        .Misc = DEFAULTMISC Or EnumMisc.ShowValues
                        nParent = FindDaikinParent(sKey)
                        iRef = UseNextVirtualDevice(sKeyFind & "-" & sKeyNew, sKey, "DAIKIN", nParent, False)
                        .Ref = iRef
                        MQTTReceiveDictionaryAdd(.Source, oMqttReport)
                        AddToMQTTRefDictionary(iRef, .Source)
                        Database.SaveReceive(oMqttReport)
                        UpdateDeviceProperties(oMqttReport, False)
                        Dim minValue As Double
                        Dim maxValue As Double
                        Dim sAppend As String
                        ' The control range is 10 to 33 in Celsius or 50 to 91 in Fahrenheit, with
                        ' the matching degree suffix.
                        If Not gGlobalTempScaleF Then
                            minValue = 10
                            maxValue = 33
                            sAppend = Chr(176) & "C"
                        Else
                            minValue = 50
                            maxValue = 91
                            sAppend = Chr(176) & "F"
                        End If
                        Dim spcControl As StatusControl = hs.GetStatusControlForValue(iRef, Integer.MinValue)
                        If spcControl IsNot Nothing Then
                            hs.ClearStatusControlsByRef(iRef)
                        End If
                        hs.AddStatusControlToFeature(iRef, spcControl)

                        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sLocation + "counters.png", minValue, maxValue))

                        ' The graphic is read back and re-added with no decimals and the
                        ' additional-data token as its suffix. The °C or °F string stored below is
                        ' then shown after the value.
                        Dim oSDG As List(Of StatusGraphic)
                        oSDG = hs.GetPropertyByRef(iRef, EProperty.StatusGraphics)
                        hs.ClearStatusGraphicsByRef(iRef)
                        For Each sSDG As StatusGraphic In oSDG
                            With sSDG
                                .TargetRange.DecimalPlaces = 0
                                .TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                .HasAdditionalData = True
                            End With
                            hs.AddStatusGraphicToFeature(iRef, sSDG)
                        Next

                        hs.UpdatePropertyByRef(iRef, EProperty.AdditionalStatusData, New List(Of String)(New String() {sAppend}))

                        Dim sc As StatusControlCollection
                        sc = hs.GetStatusControlCollectionByRef(iRef)
                        ' The first control gets this index's setpoint use (heat, cool or
                        ' unspecified) and the temperature range with its suffix.
                        Dim oControl As StatusControl = sc.Values(0)
                        If oControl IsNot Nothing Then
                            oControl.ControlUse = iControlType(i - 1)
                            oControl.TargetRange = New ValueRange(minValue, maxValue) With {.Suffix = sAppend}
                            hs.ClearStatusControlsByRef(iRef)
                            hs.AddStatusControlToFeature(iRef, oControl)
                        End If
                        ' Subtypes 1, 2, 8 and 10 pair by index with the Heating, Cooling, Dry Air
                        ' and Auto descriptions.
                        tinfo = New TypeInfo()
                        tinfo.ApiType = EApiType.Feature
                        tinfo.Type = 17
                        tinfo.SubType = iDeviceType(i - 1)
                        tinfo.SubTypeDescription = sDescription(i - 1)
                        hs.UpdatePropertyByRef(nParent, EProperty.Interface, tinfo)
                        hs.UpdatePropertyByRef(iRef, EProperty.AdditionalStatusData, New List(Of String)(New String() {sAppend}))
                        hs.UpdateFeatureValueByRef(iRef, CDbl(sValue))
                    End With
                End If
            Next
            If Not bWMP Then
                item = "HumSetpoint"
                sValue = Humidity.ToString
                sOutput = sValue
                If MQTTReceiveDictionary.TryGetValue(sKey & ":" & item, oMqttReport) Then
                    iRef = oMqttReport.Ref
                    If oMqttReport.Accept Then
                        hs.UpdateFeatureValueByRef(iRef, CDbl(sValue))
                    End If
                    oMqttReport.LastDate = Now
                Else
                    oMqttReport = New MqttReport
                    With oMqttReport
                        .Init()
                        .Accept = True
                        .Payload = sOutput
                        .PluginDevice = 1
                        .Topic = sKey & "/set"
                        .StatusType = StatusTypes.Config
                        .Source = sKey & ":" & item
                        .Misc = DEFAULTMISC Or EnumMisc.ShowValues
                        nParent = FindDaikinParent(sKey)
                        iRef = UseNextVirtualDevice(sKeyFind & "-" & item, sKey, "DAIKIN", nParent, False)
                        .Ref = iRef
                        MQTTReceiveDictionaryAdd(.Source, oMqttReport)
                        AddToMQTTRefDictionary(iRef, .Source)
                        Database.SaveReceive(oMqttReport)
                        UpdateDeviceProperties(oMqttReport, False)

                        ' Humidity uses a 0 to 100 graphic and a "%" suffix through the same token
                        ' mechanism.
                        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sLocation + "counters.png", 0, 100))

                        Dim oSDG As List(Of StatusGraphic)
                        oSDG = hs.GetPropertyByRef(iRef, EProperty.StatusGraphics)
                        hs.ClearStatusGraphicsByRef(iRef)
                        For Each sSDG As StatusGraphic In oSDG
                            With sSDG
                                .TargetRange.DecimalPlaces = 0
                                .TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                .HasAdditionalData = True
                            End With
                            hs.AddStatusGraphicToFeature(iRef, sSDG)
                        Next

                        hs.UpdatePropertyByRef(iRef, EProperty.AdditionalStatusData, New List(Of String)(New String() {"%"}))

                        tinfo = New TypeInfo()
                        tinfo.ApiType = EApiType.Feature
                        tinfo.Type = 17
                        tinfo.SubType = 8
                        tinfo.SubTypeDescription = "Dry Air Setpoint"
                        hs.UpdatePropertyByRef(nParent, EProperty.Interface, tinfo)

                        hs.UpdateFeatureValueByRef(iRef, CDbl(sValue))
                    End With
                End If
            End If


            item = "Fan"
            Dim value = GetFanValue()
            sValue = value.ToString
            sOutput = sValue
            If MQTTReceiveDictionary.TryGetValue(sKey & ":" & item, oMqttReport) Then
                iRef = oMqttReport.Ref
                If oMqttReport.Accept Then
                    hs.UpdateFeatureValueByRef(iRef, CDbl(sValue))
                End If
                oMqttReport.LastDate = Now
            Else
                oMqttReport = New MqttReport
                With oMqttReport
                    .Init()
                    .Accept = True
                    .Payload = sOutput
                    .PluginDevice = 1
                    .Topic = sKey & "/set"
                    .StatusType = StatusTypes.Status
                    .Source = sKey & ":" & item
                    ' X2 is removed after adding. Auto and Quiet stay at positions 0 and 1 and F1
                    ' to F5 at 3 to 7, matching GetFanValue.
                    .AddVGPNew("Auto", "", "")
                    .AddVGPNew("Quiet", "", "")
                    .AddVGPNew("X2", "", "")
                    .AddVGPNew("F1", "", "")
                    .AddVGPNew("F2", "", "")
                    .AddVGPNew("F3", "", "")
                    .AddVGPNew("F4", "", "")
                    .AddVGPNew("F5", "", "")
                    .RemoveVGP("X2")
                    .Misc = DEFAULTMISC Or EnumMisc.ShowValues
                    nParent = FindDaikinParent(sKey)
                    iRef = UseNextVirtualDevice(sKeyFind & "-" & item, sKey, "DAIKIN", nParent, False)
                    .Ref = iRef
                    MQTTReceiveDictionaryAdd(.Source, oMqttReport)
                    AddToMQTTRefDictionary(iRef, .Source)
                    Database.SaveReceive(oMqttReport)
                    UpdateDeviceProperties(oMqttReport, False)

                    Dim oSDP = New String() {"fan-auto.png", "fan-state-off.png", "fan1.png", "fan2.png", "fan3.png", "fan4.png", "fan-state-high.png"}
                    Dim oUseAs = New EControlUse() {EControlUse.ThermFanAuto, EControlUse.Off, EControlUse.ThermFanOn, EControlUse.ThermFanOn, EControlUse.ThermFanOn, EControlUse.ThermFanOn, EControlUse.ThermFanOn}
                    ' Values 0, 1 and 3 to 7 pair with the images and uses by index. 0 is
                    ' ThermFanAuto, 1 is Off, and every speed is ThermFanOn.
                    Dim oValue() = New Double() {0, 1, 3, 4, 5, 6, 7}

                    Dim oStatusControlCollection As StatusControlCollection
                    oStatusControlCollection = hs.GetStatusControlCollectionByRef(iRef)
                    Dim i As Integer
                    For i = 0 To oSDP.Length - 1
                        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sLocation + oSDP(i), oValue(i), ""))
                    Next
                    Dim oStatusControls = oStatusControlCollection.GetControlsForRange(oValue(0), oValue(oValue.Length - 1))
                    If oStatusControls IsNot Nothing Then
                        hs.ClearStatusControlsByRef(iRef)
                        For Each oStatusControl In oStatusControls
                            Dim nValue As Integer = oStatusControl.TargetValue
                            For j = 0 To oValue.Length - 1
                                If oValue(j) = nValue Then
                                    nValue = j
                                    Exit For
                                End If
                            Next

                            oStatusControl.ControlUse = oUseAs(nValue)
                            hs.AddStatusControlToFeature(iRef, oStatusControl)
                        Next
                    End If
                    tinfo = New TypeInfo()
                    tinfo.ApiType = EApiType.Feature
                    tinfo.Type = 17
                    tinfo.SubType = 4
                    tinfo.SubType = 0
                    tinfo.SubTypeDescription = "Fan Mode"
                    hs.UpdatePropertyByRef(nParent, EProperty.Interface, tinfo)
                    hs.UpdateFeatureValueByRef(iRef, CDbl(value))
                End With
            End If

            item = "FanDirection"
            value = GetFanDirectionValue()
            sValue = value.ToString
            sOutput = sValue
            If MQTTReceiveDictionary.TryGetValue(sKey & ":" & item, oMqttReport) Then
                iRef = oMqttReport.Ref
                If oMqttReport.Accept Then
                    hs.UpdateFeatureValueByRef(iRef, CDbl(sValue))
                    oMqttReport.LastDate = Now
                End If
            Else
                oMqttReport = New MqttReport
                With oMqttReport
                    .Init()
                    .Accept = True
                    .Payload = sOutput
                    .PluginDevice = 1
                    .Topic = sKey & "/set"
                    .StatusType = StatusTypes.Status
                    .Source = sKey & ":" & item
                    .AddVGPNew("None", "", "")
                    .AddVGPNew("Vertical", "", "")
                    .AddVGPNew("Horizontal", "", "")
                    .AddVGPNew("HorAndVert", "", "")
                    .Misc = DEFAULTMISC Or EnumMisc.ShowValues
                    nParent = FindDaikinParent(sKey)
                    iRef = UseNextVirtualDevice(sKeyFind & "-" & item, sKey, "DAIKIN", nParent, False)
                    .Ref = iRef
                    MQTTReceiveDictionaryAdd(.Source, oMqttReport)
                    AddToMQTTRefDictionary(iRef, .Source)
                    Database.SaveReceive(oMqttReport)
                    UpdateDeviceProperties(oMqttReport, False)
                    ' Graphics map direction values 0 to 3 to the four images in order.
                    Dim oSDP = New String() {"no-status.png", "swipe-up.png", "swipe-right.png", "counter-clockwise-stop.png"}

                    For i As Integer = 0 To oSDP.Length - 1
                        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sLocation + oSDP(i), i, ""))
                    Next
                    hs.UpdateFeatureValueByRef(iRef, CDbl(value))
                End With
            End If
            If Not bWMP Then
                item = "Streamer"
                If StreamerOffOn Then
                    sValue = "1"
                Else
                    sValue = "0"
                End If
                sOutput = sValue
                If MQTTReceiveDictionary.TryGetValue(sKey & ":" & item, oMqttReport) Then
                    iRef = oMqttReport.Ref
                    If oMqttReport.Accept Then
                        hs.UpdateFeatureValueByRef(iRef, CDbl(sValue))
                    End If
                Else
                    oMqttReport = New MqttReport
                    With oMqttReport
                        .Init()
                        .Accept = True
                        .Payload = sOutput
                        .PluginDevice = 1
                        .Topic = sKey & "/set"
                        .StatusType = StatusTypes.Status
                        .Source = sKey & ":" & item
                        .AddVGPNew("Off", "", "")
                        .AddVGPNew("On", "", "")
                        .Misc = DEFAULTMISC Or EnumMisc.ShowValues
                        nParent = FindDaikinParent(sKey)
                        iRef = UseNextVirtualDevice(sKeyFind & "-" & item, sKey, "DAIKIN", nParent, False)
                        .Ref = iRef
                        MQTTReceiveDictionaryAdd(.Source, oMqttReport)
                        AddToMQTTRefDictionary(iRef, .Source)
                        Database.SaveReceive(oMqttReport)
                        UpdateDeviceProperties(oMqttReport, False)

                        Dim oSDP = New String() {"off.gif", "on.gif"}
                        For i As Integer = 0 To oSDP.Length - 1
                            hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sLocation + oSDP(i), i, ""))
                        Next
                        hs.UpdateFeatureValueByRef(iRef, CDbl(value))
                    End With
                End If

                item = "PowerMode"
                ' An existing entry receives GetPowerModeValue when accepted: 0 None, 1 Powerful,
                ' 2 Economy.
                If MQTTReceiveDictionary.TryGetValue(sKey & ":" & item, oMqttReport) Then
                    value = GetPowerModeValue()
                    sValue = value.ToString
                    If MQTTReceiveDictionary.TryGetValue(sKey & ":" & item, oMqttReport) Then
                        iRef = oMqttReport.Ref
                        If oMqttReport.Accept Then
                            hs.UpdateFeatureValueByRef(iRef, CDbl(sValue))
                        End If
                    End If
                Else
                    oMqttReport = New MqttReport
                    With oMqttReport
                        .Init()
                        .Accept = True
                        .Payload = sOutput
                        .PluginDevice = 1
                        .Topic = sKey & "/set"
                        .StatusType = StatusTypes.Status
                        .Source = sKey & ":" & item
                        .AddVGPNew("None", "", "")
                        .AddVGPNew("Powerful", "", "")
                        .AddVGPNew("Economy", "", "")
                        .Misc = DEFAULTMISC Or EnumMisc.ShowValues
                        nParent = FindDaikinParent(sKey)
                        iRef = UseNextVirtualDevice(sKeyFind & "-" & item, sKey, "DAIKIN", nParent, False)
                        .Ref = iRef
                        MQTTReceiveDictionaryAdd(.Source, oMqttReport)
                        AddToMQTTRefDictionary(iRef, .Source)
                        Database.SaveReceive(oMqttReport)
                        UpdateDeviceProperties(oMqttReport, False)


                        Dim oSDP = New String() {"off.gif", "on.gif", "dim-50.gif"}
                        For i As Integer = 0 To oSDP.Length - 1
                            hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sLocation + oSDP(i), i, ""))
                        Next

                        tinfo = New TypeInfo()
                        tinfo.ApiType = EApiType.Feature
                        tinfo.Type = 17
                        tinfo.SubType = 12
                        hs.UpdatePropertyByRef(nParent, EProperty.Interface, tinfo)

                        hs.UpdateFeatureValueByRef(iRef, CDbl(value))
                    End With
                End If

                item = "OutsideTemp"
                ' This block runs only for HTTP units, so the conversion needs no bWMP test. 22 °C
                ' shows as 71.6 °F.
                sValue = If(gGlobalTempScaleF, Math.Round(OutsideTemperature * 1.8 + 32, 1), OutsideTemperature).ToString
                sOutput = sValue
                If MQTTReceiveDictionary.TryGetValue(sKey & ":" & item, oMqttReport) Then
                    iRef = oMqttReport.Ref
                    If oMqttReport.Accept Then
                        hs.UpdateFeatureValueByRef(iRef, CDbl(sValue))
                    End If
                    oMqttReport.LastDate = Now
                Else
                    oMqttReport = New MqttReport
                    With oMqttReport
                        .Init()
                        .Accept = True
                        .Payload = sOutput
                        .PluginDevice = 1
                        ' The topic is empty here, unlike the settable items, which use
                        ' Daikin/<id>/set.
                        .Topic = ""
                        .StatusType = StatusTypes.Config
                        .Source = sKey & ":" & item
                        .Misc = DEFAULTMISC Or EnumMisc.ShowValues
                        nParent = FindDaikinParent(sKey)
                        iRef = UseNextVirtualDevice(sKeyFind & "-" & item, sKey, "DAIKIN", nParent, False)
                        .Ref = iRef
                        MQTTReceiveDictionaryAdd(.Source, oMqttReport)
                        AddToMQTTRefDictionary(iRef, .Source)
                        Database.SaveReceive(oMqttReport)
                        UpdateDeviceProperties(oMqttReport, False)
                        Dim sAppend As String
                        If Not gGlobalTempScaleF Then
                            sAppend = Chr(176) & "C"
                        Else
                            sAppend = Chr(176) & "F"
                        End If
                        hs.ClearStatusGraphicsByRef(iRef)
                        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sLocation + "Thermometer-00.png", -100, 100))
                        Dim oSDG As List(Of StatusGraphic)
                        oSDG = hs.GetPropertyByRef(iRef, EProperty.StatusGraphics)
                        hs.ClearStatusGraphicsByRef(iRef)
                        For Each sSDG As StatusGraphic In oSDG
                            With sSDG
                                .TargetRange.DecimalPlaces = 0
                                .TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                .HasAdditionalData = True
                            End With
                            hs.AddStatusGraphicToFeature(iRef, sSDG)
                        Next
                        hs.UpdatePropertyByRef(iRef, EProperty.AdditionalStatusData, New List(Of String)(New String() {sAppend}))

                        tinfo = New TypeInfo()
                        tinfo.ApiType = EApiType.Feature
                        tinfo.Type = 16
                        tinfo.SubType = 1
                        tinfo.SubTypeDescription = "Outdoor Temperature"
                        hs.UpdatePropertyByRef(nParent, EProperty.Interface, tinfo)

                        hs.UpdateFeatureValueByRef(iRef, CDbl(sValue))
                    End With
                End If


            End If

            item = "InsideTemp"
            ' For example, an HTTP reading of 23.5 °C shows as 74.3 °F.
            sValue = If(gGlobalTempScaleF AndAlso Not bWMP, Math.Round(InsideTemperature * 1.8 + 32, 1), InsideTemperature).ToString
            sOutput = sValue
            If MQTTReceiveDictionary.TryGetValue(sKey & ":" & item, oMqttReport) Then
                iRef = oMqttReport.Ref
                If oMqttReport.Accept Then
                    hs.UpdateFeatureValueByRef(iRef, CDbl(sValue))
                End If
                oMqttReport.LastDate = Now
            Else
                oMqttReport = New MqttReport
                With oMqttReport
                    .Init()
                    .Accept = True
                    .Payload = sOutput
                    .PluginDevice = 1
                    .Topic = ""
                    .StatusType = StatusTypes.Config
                    .Source = sKey & ":" & item
                    .Misc = DEFAULTMISC Or EnumMisc.ShowValues
                    nParent = FindDaikinParent(sKey)
                    iRef = UseNextVirtualDevice(sKeyFind & "-" & item, sKey, "DAIKIN", nParent, False)
                    .Ref = iRef
                    MQTTReceiveDictionaryAdd(.Source, oMqttReport)
                    AddToMQTTRefDictionary(iRef, .Source)
                    Database.SaveReceive(oMqttReport)
                    UpdateDeviceProperties(oMqttReport, False)
                    Dim sAppend As String
                    If Not gGlobalTempScaleF Then
                        sAppend = Chr(176) & "C"
                    Else
                        sAppend = Chr(176) & "F"
                    End If
                    hs.ClearStatusGraphicsByRef(iRef)
                    hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sLocation + "Thermometer-110.png", -100, 100))
                    Dim oSDG As List(Of StatusGraphic)
                    oSDG = hs.GetPropertyByRef(iRef, EProperty.StatusGraphics)
                    hs.ClearStatusGraphicsByRef(iRef)
                    For Each sSDG As HomeSeer.PluginSdk.Devices.StatusGraphic In oSDG
                        With sSDG
                            .TargetRange.DecimalPlaces = 0
                            .TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                            .HasAdditionalData = True
                        End With
                        hs.AddStatusGraphicToFeature(iRef, sSDG)
                    Next
                    hs.UpdatePropertyByRef(iRef, EProperty.AdditionalStatusData, New List(Of String)(New String() {sAppend}))

                    tinfo = New TypeInfo()
                    tinfo.ApiType = EApiType.Feature
                    tinfo.Type = 16
                    tinfo.SubType = 0
                    tinfo.SubTypeDescription = "Indoor Temperature"
                    hs.UpdatePropertyByRef(nParent, EProperty.Interface, tinfo)
                    hs.UpdateFeatureValueByRef(iRef, CDbl(sValue))
                End With
            End If

        Catch ex As Exception
            Call hsCommon.hsWritelogEx(PLUGIN_NAME, "Daikin UpdateHS ", ex)
        End Try
        ' Cleared after the Try, so an exception while building features does not block later
        ' calls.
        bBusyCreatingDevices = False

    End Sub


    ''' <summary>
    ''' Closes the socket for WMP units only, and any error from Close is ignored.
    ''' </summary>
    Public Sub ShutdownWMP()
        Try
            If iProtocol = Protocols.WMP Then tcpClientWMP.Close()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the client: the old one is closed first, ignoring errors, and a new one connects to
    ''' sID on port 3310. A connect that throws is retried at once by recursion until iCloseCount
    ''' reaches 5. At that point the failure is logged and the count reset.
    ''' </summary>
    Private Sub ConnectWMP()
        Try
            If tcpClientWMP IsNot Nothing Then tcpClientWMP.Close()
        Catch
        End Try

        Try
            tcpClientWMP = New MessageClient(sID, PORTWMP, Me)
            tcpClientWMP.Connect()
        Catch
            iCloseCount += 1
            If iCloseCount < 5 Then
                ConnectWMP()
            Else
                hsCommon.hsWritelog(PLUGIN_NAME, "Unable to connect to Intesis WMP " & sID & ":" & PORTWMP.ToString)
                iCloseCount = 0
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Received text from the client event goes straight to DecodeWMP.
    ''' </summary>
    Private Sub tcpClientWMP_MessageReceived(sender As Object, e As MessageReceivedEventArgs) Handles tcpClientWMP.MessageReceived
        DecodeWMP(e.Message)
    End Sub


    ''' <summary>
    ''' Public path into the same decoder, for text delivered outside the WithEvents handler.
    ''' </summary>
    Public Sub RaiseMessageReceived(e As MessageReceivedEventArgs)
        DecodeWMP(e.Message)
    End Sub

    Private Sub tcpClientWMP_ConnectionClosed(ByVal sender As System.Object, e As ConnectionEventArgs) Handles tcpClientWMP.ConnectionClosed
        If gShutdown Then Exit Sub
        ' As after a failed connection, the send thread holds its queue until ConnectionAccepted.
        bConnectedWMP = False
        iCloseCount += 1
        If iCloseCount < 5 Then hsCommon.hsWritelog(PLUGIN_NAME, "Connection to Intesis " & sID & " was closed, reopening")
        ConnectWMP()
    End Sub

    ''' <summary>
    ''' Unlike ConnectionClosed, this neither checks gShutdown nor counts the failure before
    ''' reconnecting.
    ''' </summary>
    Private Sub tcpClientWMP_ConnectionFailed(ByVal sender As System.Object, e As ConnectionEventArgs) Handles tcpClientWMP.ConnectionFailed
        bConnectedWMP = False
        ConnectWMP()
    End Sub

    ''' <summary>
    ''' Lets WMPSendThread start dequeuing again.
    ''' </summary>
    Private Sub tcpClientWMP_ConnectionAccepted(ByVal sender As System.Object, e As ConnectionEventArgs) Handles tcpClientWMP.ConnectionAccepted
        bConnectedWMP = True
    End Sub


End Class
