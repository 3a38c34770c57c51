' Connects a HomeSeer plugin to a cloud sprinkler-timer service and mirrors the account as
' features keyed in MQTTReceiveDictionary, for example "Orbit/0/Panel:Rain Delay" for a panel and
' "Orbit/0/<zone>:Zone1:Manual" for a zone. The constructor logs in over REST. A successful login
' stores the session token, loads programs, devices and landscape descriptions, and opens a
' WebSocket whose messages go through wsMessage to ParseEvent, which updates the matching
' features. SendOrbitCommand works the other way: it splits a feature key back into panel index,
' zone and field, then either PUTs a changed program, device or landscape, or sends a change_mode
' or rain_delay event over the socket. Device and program refreshes end in CreateHSDevices, which
' needs both oOrbitDevices and oOrbitPrograms loaded. The REST helpers signal failure by returning
' text that starts with "~".
Imports VALNEVIA.MqttAppModule
Imports System.Security.Authentication
Imports System.IO
Imports System.Net
Imports System.Text

Imports System.Web.Script.Serialization
Imports Scheduler
Imports Newtonsoft.Json
Imports System.Timers
Imports HomeSeer.PluginSdk.Devices

Public Class Orbit
    ''' <summary>
    ''' Base address for every REST call, configurable through the OrbitURL setting with the shown
    ''' default. DoHttpRequest appends each path constant to it and also sends its authority as the
    ''' Host header.
    ''' </summary>
    Private API_HOST As String = hs.GetINISetting("General", "OrbitURL", "https://api.orbitbhyve.com", MQTT_INI_FILE)
    ''' <summary>
    ''' Sent as Referer on every request and as Origin on preflight requests; DoHttpRequest writes
    ''' the same origin as literal text in its own header list.
    ''' </summary>
    Private Const MY_API_HOST As String = "https://my.api.orbitbhyve.com"
    ''' <summary>
    ''' WebSocket endpoint opened by connectEventSocket, configurable through the OrbitWSURL
    ''' setting.
    ''' </summary>
    Private WS_HOST As String = hs.GetINISetting("General", "OrbitWSURL", "wss://api.orbitbhyve.com/v1/events", MQTT_INI_FILE)
    Private Const LOGIN_PATH As String = "/v1/session"
    Private Const DEVICES_PATH As String = "/v1/devices"
    ''' <summary>
    ''' Paths that end in "/" get an id appended directly, so the history request for a device
    ''' becomes DEVICE_HISTORY_PATH followed by that device id and the query string.
    ''' </summary>
    Private Const DEVICE_HISTORY_PATH As String = "/v1/watering_events/"
    ''' <summary>
    ''' Used for the list GET in Refresh_Timer_Programs and, with "/" and a program id appended, for
    ''' the per-program PUT in SendPanelProgram.
    ''' </summary>
    Private Const TIMER_PROGRAMS_PATH As String = "/v1/sprinkler_timer_programs"
    Private Const LANDSCAPE_DESCRIPTIONS_PATH As String = "/v1/landscape_descriptions/"
    Private Const RAIN_DELAY_PATH As String = "/v1/raindelay"

    Private Const ZONE_MANUAL_PATH As String = "/v1/watering/zone/"


    Private Const API_POLL_PERIOD As Integer = 300

    ''' <summary>
    ''' Prefix for every status graphic. The icon file names passed to VSPProperties,
    ''' NumberProperties and TextProperties are appended to it.
    ''' </summary>
    Private Const sGraphicPath As String = "/images/HomeSeer/status/"
    Structure PanelInfo
        Dim device_id As String
    End Structure

    ''' <summary>
    ''' Drives sendPing. It repeats at webSocketPingInterval milliseconds and is restarted by
    ''' connectEventSocket and wsOpen, so each new socket gets a full interval before its first
    ''' ping.
    ''' </summary>
    Private WithEvents pingTimer As Timers.Timer
    ''' <summary>
    ''' Triggers a full GetState reload. Because AutoReset is False it raises Elapsed once for each
    ''' Start call.
    ''' </summary>
    Private WithEvents panelTimer As Timers.Timer
    ''' <summary>
    ''' Owns the WebSocket. connectEventSocket replaces it with a new object on every connect, and
    ''' Shutdown releases it.
    ''' </summary>
    Private oNetwork As HttpURL

    Private bShutdown As Boolean
    ''' <summary>
    ''' Unix seconds of the last device-list request. Refresh_Devices records it before checking
    ''' whether the reply failed.
    ''' </summary>
    Private iLast_poll_devices As Long = 0
    Private ilast_poll_programs As Long = 0
    Private ilast_poll_device_histories As Long = 0
    Private iLast_poll_landscapes As Long = 0
    ''' <summary>
    ''' Cached device list that ParseDevices replaces. The array index is the panel index n in every
    ''' "Orbit/n/..." key, so the order the server returns decides which features a device maps to.
    ''' </summary>
    Private oOrbitDevices() As OrbitDevice
    ''' <summary>
    ''' Cached watering programs from ParsePrograms. Each program becomes one Enabled/Disabled
    ''' feature per panel and one entry in every zone's Program list.
    ''' </summary>
    Private oOrbitPrograms() As OrbitTimeline
    Private oOrbitHistorys() As OrbitHistory
    ''' <summary>
    ''' Landscape descriptions, matched to zones by Station. GetState loads them for the first
    ''' device, and CreateHSDevices loads them for the device it is building if the cache is still
    ''' empty. They supply the range for the Moisture percentage.
    ''' </summary>
    Private oOrbitLandscape() As OrbitLandscape

    ''' <summary>
    ''' Session and socket bookkeeping shared by login, the WebSocket callbacks, sendPing and
    ''' SendWsText.
    ''' </summary>
    Structure StateInfo
        Dim uuid As String
        ''' <summary>
        ''' Copied from token by GetAccessToken. ValidateSession treats an empty value as no
        ''' session.
        ''' </summary>
        Dim access_token As String
        Dim webSocketConnected As Boolean
        Dim webSocketPending As Boolean
        Dim cookies As String
        ''' <summary>
        ''' Session token read from the login reply. When it is non-empty, DoHttpRequest sends it as
        ''' the Orbit-Session-Token header and AuthenticateWS sends it in the app_connection event.
        ''' </summary>
        Dim token As String
        Dim localModeChange As String
        Dim expires As DateTime
        Dim webSocketConnectAttempt As Boolean
        Dim lastMsgReceived As DateTime
        Dim webSocketPingTimeout As Integer
        Dim webSocketSid As String
        ''' <summary>
        ''' Milliseconds between pings. It is copied into pingTimer.Interval in the constructor and
        ''' in connectEventSocket.
        ''' </summary>
        Dim webSocketPingInterval As Integer
        ''' <summary>
        ''' Unix seconds at which wsOpen ran. sendPing reconnects once 1800 seconds have passed
        ''' since this time.
        ''' </summary>
        Dim webSocketOpenTime As Long
        ''' <summary>
        ''' Set only by login, and only when the reply contains a session token. While it is False,
        ''' connectEventSocket calls login instead of opening a socket.
        ''' </summary>
        Dim loggedIn As Boolean

    End Structure

    Dim state As StateInfo

    ''' <summary>
    ''' The timers are created before login because a successful login starts pingTimer. login calls
    ''' GetState itself, so a successful start fetches state twice. A failed login still runs
    ''' GetState, whose requests then go out without the session headers.
    ''' </summary>
    Public Sub New()
        state = New StateInfo
        bShutdown = False
        state.webSocketConnectAttempt = False
        state.webSocketPending = False
        state.webSocketConnected = False
        state.webSocketPingTimeout = 60000
        state.webSocketPingInterval = 25000
        state.loggedIn = False

        pingTimer = New System.Timers.Timer()
        With pingTimer
            .Stop()
            .Interval = state.webSocketPingInterval
            .AutoReset = True
        End With

        panelTimer = New System.Timers.Timer()
        With panelTimer

            .Stop()

            'Update device every hour
            .Interval = 3600000

            .AutoReset = False

            ' Started here, so the first scheduled reload comes 3,600,000 ms after construction.
            .Start()
        End With

        login()
        GetState()
    End Sub

    ''' <summary>
    ''' Tears down the socket, both timers and the network object in that order, and swallows any
    ''' exception so a partly built instance can still be shut down. The timer fields are cleared,
    ''' so a restart needs a new instance, as SendOrbitCommand's Monitor case creates.
    ''' </summary>
    Public Sub Shutdown()
        Try
            bShutdown = True
            ' Must run before oNetwork is cleared below, because TerminateEventSocket only stops
            ' the socket when oNetwork is set.
            TerminateEventSocket()
            pingTimer.Stop()
            pingTimer = Nothing

            panelTimer.Stop()
            panelTimer = Nothing

            If oNetwork IsNot Nothing Then
                oNetwork.Shutdown()
                oNetwork = Nothing
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Builds or refreshes every feature for every cached device. For each key it looks the report
    ''' up in MQTTReceiveDictionary. When the key is absent it creates the report, registers it,
    ''' creates the sensor and sets its properties; when present it only rewrites Payload and marks
    ''' the report dirty. ParseDevices, ParsePrograms and the successful program and smart-watering
    ''' PUTs all call it.
    ''' </summary>
    Private Sub CreateHSDevices()
        ' Device HS ref and MqttReport(VGP)
        If oOrbitDevices Is Nothing OrElse oOrbitPrograms Is Nothing Then
            ' ParsePrograms and ParseDevices both end here. During GetState programs load first,
            ' so that first call returns at this check until the devices are parsed.
            Exit Sub
        End If

        Dim sSensor As String
        Dim sStartName As String
        Dim sFieldName As String
        Dim sZoneName As String
        Dim sValue As String
        Dim sVgp_key As String
        Dim sVgp_value As String
        Dim sVgp_control As String
        Dim oMqttReportVgp As MqttReport
        Dim oMqttReportDev As MqttReport
        Dim VspList As List(Of VGPItem) = New List(Of VGPItem)

        For iIndex As Integer = 0 To oOrbitDevices.Length - 1
            Try


                ' program,zone tag
                Dim sIndex As String = ""
                Dim oOrbitDevice As OrbitDevice = oOrbitDevices(iIndex)
                ' Panel suffix: the first device gets "Panel" and later ones "Panel1", "Panel2",
                ' so index 1 yields "Orbit/1/Panel1". ParseEvent rebuilds the same key, so the two
                ' must change together.
                If iIndex > 0 Then
                    sIndex = iIndex.ToString
                End If

                ' Name of Orbit device
                sStartName = "Orbit/" & iIndex.ToString & "/Panel" & sIndex

                sFieldName = "Next Start Time"
                ' Format "f" is the full date with short time in the current culture.
                sValue = oOrbitDevice.Status.Next_start_time.ToLocalTime.ToString("f")
                Dim usTime As Double
                ' Seconds from the 1970 start to the local next-start time. A local time exactly
                ' one day after that start gives 86400. This number accompanies the formatted text
                ' as the feature value.
                usTime = CType((oOrbitDevice.Status.Next_start_time.ToLocalTime - New DateTime(1970, 1, 1, 0, 0, 0, 0)).TotalSeconds, Double)

                sSensor = sStartName & ":" & sFieldName
                ' When the key is missing, TryGetValue sets the variable to Nothing, which is why
                ' a fresh report is built again inside the If. When the key is found, this New
                ' instance is simply replaced. The same pattern repeats for every feature below.
                oMqttReportVgp = New MqttReport
                If Not MQTTReceiveDictionary.TryGetValue(sSensor, oMqttReportVgp) Then
                    oMqttReportVgp = New MqttReport
                    With oMqttReportVgp
                        .Init()
                        .StatusType = StatusTypes.Text
                        .Source = sSensor
                        .Template = oOrbitDevice.id
                        .Topic = ""
                        .Accept = True
                        .PluginDevice = 1
                        .Payload = sValue
                        MQTTReceiveDictionaryAdd(sSensor, oMqttReportVgp)
                        .Ref = hsCommon.InitNewSensor(sSensor, "")
                    End With

                    ' The text feature gets its location from the key and one graphic spanning the
                    ' whole Int32 range, so the seconds value set below always has an icon.
                    TextProperties(sIndex, oMqttReportVgp, "slowforward.png")
                    SetDeviceValueString(oMqttReportVgp)
                    hs.UpdateFeatureValueByRef(oMqttReportVgp.Ref, usTime)
                Else
                    With oMqttReportVgp
                        .LastDate = Now
                        .IsDirty = True
                        .Payload = sValue
                    End With

                    SetDeviceValueString(oMqttReportVgp)
                    hs.UpdateFeatureValueByRef(oMqttReportVgp.Ref, usTime)
                End If


                sFieldName = "Rain Delay"
                ' Rain delay in hours. Because Topic is set, NumberProperties gives it a 0 to 999
                ' number box, and SendOrbitCommand sends an entered value as a rain_delay socket
                ' event.
                sValue = oOrbitDevice.Status.Rain_delay.ToString
                sSensor = sStartName & ":" & sFieldName
                oMqttReportVgp = New MqttReport
                If Not MQTTReceiveDictionary.TryGetValue(sSensor, oMqttReportVgp) Then
                    oMqttReportVgp = New MqttReport
                    With oMqttReportVgp
                        .Init()
                        .StatusType = StatusTypes.Number
                        .Source = sSensor
                        .Template = oOrbitDevice.id
                        .Topic = sStartName & "/" & sFieldName
                        .Accept = True
                        .PluginDevice = 1
                        .Payload = sValue
                        MQTTReceiveDictionaryAdd(sSensor, oMqttReportVgp)
                        .Ref = hsCommon.InitNewSensor(sSensor, "")
                    End With

                    NumberProperties(sIndex, oMqttReportVgp, 0, 999, "pause.png", " Hr")
                    SetDeviceValueString(oMqttReportVgp)
                Else
                    With oMqttReportVgp
                        .LastDate = Now
                        .IsDirty = True
                        .Payload = sValue
                    End With
                    SetDeviceValueString(oMqttReportVgp)
                End If

                ' set run mode for device
                sFieldName = "Run Mode"
                Dim bIsRunning As Boolean = False
                sValue = oOrbitDevice.Status.Run_mode
                If sValue <> "off" Then bIsRunning = True
                sSensor = sStartName & ":" & sFieldName

                ' Each mode's position becomes its value: off is 0, auto is 1 and manual is 2. The
                ' same string serves as its MQTTKey, control label and status text.
                Dim modes As String() = {"off", "auto", "manual"}

                VspList.Clear()

                For iVGP As Integer = 0 To modes.Length - 1
                    Dim oVGPItem As VGPItem
                    oVGPItem = New VGPItem
                    oVGPItem.MQTTKey = modes(iVGP)
                    oVGPItem.HSValue = iVGP
                    oVGPItem.HSControl = modes(iVGP)
                    oVGPItem.HSStatus = modes(iVGP)
                    VspList.Add(oVGPItem)
                Next

                oMqttReportVgp = New MqttReport
                If Not MQTTReceiveDictionary.TryGetValue(sSensor, oMqttReportVgp) Then
                    oMqttReportVgp = New MqttReport
                    With oMqttReportVgp
                        .Init()
                        .StatusType = StatusTypes.List
                        .Source = sSensor
                        .VgpMax = VspList.Count
                        For iVGP As Integer = 0 To VspList.Count - 1
                            .AddVGP(VspList(iVGP))
                        Next

                        .Template = oOrbitDevice.id
                        .Topic = sStartName & "/" & sFieldName
                        .Accept = True
                        .PluginDevice = 1
                        .Payload = sValue
                        MQTTReceiveDictionaryAdd(sSensor, oMqttReportVgp)
                        .Ref = hsCommon.InitNewSensor(sSensor, "")
                    End With

                    ' Icons pair with the list by position: stop for off, play for auto,
                    ' fast-forward for manual.
                    VSPProperties(sFieldName, sIndex, oMqttReportVgp, VspList, {"stop.png", "play.png", "fastforward.png"})
                    ' Acts on value 2, the manual entry. SendOrbitCommand turns 0 into off and
                    ' every other value into auto.
                    hs.DeleteStatusControlByValue(oMqttReportVgp.Ref, 2)
                    SetDeviceValueString(oMqttReportVgp)
                Else
                    With oMqttReportVgp
                        .LastDate = Now
                        .IsDirty = True
                        .Payload = sValue
                    End With
                    SetDeviceValueString(oMqttReportVgp)
                End If

                ' Create devices for each program
                For Each oProgram As OrbitTimeline In oOrbitPrograms
                    ' This runs once per device, and CreateProgramDevice itself loops over every
                    ' device, so with two devices each program feature is visited twice per
                    ' refresh.
                    CreateProgramDevice(oProgram.Name)
                Next

                ' Battery is reset to unknown on every rebuild. Only the low_battery and
                ' clear_low_battery events set it to low or ok.
                sFieldName = "Battery"
                ' Some devices provide the battery state as a percentage; others simply indicate "Ok" or "Low."
                ' To account for this inconsistency, the API offers both "battery" and "battery_state".
                sValue = "unknown"
                sSensor = sStartName & ":" & sFieldName

                ' List values: ok is 0, low is 1, unknown is 2, paired in that order with the
                ' full-battery, empty-battery and unknown icons.
                Dim batteryState As String() = {"ok", "low", "unknown"}
                VspList.Clear()

                For iVGP As Integer = 0 To batteryState.Length - 1
                    Dim oVGPItem As VGPItem
                    oVGPItem = New VGPItem
                    oVGPItem.MQTTKey = batteryState(iVGP)
                    oVGPItem.HSValue = iVGP
                    oVGPItem.HSControl = batteryState(iVGP)
                    oVGPItem.HSStatus = batteryState(iVGP)
                    VspList.Add(oVGPItem)
                Next

                oMqttReportVgp = New MqttReport
                If Not MQTTReceiveDictionary.TryGetValue(sSensor, oMqttReportVgp) Then
                    oMqttReportVgp = New MqttReport
                    With oMqttReportVgp
                        .Init()
                        .StatusType = StatusTypes.List
                        .Source = sSensor
                        .VgpMax = VspList.Count
                        For iVGP As Integer = 0 To VspList.Count - 1
                            .AddVGP(VspList(iVGP))
                        Next

                        .Template = oOrbitDevice.id
                        .Topic = ""
                        .Accept = True
                        .PluginDevice = 1
                        .Payload = sValue
                        MQTTReceiveDictionaryAdd(sSensor, oMqttReportVgp)
                        .Ref = hsCommon.InitNewSensor(sSensor, "")
                    End With

                    VSPProperties(sFieldName, sIndex, oMqttReportVgp, VspList, {"battery_100.png", "battery_0.png", "unknown.png"})
                    SetDeviceValueString(oMqttReportVgp)
                Else
                    With oMqttReportVgp
                        .LastDate = Now
                        .IsDirty = True
                        .Payload = sValue
                    End With
                    SetDeviceValueString(oMqttReportVgp)
                End If


                'I'm not sure what the difference is between is_connected and status=status_offline.It seems that the systems are generally connected and only vary in their responsiveness.
                sFieldName = "Connected"  ' is_connected
                ' Boolean.ToString yields "True" or "False", so the list keys below use that
                ' spelling, with False as 0 and True as 1. The device_connected and
                ' device_disconnected events write the same strings.
                sValue = oOrbitDevice.Is_connected.ToString
                sSensor = sStartName & ":" & sFieldName

                Dim batteryStateX As String() = {"False", "True"}
                VspList.Clear()

                For iVGP As Integer = 0 To batteryStateX.Length - 1
                    Dim oVGPItem As VGPItem
                    oVGPItem = New VGPItem
                    oVGPItem.MQTTKey = batteryStateX(iVGP)
                    oVGPItem.HSValue = iVGP
                    oVGPItem.HSControl = batteryStateX(iVGP)
                    oVGPItem.HSStatus = batteryStateX(iVGP)
                    VspList.Add(oVGPItem)
                Next

                oMqttReportVgp = New MqttReport
                If Not MQTTReceiveDictionary.TryGetValue(sSensor, oMqttReportVgp) Then
                    oMqttReportVgp = New MqttReport
                    With oMqttReportVgp
                        .Init()
                        .StatusType = StatusTypes.List
                        .Source = sSensor
                        .VgpMax = VspList.Count
                        For iVGP As Integer = 0 To VspList.Count - 1
                            .AddVGP(VspList(iVGP))
                        Next

                        .Template = oOrbitDevice.id
                        .Topic = ""
                        .Accept = True
                        .PluginDevice = 1
                        .Payload = sValue
                        MQTTReceiveDictionaryAdd(sSensor, oMqttReportVgp)
                        .Ref = hsCommon.InitNewSensor(sSensor, "")
                    End With

                    VSPProperties(sFieldName, sIndex, oMqttReportVgp, VspList, {"valveclosed.png", "valveopen.png"})
                    SetDeviceValueString(oMqttReportVgp)
                Else
                    With oMqttReportVgp
                        .LastDate = Now
                        .IsDirty = True
                        .Payload = sValue
                    End With
                    SetDeviceValueString(oMqttReportVgp)
                End If

                ' Monitor resets to 0 on every rebuild. Its key is also added to
                ' gOrbitLastReceivedDictionary just after this block, while oMqttReportVgp still
                ' holds the Monitor report. DoHttpRequest and ParseEvent stamp every entry there
                ' with Now.
                sFieldName = "Monitor"
                ' Pressing ReStart sends value 0. SendOrbitCommand handles that by shutting this
                ' instance down and building a new Orbit.
                sValue = "0"
                sSensor = sStartName & ":" & sFieldName

                oMqttReportVgp = New MqttReport
                If Not MQTTReceiveDictionary.TryGetValue(sSensor, oMqttReportVgp) Then
                    oMqttReportVgp = New MqttReport
                    With oMqttReportVgp
                        .Init()
                        .StatusType = StatusTypes.Number
                        .Source = sSensor
                        .VgpMax = VspList.Count
                        .Template = oOrbitDevice.id
                        .Topic = sStartName & "/" & sFieldName
                        .Accept = True
                        .PluginDevice = 1
                        .Payload = sValue
                        MQTTReceiveDictionaryAdd(sSensor, oMqttReportVgp)
                        .Ref = hsCommon.InitNewSensor(sSensor, "")
                    End With

                    NumberProperties(sIndex, oMqttReportVgp, 0, 60 * 24 * 365, "alarmheartbeat.png", " Min") ' 1 year
                    hs.ClearStatusControlsByRef(oMqttReportVgp.Ref)
                    ' The button targets value 0, which is the value the Monitor case in
                    ' SendOrbitCommand acts on.
                    Dim hsCP = New HomeSeer.PluginSdk.Devices.Controls.StatusControl(HomeSeer.PluginSdk.Devices.Controls.EControlType.Button) With {.IsRange = False, .ControlUse = HomeSeer.PluginSdk.Devices.Controls.EControlUse.On, .TargetValue = 0, .Label = "ReStart"}
                    hs.AddStatusControlToFeature(oMqttReportVgp.Ref, hsCP)

                    SetDeviceValueString(oMqttReportVgp)
                Else
                    With oMqttReportVgp
                        .LastDate = Now
                        .IsDirty = True
                        .Payload = sValue
                    End With

                    SetDeviceValueString(oMqttReportVgp)
                End If
                ' Add unique ref for all devices and Orbit Panel devices, restart check will skip.
                If Not gOrbitLastReceivedDictionary.ContainsKey(oMqttReportVgp.Ref) Then gOrbitLastReceivedDictionary.Add(oMqttReportVgp.Ref, Now)

                '  Zone
                For iX As Integer = 0 To oOrbitDevice.Zones.Length - 1
                    Try


                        ' Zone names enter the key with "/" and ":" turned into "-".
                        ' SendOrbitCommand splits keys on ":" and "/", and VSPProperties reads the
                        ' location up to the first ":". GetZoneName applies the same replacement,
                        ' so the two must stay in step. sStartName is overwritten here, so every
                        ' panel feature must be handled before this loop.
                        sStartName = "Orbit/" & iIndex.ToString & "/" & oOrbitDevice.Zones(iX).Name.Replace("/", "-").replace(":", "-")


                        sFieldName = "Zone Status"
                        Dim batt As String() = {"watering_complete", "watering_in_progress"}
                        ' Every rebuild resets Zone Status to watering_complete (0).
                        ' watering_in_progress is 1 and is set only by socket events.
                        sValue = batt(0)
                        sSensor = sStartName & ":Zone" & oOrbitDevice.Zones(iX).Station.ToString & ":" & sFieldName

                        VspList.Clear()

                        For iVGP As Integer = 0 To batt.Length - 1
                            Dim oVGPItem As VGPItem
                            oVGPItem = New VGPItem
                            oVGPItem.MQTTKey = batt(iVGP)
                            oVGPItem.HSValue = iVGP
                            oVGPItem.HSControl = batt(iVGP)
                            oVGPItem.HSStatus = batt(iVGP)
                            VspList.Add(oVGPItem)
                        Next

                        oMqttReportVgp = New MqttReport
                        If Not MQTTReceiveDictionary.TryGetValue(sSensor, oMqttReportVgp) Then
                            oMqttReportVgp = New MqttReport
                            With oMqttReportVgp
                                .Init()
                                .StatusType = StatusTypes.List
                                .Source = sSensor
                                .VgpMax = VspList.Count
                                For iVGP As Integer = 0 To VspList.Count - 1
                                    .AddVGP(VspList(iVGP))
                                Next

                                .Template = oOrbitDevice.id
                                .Topic = ""
                                .Accept = True
                                .PluginDevice = 1
                                .Payload = sValue
                                MQTTReceiveDictionaryAdd(sSensor, oMqttReportVgp)
                                .Ref = hsCommon.InitNewSensor(sSensor, "")
                            End With

                            VSPProperties(sFieldName, sIndex, oMqttReportVgp, VspList, {"fan-state-off.png", "fan-state-on.png"})
                            SetDeviceValueString(oMqttReportVgp)
                        Else
                            With oMqttReportVgp
                                .LastDate = Now
                                .IsDirty = True
                                .Payload = sValue
                            End With
                            SetDeviceValueString(oMqttReportVgp)
                        End If

                        sFieldName = "Program"
                        Dim Watering(oOrbitPrograms.Length + 1) As String
                        sValue = "Unknown"
                        sSensor = sStartName & ":Zone" & oOrbitDevice.Zones(iX).Station.ToString & ":" & sFieldName

                        VspList.Clear()
                        ' Programs take values 0 to n-1 in oOrbitPrograms order, then manual is n
                        ' and Unknown is n+1. With three programs, manual is 3 and Unknown is 4.
                        ' The list is fixed when the feature is first created.
                        Dim indexP As Integer = 0
                        For Each program As OrbitTimeline In oOrbitPrograms
                            Watering(indexP) = "Scene-Pressed-" & CType(indexP + 1, String) & ".png"
                            Dim vgpP As New VGPItem
                            vgpP.MQTTKey = program.Name
                            vgpP.HSValue = indexP
                            vgpP.HSControl = program.Name
                            vgpP.HSStatus = program.Name
                            VspList.Add(vgpP)
                            indexP += 1
                        Next
                        'manual
                        VspList.Add(New VGPItem With {.MQTTKey = "manual", .HSValue = indexP, .HSControl = "manual", .HSStatus = "manual"})
                        VspList.Add(New VGPItem With {.MQTTKey = "Unknown", .HSValue = indexP + 1, .HSControl = "Unknown", .HSStatus = "Unknown"})
                        Watering(indexP) = "Scene-Pressed-" & CType(indexP + 1, String) & ".png"
                        Watering(indexP + 1) = "unknown.png"
                        oMqttReportVgp = New MqttReport
                        ' There is no Else branch, so an existing Program feature keeps its value;
                        ' only watering_in_progress and change_mode events change it. The same
                        ' holds for Start Time and End Time below.
                        If Not MQTTReceiveDictionary.TryGetValue(sSensor, oMqttReportVgp) Then
                            oMqttReportVgp = New MqttReport
                            With oMqttReportVgp
                                .Init()
                                .StatusType = StatusTypes.ListStatus
                                .Source = sSensor
                                .VgpMax = VspList.Count + 10
                                For iVGP As Integer = 0 To VspList.Count - 1
                                    .AddVGP(VspList(iVGP))
                                Next

                                .Template = oOrbitDevice.id
                                .Topic = ""
                                .Accept = True
                                .PluginDevice = 1
                                .Payload = sValue
                                MQTTReceiveDictionaryAdd(sSensor, oMqttReportVgp)
                                .Ref = hsCommon.InitNewSensor(sSensor, "")
                            End With

                            ' With a single icon, VSPProperties falls back to it for every program
                            ' entry.
                            VSPProperties(sFieldName, sIndex, oMqttReportVgp, VspList, {"partitiondisarmed.png"})
                            SetDeviceValueString(oMqttReportVgp)
                        End If


                        ' Start Time and End Time begin as Unknown with value 0. ParseEvent and
                        ' SetWateringCompleteStatus later fill them with a formatted time and its
                        ' seconds since 1970.
                        sFieldName = "Start Time"
                        sValue = "Unknown"
                        sSensor = sStartName & ":Zone" & oOrbitDevice.Zones(iX).Station.ToString & ":" & sFieldName
                        oMqttReportVgp = New MqttReport
                        If Not MQTTReceiveDictionary.TryGetValue(sSensor, oMqttReportVgp) Then
                            oMqttReportVgp = New MqttReport
                            With oMqttReportVgp
                                .Init()
                                .StatusType = StatusTypes.Text
                                .Source = sSensor
                                .Template = oOrbitDevice.id
                                .Topic = ""
                                .Accept = True
                                .PluginDevice = 1
                                .Payload = sValue
                                MQTTReceiveDictionaryAdd(sSensor, oMqttReportVgp)
                                .Ref = hsCommon.InitNewSensor(sSensor, "")
                            End With

                            TextProperties(sIndex, oMqttReportVgp, "start.png")
                            SetDeviceValueString(oMqttReportVgp)
                            hs.UpdateFeatureValueByRef(oMqttReportVgp.Ref, 0)
                        End If

                        sFieldName = "End Time"
                        sValue = "Unknown"
                        sSensor = sStartName & ":Zone" & oOrbitDevice.Zones(iX).Station.ToString & ":" & sFieldName
                        oMqttReportVgp = New MqttReport
                        If Not MQTTReceiveDictionary.TryGetValue(sSensor, oMqttReportVgp) Then
                            oMqttReportVgp = New MqttReport
                            With oMqttReportVgp
                                .Init()
                                .Source = sSensor
                                .StatusType = StatusTypes.Text
                                .Template = oOrbitDevice.id
                                .Topic = ""
                                .Accept = True
                                .PluginDevice = 1
                                .Payload = sValue
                                MQTTReceiveDictionaryAdd(sSensor, oMqttReportVgp)
                                .Ref = hsCommon.InitNewSensor(sSensor, "")
                            End With

                            TextProperties(sIndex, oMqttReportVgp, "end.png")

                            SetDeviceValueString(oMqttReportVgp)
                            hs.UpdateFeatureValueByRef(oMqttReportVgp.Ref, 0)
                        End If

                        sFieldName = "Rain Sensor"
                        ' Rain Sensor is reset to False on each rebuild. watering_in_progress
                        ' events set it from Rain_sensor_hold.
                        sValue = "False"
                        sSensor = sStartName & ":Zone" & oOrbitDevice.Zones(iX).Station.ToString & ":" & sFieldName
                        Dim AcDc As String() = {"False", "True"}
                        VspList.Clear()

                        For iVGP As Integer = 0 To AcDc.Length - 1
                            Dim oVGPItem As VGPItem
                            oVGPItem = New VGPItem
                            oVGPItem.MQTTKey = AcDc(iVGP)
                            oVGPItem.HSValue = iVGP
                            oVGPItem.HSControl = AcDc(iVGP)
                            oVGPItem.HSStatus = AcDc(iVGP)
                            VspList.Add(oVGPItem)
                        Next
                        oMqttReportVgp = New MqttReport
                        If Not MQTTReceiveDictionary.TryGetValue(sSensor, oMqttReportVgp) Then
                            oMqttReportVgp = New MqttReport
                            With oMqttReportVgp
                                .Init()
                                .StatusType = StatusTypes.List
                                .Source = sSensor
                                .VgpMax = VspList.Count
                                For iVGP As Integer = 0 To VspList.Count - 1
                                    .AddVGP(VspList(iVGP))
                                Next

                                .Template = oOrbitDevice.id
                                .Topic = ""
                                .Accept = True
                                .PluginDevice = 1
                                .Payload = sValue
                                MQTTReceiveDictionaryAdd(sSensor, oMqttReportVgp)
                                .Ref = hsCommon.InitNewSensor(sSensor, "")
                            End With

                            VSPProperties(sFieldName, sIndex, oMqttReportVgp, VspList, {"daytime.png", "water.gif"})
                            SetDeviceValueString(oMqttReportVgp)
                        Else
                            With oMqttReportVgp
                                .LastDate = Now
                                .IsDirty = True
                                .Payload = sValue
                            End With
                            SetDeviceValueString(oMqttReportVgp)
                        End If

                        ' run time minutes
                        sFieldName = "Manual"
                        ' Manual holds run minutes. It is empty after a rebuild, set from Run_time
                        ' by events and set to 0 when watering completes. Entering a number sends
                        ' a manual change_mode for this zone over the socket.
                        sValue = ""
                        sSensor = sStartName & ":Zone" & oOrbitDevice.Zones(iX).Station.ToString & ":" & sFieldName
                        oMqttReportVgp = New MqttReport
                        If Not MQTTReceiveDictionary.TryGetValue(sSensor, oMqttReportVgp) Then
                            oMqttReportVgp = New MqttReport
                            With oMqttReportVgp
                                .Init()
                                .StatusType = StatusTypes.Number
                                .Source = sSensor
                                .Template = oOrbitDevice.id
                                .Topic = sStartName & "/" & sFieldName
                                .Accept = True
                                .PluginDevice = 1
                                .Payload = sValue
                                MQTTReceiveDictionaryAdd(sSensor, oMqttReportVgp)
                                .Ref = hsCommon.InitNewSensor(sSensor, "")
                            End With

                            NumberProperties(sIndex, oMqttReportVgp, 0, 999, "counters.png", " Min")
                            SetDeviceValueString(oMqttReportVgp)
                        Else
                            With oMqttReportVgp
                                .LastDate = Now
                                .IsDirty = True
                                .Payload = sValue
                            End With
                            SetDeviceValueString(oMqttReportVgp)
                        End If

                        'smart watering
                        sFieldName = "Smart Watering"
                        ' Read from the device data on every rebuild. Changing it calls
                        ' SendPanelZoneSmartWatering, which PUTs the whole device.
                        sValue = oOrbitDevice.Zones(iX).Smart_watering_enabled.ToString
                        sSensor = sStartName & ":Zone" & oOrbitDevice.Zones(iX).Station.ToString & ":" & sFieldName
                        Dim Smartps As String() = {"False", "True"}
                        VspList.Clear()

                        For iVGP As Integer = 0 To Smartps.Length - 1
                            Dim oVGPItem As VGPItem
                            oVGPItem = New VGPItem
                            oVGPItem.MQTTKey = Smartps(iVGP)
                            oVGPItem.HSValue = iVGP
                            oVGPItem.HSControl = Smartps(iVGP)
                            oVGPItem.HSStatus = Smartps(iVGP)
                            VspList.Add(oVGPItem)
                        Next

                        oMqttReportVgp = New MqttReport
                        If Not MQTTReceiveDictionary.TryGetValue(sSensor, oMqttReportVgp) Then
                            oMqttReportVgp = New MqttReport
                            With oMqttReportVgp
                                .Init()
                                .StatusType = StatusTypes.List
                                .Source = sSensor
                                .VgpMax = VspList.Count
                                For iVGP As Integer = 0 To VspList.Count - 1
                                    .AddVGP(VspList(iVGP))
                                Next

                                .Template = oOrbitDevice.id
                                .Topic = sStartName & "/" & sFieldName
                                .Accept = True
                                .PluginDevice = 1
                                .Payload = sValue
                                MQTTReceiveDictionaryAdd(sSensor, oMqttReportVgp)
                                .Ref = hsCommon.InitNewSensor(sSensor, "")
                            End With

                            VSPProperties(sFieldName, sIndex, oMqttReportVgp, VspList, {"pump-off.png", "pump-on.png"})
                            SetDeviceValueString(oMqttReportVgp)
                        Else
                            With oMqttReportVgp
                                .LastDate = Now
                                .IsDirty = True
                                .Payload = sValue
                            End With
                            SetDeviceValueString(oMqttReportVgp)
                        End If

                        'moisture
                        ' where Field_capacity_depth is 100%
                        If oOrbitLandscape Is Nothing Then
                            ' Fetched only when nothing is cached, and then for the device being
                            ' built. Once loaded, the same landscape array is matched by station
                            ' for every device.
                            Refresh_Landscapes(oOrbitDevice.id)
                        End If

                        ' Only the first landscape with this zone's station gets a Moisture
                        ' feature; a zone with no matching landscape gets none.
                        For Each oLandScape As OrbitLandscape In oOrbitLandscape
                            If oLandScape.Station = oOrbitDevice.Zones(iX).Station Then
                                sFieldName = "Moisture"
                                ' Reset to 50% on each rebuild. A server level is shown only after
                                ' a user sets a value and SendOrbitCommand converts the reply back
                                ' to a percentage.
                                sValue = "50" ' NA
                                sSensor = sStartName & ":Zone" & oOrbitDevice.Zones(iX).Station.ToString & ":" & sFieldName

                                oMqttReportVgp = New MqttReport
                                If Not MQTTReceiveDictionary.TryGetValue(sSensor, oMqttReportVgp) Then
                                    oMqttReportVgp = New MqttReport
                                    With oMqttReportVgp
                                        .Init()
                                        .StatusType = StatusTypes.Slider
                                        .Source = sSensor
                                        .Template = oOrbitDevice.id
                                        .Topic = sStartName & "/" & sFieldName
                                        .Accept = True
                                        .PluginDevice = 1
                                        .Payload = sValue
                                        MQTTReceiveDictionaryAdd(sSensor, oMqttReportVgp)
                                        .Ref = hsCommon.InitNewSensor(sSensor, "")
                                    End With

                                    NumberProperties(sIndex, oMqttReportVgp, 0, 100, "custom-color.png", "%")
                                    SetDeviceValueString(oMqttReportVgp)
                                Else
                                    With oMqttReportVgp
                                        .LastDate = Now
                                        .IsDirty = True
                                        .Payload = sValue
                                    End With
                                    SetDeviceValueString(oMqttReportVgp)
                                End If

                                Exit For
                            End If
                        Next
                        ' sStartName here is the zone prefix without a field. If a feature with
                        ' that key exists, it is renamed to the prefix.
                        If MQTTReceiveDictionary.ContainsKey(sStartName) Then
                            Dim lRef1 As Integer = MQTTReceiveDictionary(sStartName).Ref
                            hs.UpdatePropertyByRef(lRef1, EProperty.Name, sStartName)
                        End If
                    Catch ex As Exception
                        ' Each zone is wrapped separately, so an error in one zone is logged and
                        ' the remaining zones are still built.
                        hsWritelogEx("zalreVex Debug", "Orbit Zones " & iX.ToString, ex)
                    End Try

                Next

            Catch ex As Exception
                hsWritelogEx("zalreVex Debug", "Orbit Panel " & iIndex.ToString, ex)
            End Try


        Next

    End Sub

    ''' <summary>
    ''' Ensures one Enabled/Disabled list feature for the named program on every panel, keyed
    ''' "Orbit/n/Panel&lt;suffix&gt;:&lt;program name&gt;", and refreshes its value from the
    ''' program's Enabled flag. A name not found in oOrbitPrograms shows as disabled. It also
    ''' renames each panel's parent feature by inserting a space before "Panel".
    ''' </summary>
    Private Sub CreateProgramDevice(sProgramName As String)
        Dim sStartName As String
        Dim sSensor As String
        Dim sValue As String
        Dim VspList As List(Of VGPItem) = New List(Of VGPItem)

        ' Try to find this program
        Dim bProgramEnabled As Boolean = False
        For Each oProgram As OrbitTimeline In oOrbitPrograms
            If oProgram.Name = sProgramName Then
                bProgramEnabled = oProgram.Enabled
                Exit For
            End If
        Next


        ' create device on each Orbit panel
        For iIndex As Integer = 0 To oOrbitDevices.Length - 1
            Try


                ' program,zone tag
                Dim sIndex As String = ""
                Dim oOrbitDevice As OrbitDevice = oOrbitDevices(iIndex)
                If iIndex > 0 Then
                    sIndex = iIndex.ToString
                End If

                sStartName = "Orbit/" & iIndex.ToString & "/Panel" & sIndex
                sSensor = sStartName & ":" & sProgramName
                sValue = bProgramEnabled.ToString

                Dim oMqttReportVgp As MqttReport = New MqttReport

                If Not MQTTReceiveDictionary.TryGetValue(sSensor, oMqttReportVgp) Then
                    oMqttReportVgp = New MqttReport

                    ' MQTTKey holds the Boolean text and the status shows Disabled or Enabled.
                    ' Each control label drops the last character, so the labels read Disable (0)
                    ' and Enable (1).
                    Dim modes As String() = {"Disabled", "Enabled"}
                    Dim boolStrings As String() = {"False", "True"}

                    VspList.Clear()

                    For iVGP As Integer = 0 To modes.Length - 1
                        Dim oVGPItem As VGPItem
                        oVGPItem = New VGPItem
                        oVGPItem.MQTTKey = boolStrings(iVGP)
                        oVGPItem.HSValue = iVGP
                        oVGPItem.HSControl = modes(iVGP).Substring(0, modes(iVGP).Length - 1)
                        oVGPItem.HSStatus = modes(iVGP)
                        VspList.Add(oVGPItem)
                    Next

                    With oMqttReportVgp
                        .Init()
                        .StatusType = StatusTypes.List
                        .Source = sSensor
                        .VgpMax = VspList.Count
                        For iVGP As Integer = 0 To VspList.Count - 1
                            .AddVGP(VspList(iVGP))
                        Next

                        .Template = oOrbitDevice.id
                        ' Topic is set, so a change reaches SendOrbitCommand with the program name
                        ' after ":". Its Case Else then calls SendPanelProgram.
                        .Topic = sStartName & "/" & sProgramName
                        .Accept = True
                        .PluginDevice = 1
                        .Payload = sValue
                        MQTTReceiveDictionaryAdd(sSensor, oMqttReportVgp)
                        .Ref = hsCommon.InitNewSensor(sSensor, "")
                    End With

                    VSPProperties(sProgramName, sIndex, oMqttReportVgp, VspList, {"partitionbusy.png", "partitionready.png"})
                    SetDeviceValueString(oMqttReportVgp)
                Else
                    With oMqttReportVgp
                        .LastDate = Now
                        .IsDirty = True
                        .Payload = bProgramEnabled.ToString
                    End With
                    SetDeviceValueString(oMqttReportVgp)
                End If

                ' Set parent Panel name to Orbit/n Device name plus "Panel"
                oMqttReportVgp = New MqttReport
                If MQTTReceiveDictionary.TryGetValue(sStartName, oMqttReportVgp) Then
                    ' For example, "Orbit/1/Panel1" is renamed to "Orbit/1/ Panel1".
                    hs.UpdatePropertyByRef(oMqttReportVgp.Ref, EProperty.Name, sStartName.Replace("Panel", " Panel"))
                End If
            Catch ex As Exception
                hsWritelogEx("zalreVex Debug", "Orbit Program " & sProgramName, ex)
            End Try

        Next
    End Sub

    ''' <summary>
    ''' Sets up a list feature: its location, one status graphic per list item and API type Feature.
    ''' The location is the text from offset 8 up to the first ":", so "Orbit/0/Front
    ''' Lawn:Zone1:Zone Status" gives "Front Lawn". The part before the first ":" names a parent
    ''' feature, which gets the same location when it is in the dictionary. The key must contain
    ''' ":".
    ''' </summary>
    Private Sub VSPProperties(ByVal sName As String, ByVal sId As String, ByVal oMQTT As MqttReport, ByVal vspList As List(Of VGPItem), ByVal arrIcon As String())
        Dim indexOfSeparator As Integer = InStrRev(oMQTT.Source, ":")
        Dim sSuffix As String = oMQTT.Source.Substring(indexOfSeparator)

        ' Separator index
        indexOfSeparator = InStr(oMQTT.Source, ":")
        Dim sMap As String = oMQTT.Source.Substring(8, indexOfSeparator - 8 - 1)
        Dim sDeviceMap As String = oMQTT.Source.Substring(0, indexOfSeparator - 1)

        hs.UpdatePropertyByRef(oMQTT.Ref, EProperty.Location, sMap)

        If MQTTReceiveDictionary.ContainsKey(sDeviceMap) Then
            Dim lRef1 As Integer = MQTTReceiveDictionary(sDeviceMap).Ref
            hs.UpdatePropertyByRef(lRef1, EProperty.Location, sMap)
        End If

        Dim i As Integer = 0
        For Each item As VGPItem In vspList
            Dim sIcon As String
            ' Icons pair with items by position. Items beyond the end of the icon array reuse the
            ' first icon.
            If i < arrIcon.Length Then
                sIcon = arrIcon(i)
            Else
                sIcon = arrIcon(0)
            End If
            ' Each graphic is bound to the item's HSValue and labelled with its HSStatus, so the
            ' value set on the feature selects both icon and text.
            hs.AddStatusGraphicToFeature(oMQTT.Ref, New StatusGraphic(sGraphicPath & sIcon, item.HSValue, item.HSStatus))

            i += 1
        Next

        Dim oDevice As HomeSeer.PluginSdk.Devices.Identification.TypeInfo = New HomeSeer.PluginSdk.Devices.Identification.TypeInfo
        oDevice.ApiType = HomeSeer.PluginSdk.Devices.Identification.EApiType.Feature

        hs.UpdatePropertyByRef(oMQTT.Ref, EProperty.DeviceType, oDevice)
    End Sub
    ' Set Range features for numeric values
    Private Sub NumberProperties(ByVal sId As String, ByVal oMQTT As MqttReport, ByVal iMin As Integer, ByVal iMax As Integer, sIcon As String, sSuffix As String)
        ' Handles the location like VSPProperties, then builds a range from iMin to iMax with no
        ' decimals and the given suffix. A user control is added only when Topic is non-empty: a
        ' slider for Slider features such as Moisture, and a number box otherwise.
        Dim indexOfSeparator As Integer = InStrRev(oMQTT.Source, ":")
        Dim sSensorSuffix As String = oMQTT.Source.Substring(indexOfSeparator)

        ' Separator index
        indexOfSeparator = InStr(oMQTT.Source, ":")
        Dim sMap As String = oMQTT.Source.Substring(8, indexOfSeparator - 8 - 1)
        Dim sDeviceMap As String = oMQTT.Source.Substring(0, indexOfSeparator - 1)

        hs.UpdatePropertyByRef(oMQTT.Ref, EProperty.Location, sMap)

        ' Set Orbit Panel device Map = Panel Name
        If MQTTReceiveDictionary.ContainsKey(sDeviceMap) Then
            Dim lRef1 As Integer = MQTTReceiveDictionary(sDeviceMap).Ref
            hs.UpdatePropertyByRef(lRef1, EProperty.Location, sMap)
        End If
        ' Display device Map for all devices

        Dim dMinimum As Double = iMin
        Dim dMaximum As Double = iMax
        Dim oValueRange As HomeSeer.PluginSdk.Devices.ValueRange = New HomeSeer.PluginSdk.Devices.ValueRange(dMinimum, dMaximum)
        With oValueRange
            .Prefix = ""
            .Suffix = sSuffix
            .DecimalPlaces = 0
        End With

        ' An empty Topic means no control is added to this feature.
        If oMQTT.Topic <> "" Then
            Dim HsControlType As HomeSeer.PluginSdk.Devices.Controls.EControlType
            If oMQTT.StatusType = StatusTypes.Slider Then
                HsControlType = HomeSeer.PluginSdk.Devices.Controls.EControlType.ValueRangeSlider
            Else
                HsControlType = HomeSeer.PluginSdk.Devices.Controls.EControlType.TextBoxNumber
            End If

            hs.ClearStatusControlsByRef(oMQTT.Ref)
            Dim hsCP2 As HomeSeer.PluginSdk.Devices.Controls.StatusControl = New HomeSeer.PluginSdk.Devices.Controls.StatusControl(HsControlType)
            With hsCP2
                .IsRange = True
                .ControlUse = HomeSeer.PluginSdk.Devices.Controls.EControlUse.Dim
                .TargetRange = oValueRange
            End With
            hs.AddStatusControlToFeature(oMQTT.Ref, hsCP2)

        End If

        hs.ClearStatusGraphicsByRef(oMQTT.Ref)

        ' Add graphic to display on device pages
        hs.AddStatusGraphicToFeature(oMQTT.Ref, New StatusGraphic(sGraphicPath & sIcon, oValueRange))

        ' Enables display using Range in Device Utility
        Dim oDevice As HomeSeer.PluginSdk.Devices.Identification.TypeInfo = New HomeSeer.PluginSdk.Devices.Identification.TypeInfo
        oDevice.ApiType = HomeSeer.PluginSdk.Devices.Identification.EApiType.Feature

        hs.UpdatePropertyByRef(oMQTT.Ref, EProperty.DeviceType, oDevice)
    End Sub

    ''' <summary>
    ''' Like NumberProperties but with no control. Its single graphic covers the whole Int32 range,
    ''' so one icon applies to whatever numeric value, such as seconds since 1970, accompanies the
    ''' text.
    ''' </summary>
    Private Sub TextProperties(ByVal sId As String, ByVal oMQTT As MqttReport, sIcon As String)
        Dim indexOfSeparator As Integer = InStrRev(oMQTT.Source, ":")
        Dim sSensorSuffix As String = oMQTT.Source.Substring(indexOfSeparator)

        ' Separator index
        indexOfSeparator = InStr(oMQTT.Source, ":")
        Dim sMap As String = oMQTT.Source.Substring(8, indexOfSeparator - 8 - 1)
        Dim sDeviceMap As String = oMQTT.Source.Substring(0, indexOfSeparator - 1)

        hs.UpdatePropertyByRef(oMQTT.Ref, EProperty.Location, sMap)

        ' Set Orbit Panel device Map = Panel Name
        If MQTTReceiveDictionary.ContainsKey(sDeviceMap) Then
            Dim lRef1 As Integer = MQTTReceiveDictionary(sDeviceMap).Ref
            hs.UpdatePropertyByRef(lRef1, EProperty.Location, sMap)
        End If
        ' Display device Map for all devices

        Dim dMinimum As Double = Int32.MinValue
        ' The bounds are the Int32 limits, so any whole-second value up to about 2.1 billion falls
        ' inside the graphic's range.
        Dim dMaximum As Double = Int32.MaxValue
        Dim oValueRange As HomeSeer.PluginSdk.Devices.ValueRange = New HomeSeer.PluginSdk.Devices.ValueRange(dMinimum, dMaximum)
        With oValueRange
            .Prefix = ""
            .Suffix = ""
            .DecimalPlaces = 0
        End With

        hs.ClearStatusGraphicsByRef(oMQTT.Ref)

        ' Add graphic to display on device pages
        hs.AddStatusGraphicToFeature(oMQTT.Ref, New StatusGraphic(sGraphicPath & sIcon, oValueRange))

        ' Enables display using Range in Device Utility
        Dim oDevice As HomeSeer.PluginSdk.Devices.Identification.TypeInfo = New HomeSeer.PluginSdk.Devices.Identification.TypeInfo
        oDevice.ApiType = HomeSeer.PluginSdk.Devices.Identification.EApiType.Feature

        hs.UpdatePropertyByRef(oMQTT.Ref, EProperty.DeviceType, oDevice)
    End Sub
    ''' <summary>
    ''' Turns a user action on a feature into a request. The key splits on ":" into three parts for
    ''' zone features or two for panel and program features, and the first part splits on "/" to
    ''' give the panel index. "Orbit/0/Front Lawn:Zone2:Manual" gives index 0, zone "2" and
    ''' attribute Manual; "Orbit/1/Panel1:Rain Delay" gives index 1 and zone "0". Template holds the
    ''' device id set in CreateHSDevices.
    ''' </summary>
    Public Sub SendOrbitCommand(sSource As String, nControlValue As Double, sControlString As String)
        Dim oMqttReport As New MqttReport
        If MQTTReceiveDictionary.TryGetValue(sSource, oMqttReport) Then
            Dim sSourceSplits() As String = sSource.Split(":")

            Dim sDeviceName() As String = sSourceSplits(0).Split("/")

            Dim sIndex As String = sDeviceName(1)
            Dim iIndex As Integer

            ' A non-numeric index segment falls back to panel 0.
            If IsNumeric(sIndex) Then
                iIndex = CType(sIndex, Integer)
            Else
                iIndex = 0
            End If

            Dim sZone As String = "0"

            Dim sAttribute As String ' what to set
            If sSourceSplits.Length = 3 Then
                ' Substring(4) drops the "Zone" prefix and leaves the station number.
                sZone = sSourceSplits(1).Substring(4)
                sAttribute = sSourceSplits(2)
            Else
                sAttribute = sSourceSplits(1)
            End If

            Dim sPath As String = "/" & oMqttReport.Topic ' program or  device_id
            Dim body As String = Nothing
            Select Case sAttribute

                Case "Monitor"
                    '  if Orbit has not heard from Panel then Restart plugin
                    ' did not send or receive anything then restart plugin
                    Shutdown()
                    ' Shutdown stops this instance's timers and socket. The new instance is
                    ' assigned to oOrbit, and its constructor logs in and rebuilds state.
                    oOrbit = New Orbit

                Case "Smart Watering"
                    ' Any nonzero control value turns smart watering on.
                    SendPanelZoneSmartWatering(iIndex, CType(sZone, Integer), Not nControlValue = 0)

                Case "Moisture"
                    ' sent from Orbit Device and moddeded for Orbit Device, Zone,
                    Dim iStation = CType(sZone, Integer)
                    For Each oLandscape As OrbitLandscape In oOrbitLandscape
                        If oLandscape.Station = iStation Then
                            Dim dReplenishment_point As Double = oLandscape.Replenishment_point
                            Dim Field_capacity_depth As Double = oLandscape.Field_capacity_depth
                            ' Maps a 0 to 100 percentage onto the landscape's range as level = R +
                            ' v*(F-R)/100. With replenishment point 0.2, field capacity depth 1.0
                            ' and v = 50, the level is 0.6.
                            Dim mositure As String = CStr(dReplenishment_point + nControlValue * (Field_capacity_depth - dReplenishment_point) * 0.01)
                            ' The body is built by concatenation, and sZone goes in unquoted as
                            ' the station number.
                            Dim sLandscape As String = "{""current_water_level"":" & mositure & ",""device_id"":""" & oLandscape.Device_id & """,""id"":""" & oLandscape.Id & """,""station"":" & sZone & "}"
                            Dim ReplyP As String = SendPanelLandscape(iIndex, oLandscape.Id, sLandscape)
                            ' On a failed PUT, the Moisture feature keeps its previous value.
                            If ReplyP.StartsWith("~") Then Exit Sub

                            ' Access control value from json
                            Dim waterLevel As String = hsCommon.GetJSONItem("current_water_level", ReplyP)
                            If IsNumeric(waterLevel) Then
                                ' Update
                                Dim moisture2 As String = Math.Round(((CType(waterLevel, Double) - dReplenishment_point) / (Field_capacity_depth - dReplenishment_point) * 100), 0).ToString
                                Dim sZoneName As String = GetZoneName(iIndex, iStation)
                                Dim sStartNameM As String = "Orbit/" & iIndex.ToString & "/" & sZoneName & ":Zone" & sZone & ":" ' to set value
                                Dim sSensorM As String = sStartNameM & "Moisture"
                                oMqttReport = New MqttReport
                                If MQTTReceiveDictionary.TryGetValue(sSensorM, oMqttReport) Then
                                    With oMqttReport
                                        .LastDate = Now
                                        .Payload = moisture2
                                        .IsDirty = True
                                    End With
                                    SetDeviceValueString(oMqttReport)
                                End If
                            End If
                            ' Returns after the first matching station, so at most one landscape
                            ' is sent.
                            Exit Sub
                        End If
                    Next
                    ' Reached only when no cached landscape has this station.
                    hsCommon.hsWritelog("zalreVex Debug", "Orbit Send Moisture Command, cannot find Landscape for Station " & sZone)

                Case "Run Mode"
                    Dim Mode As String
                    ' Any nonzero value, including the manual entry 2, sends auto.
                    If nControlValue = 0 Then
                        Mode = "off"
                    Else
                        Mode = "auto"
                    End If
                    ' on/off/auto - menu picklist
                    SendSetMode(iIndex, Mode, oMqttReport.Template)

                ' The zone text goes into the socket payload as the station number. CType rounds
                ' the minutes to an Integer, with halves going to the even number, so 2.5 becomes
                ' 2.
                Case "Manual"
                    ' User requests manual run time for Zone
                    SendManualZone(iIndex, oMqttReport.Template, sZone, CType(nControlValue, Integer))

                Case "Rain Delay"
                    ' Hours are rounded the same way, so 24.4 becomes 24.
                    SendRainDelay(iIndex, oMqttReport.Template, CType(nControlValue, Integer))

                Case Else ' enable or disable program
                    ' Program features share the panel key shape, so any attribute that matches
                    ' none of the cases above is taken as a program name. The value passes through
                    ' unchanged, and SendPanelProgram enables the program when it is above 0.
                    Dim sReply As String = SendPanelProgram(iIndex, sAttribute, nControlValue)
                    hsWritelog("zalreVex Debug", "Orbit UpdateProgram " & sReply)

            End Select
        Else
            ' Keys not found in MQTTReceiveDictionary are only logged.
            hsWritelog("zalreVex Debug", "Orbit SendCommand for " & sSource & " not recognized")
        End If
    End Sub

    ''' <summary>
    ''' Fetches the device list and records the poll time. On success it replaces oOrbitDevices and
    ''' rebuilds the features through ParseDevices; a failed request leaves the cache as it was.
    ''' </summary>
    Public Sub Refresh_Devices()
        Dim device_id As String
        Dim body As String
        Dim sDevice As String
        ' Current Unix seconds, appended as t so that each GET URL differs.
        Dim epoch As Long = CLng(DateTime.UtcNow.Subtract(New DateTime(1970, 1, 1)).TotalSeconds)

        body = Nothing
        device_id = Nothing
        sDevice = DoHttpRequest("GET", DEVICES_PATH & "?" & "t=" & epoch.ToString, body)
        iLast_poll_devices = epoch
        If sDevice.StartsWith("~") Then Exit Sub
        ParseDevices(sDevice)
    End Sub


    ''' <summary>
    ''' Loads the landscape descriptions for one device id into oOrbitLandscape. On failure the
    ''' previous array stays.
    ''' </summary>
    Private Sub Refresh_Landscapes(device_id As String)
        Dim body As String
        Dim sLandscape As String
        Dim epoch As Long = CLng(DateTime.UtcNow.Subtract(New DateTime(1970, 1, 1)).TotalSeconds)

        body = Nothing
        sLandscape = DoHttpRequest("GET", LANDSCAPE_DESCRIPTIONS_PATH & device_id & "?" & "t=" & epoch.ToString, body)
        If sLandscape.StartsWith("~") Then Exit Sub
        ParseLandscapes(sLandscape)
    End Sub
    ' Callibrated moisture values are in JSON "Landscapes" List.

    Private Sub ParseLandscapes(sReply As String)
        ' The reply is a bare JSON array, so it is wrapped as {"Landscapes": [...]} before
        ' deserializing into the list class.
        Dim oLandscapeListClass As OrbitLandscapes = hsCommon.ToClass(Of OrbitLandscapes)("{""Landscapes"":" & sReply & "}", Nothing)
        oOrbitLandscape = oLandscapeListClass.Landscapes
    End Sub
    ''' <summary>
    ''' Reloads all programs; on success ParsePrograms replaces the cache and rebuilds the features.
    ''' </summary>
    Public Sub Refresh_Timer_Programs()
        Dim body As String
        Dim sPrograms As String
        Dim epoch As Long = CLng(DateTime.UtcNow.Subtract(New DateTime(1970, 1, 1)).TotalSeconds)

        body = Nothing

        sPrograms = DoHttpRequest("GET", TIMER_PROGRAMS_PATH & "?" & "t=" & epoch.ToString, body)
        If sPrograms.StartsWith("~") Then Exit Sub
        ParsePrograms(sPrograms)
    End Sub

    Public Sub Refresh_Device_History(device_id As String)
        Dim body As String
        Dim sHistory As String
        Dim epoch As Long = CLng(DateTime.UtcNow.Subtract(New DateTime(1970, 1, 1)).TotalSeconds)

        body = Nothing

        ' Requests the first page of ten watering events for the device.
        sHistory = DoHttpRequest("GET", DEVICE_HISTORY_PATH & device_id & "?" & "t=" & epoch.ToString & "&page=1&per-page=10", body)
        If sHistory.StartsWith("~") Then Exit Sub
        ParseHistory(sHistory)
    End Sub

    Private Sub ParseDevices(ByVal sReply As String)
        ' Wrapped as {"Devices": [...]} for the same reason as the landscape reply.
        Dim oDevicesListClass As OrbitDevices = hsCommon.ToClass(Of OrbitDevices)("{""Devices"":" & sReply & "}", Nothing)
        oOrbitDevices = oDevicesListClass.Devices

        ' Replacing the devices always rebuilds the features, which re-reads per-device values
        ' such as run mode, rain delay and connection state.
        CreateHSDevices()
    End Sub

    Private Sub ParsePrograms(ByVal sReply As String)
        Dim oProgramsListClass As OrbitTimelines = hsCommon.ToClass(Of OrbitTimelines)("{""Timeline"":" & sReply & "}", Nothing)
        oOrbitPrograms = oProgramsListClass.Timeline

        CreateHSDevices()
    End Sub

    ''' <summary>
    ''' Stores the event list in oOrbitHistorys without touching any feature.
    ''' </summary>
    Private Sub ParseHistory(ByVal sReply As String)
        Dim oHistorysListClass As OrbitHistories = hsCommon.ToClass(Of OrbitHistories)("{""History"":" & sReply & "}", Nothing)
        oOrbitHistorys = oHistorysListClass.History
    End Sub

    ''' <summary>
    ''' Stops the socket and clears all three socket flags, so sendPing and SendWsText then see a
    ''' disconnected state and reconnect. When oNetwork is Nothing it only logs. oNetwork itself is
    ''' kept.
    ''' </summary>
    Private Sub TerminateEventSocket()

        Console.WriteLine("Orbit Disconnecting Orbit event socket")
        hsCommon.hsWritelog("zalreVex Debug", "Orbit Disconnecting Orbit event socket")
        Try
            If oNetwork IsNot Nothing Then

                oNetwork.StopWebSocket()
                state.webSocketConnected = False
                state.webSocketPending = False
                state.webSocketConnectAttempt = False
                hsCommon.hsWritelog("zalreVex Debug", "Orbit EventSocket connection terminated")
            End If
        Catch ex As Exception
            hsWritelogEx("zalreVex Debug", "Orbit Disconnect of WebSocket from Orbit portal failed", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Gives the session a random uuid and empty cookies. VB's string = treats Nothing as "", so
    ''' login calls this on its first run and never again for the same instance.
    ''' </summary>
    Private Sub Initialize()

        state.uuid = System.Guid.NewGuid().ToString()
        state.cookies = ""
    End Sub

    ''' <summary>
    ''' POSTs the credentials as session JSON and treats any reply containing orbit_session_token as
    ''' success. On success it stores the token, copies it to access_token, reloads state, opens the
    ''' event socket and starts the ping timer. On failure nothing is set and loggedIn stays False,
    ''' so the next connectEventSocket tries login again.
    ''' </summary>
    Private Sub login()
        If state.uuid = "" Then Initialize()
        Dim sLoginPayload As String
        Dim json As StringBuilder = New StringBuilder
        json.Append("{")
        json.Append("""session"":  {""email"": """)
        json.Append(gOrbitUsername)
        json.Append("""")
        json.Append(",")
        json.Append(" ""password"": """)
        json.Append(gOrbitPassword)
        json.Append("""")
        json.Append("}}")
        sLoginPayload = json.ToString

        json = Nothing
        ' The body is passed by name. DoHttpRequest writes a fixed masked line to the log for any
        ' body containing "password".
        Dim sReply As String = DoHttpRequest("POST", LOGIN_PATH, body:=sLoginPayload)

        If sReply.Contains("orbit_session_token") Then
            state.loggedIn = True
            ParseLogin(sReply)
            GetAccessToken()
            ' GetState runs after the token is stored, so its GET requests carry the session
            ' headers.
            GetState()

            connectEventSocket()
            pingTimer.Start()

        End If

    End Sub
    ''' <summary>
    ''' access_token is only a copy of token; no separate exchange takes place.
    ''' </summary>
    Private Sub GetAccessToken()
        state.access_token = state.token
    End Sub
    Private Sub ParseLogin(ByVal sReply As String)
        ' An empty token is only logged. login has already set loggedIn to True by the time this
        ' runs.
        state.token = hsCommon.GetJSONItem("orbit_session_token", sReply)

        If state.token = "" Then hsCommon.hsWritelog("zalreVex Debug", "ParseLogin could not find token")

    End Sub
    ''' <summary>
    ''' Re-copies the token, logs whether it changed, and reports a valid session whenever the token
    ''' is non-empty. It does not contact the server.
    ''' </summary>
    Private Function ValidateSession() As Boolean
        Dim sWasToken As String = state.access_token
        GetAccessToken()
        hsCommon.hsWritelog("zalreVex Debug", "Orbit ValidateSession token " & If(sWasToken = state.access_token, "unchanged", "changed"))

        Return Not state.access_token = ""
    End Function

    ''' <summary>
    ''' Any exception is logged and swallowed, so a failed reload leaves the previous caches in
    ''' place.
    ''' </summary>
    Public Sub GetState()
        Try

            ' Programs load before devices so that the device parse, which calls CreateHSDevices,
            ' finds both arrays set. Landscapes then load for the first device only.
            Refresh_Timer_Programs() 'Set up Timelines
            Refresh_Devices()
            If oOrbitDevices IsNot Nothing Then
                Refresh_Landscapes(oOrbitDevices(0).id)
            End If


        Catch ex As Exception
            hsWritelogEx("zalreVex Debug", "Orbit GetState", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Opens a new WebSocket with four callbacks and marks it pending until wsOpen runs. When not
    ''' logged in it calls login instead, which calls back here after a successful login. The
    ''' previous oNetwork is replaced without being stopped here, so sendPing and SendWsText call
    ''' TerminateEventSocket first.
    ''' </summary>
    Private Sub connectEventSocket()
        Try
            If Not state.loggedIn Then
                login()
                Exit Sub
            End If

            state.webSocketPending = True
            oNetwork = New HttpURL
            ' No subprotocols are requested.
            Dim Protocol() As String = Nothing


            oNetwork.CreateWebSocket(WS_HOST, Protocol, New HttpURL.wsCallback(AddressOf wsMessage), New HttpURL.wsCallbackOpen(AddressOf wsOpen), New HttpURL.wsCallbackClose(AddressOf wsClose), New HttpURL.wsCallbackError(AddressOf wsError))

            ' Must do within 45 sec of being opened
            With pingTimer
                ' Stopping before Start resets the countdown, so the next ping is a full interval
                ' from now.
                .Stop()
                .Interval = state.webSocketPingInterval
                .AutoReset = True
                .Start()
            End With
            hsCommon.hsWritelog("zalreVex Debug", "CreateEventSocket connecting")

        Catch vEx As Exception
            hsWritelogEx("zalreVex Debug", "WebSocket connection to Orbit event socket failed", vEx)
        End Try
    End Sub

    ''' <summary>
    ''' Marks the socket open, clears the pending and attempt flags, records the open time for
    ''' sendPing's age check, and authenticates at once.
    ''' </summary>
    Public Sub wsOpen()

        state.webSocketConnected = True
        state.webSocketPending = False
        state.webSocketConnectAttempt = False
        state.webSocketOpenTime = CLng(DateTime.UtcNow.Subtract(New DateTime(1970, 1, 1)).TotalSeconds)
        AuthenticateWS()

        pingTimer.Stop()
        ' Restarting the timer makes the first ping come one full interval after the socket
        ' opened.
        pingTimer.Start()
    End Sub
    ''' <summary>
    ''' Sends the stored session token as an app_connection event. Its first line reads element 0 of
    ''' oOrbitDevices, so at least one device must be cached when the socket opens.
    ''' </summary>
    Public Sub AuthenticateWS()
        Dim sDevice As String = oOrbitDevices(0).id
        oNetwork.wsSendText("{""event"":""app_connection"",""orbit_session_token"":""" & state.token & """}")

    End Sub
    ''' <summary>
    ''' Clears all socket flags, so the next ping or send opens a new connection.
    ''' </summary>
    Public Sub wsClose()

        state.webSocketConnected = False
        state.webSocketPending = False
        state.webSocketConnectAttempt = False
    End Sub

    ''' <summary>
    ''' Only webSocketConnected is cleared here. sendPing checks just that flag, so the next ping
    ''' reconnects.
    ''' </summary>
    Public Sub wsError()
        state.webSocketConnected = False
        state.webSocketConnectAttempt += 1
    End Sub

    ' Message from Orbit WebSocket
    Public Sub wsMessage(ByVal sData As String)
        ' Every socket message is passed to ParseEvent, including any that carry no known event.
        ParseEvent(sData)
    End Sub

    ' send to Orbit server
    Private Sub SendWsText(ByVal sText As String)
        ' Reconnects only when the socket is neither connected nor pending. While a connection is
        ' pending, the text goes straight to the existing socket object.
        If state.webSocketConnected = False AndAlso state.webSocketPending = False Then
            ' if an error or issue with websocket
            TerminateEventSocket()
            ' wait for websocket open then send text
            connectEventSocket()
        End If

        oNetwork.wsSendText(sText)
    End Sub
    ''' <summary>
    ''' Runs on each pingTimer tick. A closed socket, or one open for 1800 seconds or more, is torn
    ''' down and reopened instead of pinged; a socket opened at second 1000 and checked at second
    ''' 2800 is reconnected.
    ''' </summary>
    Private Sub sendPing()

        Dim epoch As Long = CLng(DateTime.UtcNow.Subtract(New DateTime(1970, 1, 1)).TotalSeconds)
        ' socket open for more than 30 Minutes?
        If state.webSocketConnected = False OrElse epoch - state.webSocketOpenTime >= 1800 Then
            ' if an error or issue with websocket
            TerminateEventSocket()
            ' wait for websocket open then send text
            connectEventSocket()
            Exit Sub
        End If

        SendWsText("{""event"":""ping""}")

    End Sub

    ''' <summary>
    ''' Logs one socket message and dispatches it by its event field. device_id is turned into that
    ''' device's index in oOrbitDevices so the keys match those CreateHSDevices built; a message
    ''' without device_id means panel 0. Handlers update only features already in
    ''' MQTTReceiveDictionary, and every message first refreshes all Monitor timestamps.
    ''' </summary>
    Private Sub ParseEvent(ByVal sData As String)
        hsWritelog("zalreVex Debug", "Orbit Parse Event " & sData)
        Dim sEvent As String = hsCommon.GetJSONItem("event", sData)
        Dim sId As String = hsCommon.GetJSONItem("device_id", sData)
        Dim index As Integer
        Dim sValue As String

        ' With no device_id, sId becomes "0" and index 0, so the message applies to the first
        ' panel.
        If sId = "" Then
            sId = "0"
            index = 0
        Else
            Dim i As Integer = 0
            For Each device As OrbitDevice In oOrbitDevices
                If device.id = sId Then
                    sId = i.ToString
                    Exit For
                End If
                i += 1
            Next
            index = i
        End If

        ' Panel keys carry the index after "Panel" from the second panel on, as CreateHSDevices
        ' builds them.
        Dim sName As String = "Orbit/" & sId & "/Panel" & If(index > 0, sId, "")

        ' Any Orbit Device communication sets a Monitor device to OK
        Dim arrRefs() As Integer
        ' ReDim to Count-1 gives an empty array when the dictionary is empty. Copying the keys
        ' first lets the loop assign values without changing a collection while enumerating it.
        ReDim arrRefs(gOrbitLastReceivedDictionary.Count - 1)
        gOrbitLastReceivedDictionary.Keys.CopyTo(arrRefs, 0)
        Dim iRef As Integer
        For Each iRef In arrRefs
            gOrbitLastReceivedDictionary.Item(iRef) = Now
        Next

        Try
            Select Case sEvent

                Case "watering_in_progress_notification"
                    'This event indicates that valve with the specified station number has switched to the "In Progress" state.
                    Dim oData As OrbitWaterInProgress
                    ' The whole message is deserialized to read the station, status, rain hold,
                    ' run time, start time and program.
                    oData = hsCommon.ToClass(Of OrbitWaterInProgress)(sData, Nothing)
                    ' set Names for Zone
                    Dim sZoneName As String = GetZoneName(index, oData.Current_station)
                    Dim sStartName As String = "Orbit/" & sId & "/" & sZoneName & ":Zone" & oData.Current_station.ToString & ":"

                    'Zone Status
                    Dim sSensor As String = sStartName & "Zone Status"
                    Dim oMQTT As New MqttReport
                    If MQTTReceiveDictionary.TryGetValue(sSensor, oMQTT) Then

                        With oMQTT
                            .Payload = oData.status
                            .LastDate = Now
                            .IsDirty = True
                        End With
                        SetDeviceValueString(oMQTT)
                    End If

                    'Rain Sensor
                    sSensor = sStartName & "Rain Sensor"
                    oMQTT = New MqttReport
                    If MQTTReceiveDictionary.TryGetValue(sSensor, oMQTT) Then

                        With oMQTT
                            .Payload = oData.Rain_sensor_hold.ToString
                            .LastDate = Now
                            .IsDirty = True
                        End With
                        SetDeviceValueString(oMQTT)
                    End If

                    ' Manual Run Time
                    sSensor = sStartName & "Manual"
                    oMQTT = New MqttReport
                    If MQTTReceiveDictionary.TryGetValue(sSensor, oMQTT) Then

                        With oMQTT
                            .Payload = oData.Run_time.ToString
                            .LastDate = Now
                            .IsDirty = True
                        End With
                        SetDeviceValueString(oMQTT)
                    End If


                    'Start Time - "Last_started_at": "2014-10-06T13:00:13.354Z"

                    sSensor = sStartName & "Start Time"
                    oMQTT = New MqttReport
                    If MQTTReceiveDictionary.TryGetValue(sSensor, oMQTT) Then
                        Dim sDate As String = oData.Started_watering_station_at
                        ' The server's time text is parsed and converted to local time before "f"
                        ' formatting and the seconds-since-1970 value.
                        Dim uDate As DateTime = DateTime.Parse(sDate).ToLocalTime
                        With oMQTT
                            .Payload = uDate.ToString("f")
                            .LastDate = Now
                            .IsDirty = True
                        End With
                        SetDeviceValueString(oMQTT)
                        Dim usTime As Double
                        usTime = CType((uDate - New DateTime(1970, 1, 1, 0, 0, 0, 0)).TotalSeconds, Double)
                        hs.UpdateFeatureValueByRef(oMQTT.Ref, usTime)
                    End If


                    'End Time
                    sSensor = sStartName & "End Time"
                    oMQTT = New MqttReport
                    If MQTTReceiveDictionary.TryGetValue(sSensor, oMQTT) Then

                        With oMQTT
                            ' While the zone runs, End Time shows N/A with value 0.
                            ' SetWateringCompleteStatus sets it once the run ends.
                            .Payload = "N/A"
                            .LastDate = Now
                            .IsDirty = True
                        End With
                        SetDeviceValueString(oMQTT)
                        hs.UpdateFeatureValueByRef(oMQTT.Ref, 0)
                    End If

                    ' "program": "smart_program",
                    sSensor = sStartName & "Program"
                    oMQTT = New MqttReport
                    If MQTTReceiveDictionary.TryGetValue(sSensor, oMQTT) Then

                        With oMQTT
                            .Payload = oData.Program
                            .LastDate = Now
                            .IsDirty = True
                        End With
                        SetDeviceValueString(oMQTT)
                    End If

                Case "device_disconnected"

                    ' {
                    '"event": "device_disconnected",
                    '"timestamp": "2014-10-06T13:32:00.363Z",
                    '"device_id": "0000b45c00c9eac9"
                    '}
                    ' Set feature to False
                    Dim sSensor As String = sName & ":" & "Connected"   ' is_connected
                    Dim WasDisconnected As New MqttReport
                    If MQTTReceiveDictionary.TryGetValue(sSensor, WasDisconnected) Then
                        With WasDisconnected
                            ' "False" is the Connected list's key for value 0; device_connected
                            ' below writes "True" for value 1.
                            .Payload = "False"
                            .LastDate = Now
                            .IsDirty = True
                        End With
                        SetDeviceValueString(WasDisconnected)
                    End If
                Case "device_connected"

                    ' {
                    '"event": "device_connected",
                    '"timestamp": "2014-10-06T13:36:29.148Z",
                    '"device_id": "0000b45c00c9eac9"
                    '}
                    ' Set feature to True
                    Dim sSensor As String = sName & ":" & "Connected"   ' is_connected
                    Dim WasConnected As New MqttReport
                    If MQTTReceiveDictionary.TryGetValue(sSensor, WasConnected) Then
                        With WasConnected
                            .Payload = "True"
                            .LastDate = Now
                            .IsDirty = True
                        End With
                        SetDeviceValueString(WasConnected)
                    End If
                ' watering_complete and device_idle both mark every zone of this panel complete,
                ' not just the station named in the message.
                Case "watering_complete"

                    ' {
                    '"event": "watering_complete",
                    '"timestamp": "2014-10-06T13:30:52.388Z",
                    '"device_id": "0000b45c00c9eac9",
                    '"program": "R2--5",
                    '"current_station": 2
                    '}

                    SetWateringCompleteStatus(index)
                Case "change_mode"
                    'on/off/auto
                    Dim oOrbitEvent As OrbitEventChangeMode = hsCommon.ToClass(Of OrbitEventChangeMode)(sData, Nothing)
                    Dim sData0 As String = oOrbitEvent.mode
                    Dim sSensor As String = sName & ":" & "Run Mode"
                    Dim oMqttItem As New MqttReport
                    If MQTTReceiveDictionary.TryGetValue(sSensor, oMqttItem) Then
                        With oMqttItem
                            .Payload = sData0
                            .LastDate = Now
                            .IsDirty = True
                        End With
                        SetDeviceValueString(oMqttItem)
                    End If
                    ' reset all active zones
                    If oOrbitEvent.stations IsNot Nothing Then
                        ' Each station listed in the event gets a status of watering_started, its
                        ' run time in Manual and manual as its Program. Stations that are not
                        ' listed keep their values.
                        For Each item As OrbitStations In oOrbitEvent.stations
                            ' for each active station
                            Dim iCurrentZone As Integer = item.station
                            Dim nTime As Double = item.Run_time
                            Dim sZoneName As String = GetZoneName(index, iCurrentZone)
                            Dim sStartName As String = "Orbit/" & sId & "/" & sZoneName & ":Zone" & iCurrentZone.ToString & ":"
                            sSensor = sStartName & "Zone Status"
                            oMqttItem = New MqttReport
                            If MQTTReceiveDictionary.TryGetValue(sSensor, oMqttItem) Then
                                With oMqttItem
                                    ' Manual and Program are updated only when this zone's Zone
                                    ' Status feature exists, because they are nested inside that
                                    ' If.
                                    .Payload = "watering_started"
                                    .LastDate = Now
                                    .IsDirty = True
                                End With
                                SetDeviceValueString(oMqttItem)

                                sSensor = sStartName & "Manual"
                                oMqttItem = New MqttReport
                                Console.WriteLine("Orbit change_mode " & sSensor)
                                If MQTTReceiveDictionary.TryGetValue(sSensor, oMqttItem) Then
                                    With oMqttItem
                                        .Payload = nTime.ToString
                                        .LastDate = Now
                                        .IsDirty = True
                                    End With
                                    SetDeviceValueString(oMqttItem)
                                End If

                                sSensor = sStartName & "Program"
                                oMqttItem = New MqttReport
                                Console.WriteLine("Orbit change_mode " & sSensor)
                                If MQTTReceiveDictionary.TryGetValue(sSensor, oMqttItem) Then
                                    With oMqttItem
                                        .Payload = "manual"
                                        .LastDate = Now
                                        .IsDirty = True
                                    End With
                                    SetDeviceValueString(oMqttItem)
                                End If
                            End If
                        Next
                    End If

                Case "rain_delay"
                    hsWritelog("zalreVex Debug", "OrbitEvent-rain_delay " & sData)
                    ' { "event": "rain_delay",
                    '"timestamp": "2014-10-16T16:58:25.383Z",
                    '"device_id": "0000b45c00c9eac9",
                    '"delay": 48 }
                    Dim sValue0 As String = hsCommon.GetJSONItem("delay", sData)
                    Dim sSensor As String = sName & ":" & "Rain Delay"
                    Dim oMqttItem As New MqttReport

                    If MQTTReceiveDictionary.TryGetValue(sSensor, oMqttItem) Then
                        With oMqttItem
                            .Payload = sValue0
                            .LastDate = Now
                            .IsDirty = True
                        End With
                        SetDeviceValueString(oMqttItem)
                    End If

                Case "low_battery"
                    '          {
                    '"event": "low_battery",
                    '"timestamp": "2014-10-06T13:32:00.360Z",
                    '"device_id": "0000b45c00c9eac9"
                    '}
                    Dim sSensor As String = sName & ":" & "Battery"
                    Dim oMqttItem As New MqttReport
                    If MQTTReceiveDictionary.TryGetValue(sSensor, oMqttItem) Then
                        With oMqttItem
                            ' "low" matches value 1 of the Battery list, and "ok" in the next case
                            ' matches value 0.
                            .Payload = "low"
                            .LastDate = Now
                            .IsDirty = True
                        End With
                        SetDeviceValueString(oMqttItem)
                    End If
                Case "clear_low_battery"
                    '           {
                    '"event": "clear_low_battery",
                    '"timestamp": "2014-10-06T14:51:58.645Z",
                    '"device_id": "0000b45c00c9eac9"
                    '}
                    Dim sSensor As String = sName & ":" & "Battery"

                    Dim oMqttItem As New MqttReport
                    If MQTTReceiveDictionary.TryGetValue(sSensor, oMqttItem) Then
                        With oMqttItem
                            .Payload = "ok"
                            .LastDate = Now
                            .IsDirty = True
                        End With
                        SetDeviceValueString(oMqttItem)
                    End If

                Case "flow_sensor_state_changed"
                    'This event allows monitoring the flow sensor activity in real time.
                    'This event provides similar info as "device_idle" event,
                    'but it allows monitoring this info in real time, as valve activation states are changed.

                    hsWritelog("zalreVex Debug", "OrbitEvent-flow_sensor_state_changed " & sData)

                Case "set_manual_preset_time"
                    hsWritelog("zalreVex Debug", "OrbitEvent-set_manual_preset_time " & sData)
                Case "set_manual_preset_runtime"
                    hsWritelog("zalreVex Debug", "OrbitEvent-set_manual_preset_runtime " & sData)

                ' An idle panel has no running zone, so every zone is set back to
                ' watering_complete.
                Case "device_idle"
                    ' Panel became available for program
                    ' Set all zones to watering_complete.
                    SetWateringCompleteStatus(index)

                Case "program_changed"
                    'Do not create devices here. They are created each Hour

                Case Else
                    hsWritelog("zalreVex Debug", "OrbitEvent- Unrecognized " & sData)
            End Select
        Catch ex As Exception

            hsWritelogEx("zalreVex Debug", "Orbit ParseEvent " & sData, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the zone name for a station as the feature keys hold it ("/" and ":" made "-"),
    ''' or "" when no zone has that station. A "" name
    ''' builds a key that does not exist, so the caller's update is skipped.
    ''' </summary>
    Private Function GetZoneName(iPanelIndex As Integer, iStation As Integer) As String
        Dim index = 0
        Dim sName As String = ""
        Dim oDevice As OrbitDevice = oOrbitDevices(iPanelIndex)

        For Each zone As OrbitZone In oDevice.Zones
            If zone.Station = iStation Then
                sName = zone.Name.Replace("/", "-").Replace(":", "-")
                Exit For
            End If
            index += 1
        Next
        Return sName
    End Function
    ''' <summary>
    ''' Walks stations 1 through the zone count of the panel's device. Zones already at
    ''' watering_complete are skipped entirely, so End Time keeps the moment of the first transition
    ''' and is not moved by repeated idle events.
    ''' </summary>
    Private Sub SetWateringCompleteStatus(ByVal iPanelIndex As Integer)

        ' Walks stations 1 to Zones.Length. A zone whose station lies outside that range is never
        ' reached, and a station without a zone makes GetZoneName return "", so its key does not
        ' match.
        Dim x As Integer = oOrbitDevices(iPanelIndex).Zones.Length
        For iStation As Integer = 1 To x
            Dim sZoneName As String = GetZoneName(iPanelIndex, iStation)
            Dim sStartName As String = "Orbit/" & iPanelIndex.ToString & "/" & sZoneName & ":Zone" & iStation.ToString & ":"
            Dim sSensor As String = sStartName & "Zone Status"
            Dim WateringStatus As New MqttReport
            If MQTTReceiveDictionary.TryGetValue(sSensor, WateringStatus) Then ' dont write same value again
                With WateringStatus
                    ' Continue For also skips End Time and Manual for zones that are already
                    ' complete.
                    If .Payload = "watering_complete" Then Continue For
                    .Payload = "watering_complete"
                    .LastDate = Now
                    .IsDirty = True
                End With
                SetDeviceValueString(WateringStatus)


                sSensor = sStartName & "End Time"
                Dim oMQTT As New MqttReport
                If MQTTReceiveDictionary.TryGetValue(sSensor, oMQTT) Then

                    With oMQTT
                        ' Local time now, shown with "f" and sent as seconds since 1970, the same
                        ' form as Start Time.
                        Dim dtEnd As DateTime = Now
                        .Payload = dtEnd.ToString("f")
                        .LastDate = Now
                        .IsDirty = True
                        SetDeviceValueString(oMQTT)
                        Dim usTime As Double
                        usTime = CType((dtEnd - New DateTime(1970, 1, 1, 0, 0, 0, 0)).TotalSeconds, Double)
                        hs.UpdateFeatureValueByRef(.Ref, usTime)
                    End With
                End If

                sSensor = sStartName & "Manual"
                oMQTT = New MqttReport
                If MQTTReceiveDictionary.TryGetValue(sSensor, oMQTT) Then

                    With oMQTT
                        ' Run minutes go back to 0 once the zone stops.
                        .Payload = "0"
                        .LastDate = Now
                        .IsDirty = True
                    End With
                    SetDeviceValueString(oMQTT)
                End If
            End If
        Next

    End Sub


    ''' <summary>
    ''' Enables or disables one program by name. It re-reads the programs, which rebuilds the
    ''' features, then copies the matching program into the update wrapper, sets Enabled, strips
    ''' null members and PUTs it to the program's id. On success the reply replaces the cached
    ''' program and the features are rebuilt again. A failed request returns its "~" text, and an
    ''' unknown name returns a message without any request.
    ''' </summary>
    Public Function SendPanelProgram(ByVal iPanelIndex As Integer, ByVal programName As String, ByVal nControlValue As Double) As String
        ' "sprinkler_timer_program" - /v1/sprinkler_timer_programs
        Refresh_Timer_Programs()

        For Each oProgram As OrbitTimeline In oOrbitPrograms
            If oProgram.Name = programName Then
                ' The cached program is serialized and read back inside
                ' {"sprinkler_timer_program": ...}, which is how it gets into the update class.
                Dim oOProgramO As OrbitTimelineUpdate = hsCommon.ToClass(Of OrbitTimelineUpdate)("{""sprinkler_timer_program"":" & JsonConvert.SerializeObject(oProgram) & "}", Nothing)
                ' Disable program within Program
                oOProgramO.Sprinkler_timer_program.Enabled = nControlValue > 0
                Dim body As String = JsonConvert.SerializeObject(oOProgramO)
                ' RemoveNull drops every "name":null member, so the PUT carries only the fields
                ' that have values.
                body = RemoveNull(body)
                ' PUT to /v1/sprinkler_timer_programs/ + Program.id
                Dim sReply As String = DoHttpRequest("PUT", TIMER_PROGRAMS_PATH & "/" & oOProgramO.Sprinkler_timer_program.Id, body)
                If sReply.StartsWith("~") Then
                    hsWritelog("zalreVex Debug", "SendPanelProgram Error Response " & sReply)
                Else
                    Dim oRProgramO As OrbitTimeline = hsCommon.ToClass(Of OrbitTimeline)(sReply, Nothing)
                    Dim i As Integer = 0
                    For Each oProgram1 As OrbitTimeline In oOrbitPrograms
                        If oProgram1.Name = programName Then
                            ' Replacing the element by position keeps the array order, and with it
                            ' the program's value in every zone's Program list.
                            oOrbitPrograms(i) = oRProgramO
                            CreateHSDevices()
                            Exit For
                        End If
                        i += 1
                    Next
                End If
                Return sReply
            End If
        Next
        hsWritelog("zalreVex Debug", "Orbit SendPanelProgram cannot find program " & programName)
        Return "Orbit SendPanelProgram cannot find program " & programName
    End Function

    ''' <summary>
    ''' Sends the landscape JSON wrapped as {"landscape_description": ...} and returns the reply
    ''' unchanged, which is "~" text on failure.
    ''' </summary>
    Public Function SendPanelLandscape(ByVal iPanelIndex As Integer, ByVal sLandscapeID As String, ByVal sLandscape As String) As String
        ' PUT /v1/landscape_descriptions/<id> with body {"landscape_description": ...}


        Return DoHttpRequest("PUT", LANDSCAPE_DESCRIPTIONS_PATH & sLandscapeID, "{""landscape_description"":" & sLandscape & "}")
    End Function

    ''' <summary>
    ''' PUTs {"minutes": n} for the given zone number and returns the reply.
    ''' </summary>
    Public Function SendPanelManualZone(ByVal iPanelIndex As Integer, ByVal iZone As Integer, ByVal iMinutes As Integer) As String
        ' start zone watering for x Minutes
        'PUT
        ' /v1/watering/zone/1/
        ' Body - "{minutes:40:"
        ' Reply - {"station":1,"seconds":2400,"action":"ws_event","event":"manual"}

        Return DoHttpRequest("PUT", ZONE_MANUAL_PATH & "/" & iZone.ToString, "{""minutes"":" & iMinutes.ToString & "}")
    End Function

    ''' <summary>
    ''' Re-reads devices, flips Smart_watering_enabled on one zone of the panel's device copy,
    ''' strips nulls and PUTs the whole device. The server's reply then replaces the cached device
    ''' at iPanelIndex.
    ''' </summary>
    Public Function SendPanelZoneSmartWatering(ByVal iPanelIndex As Integer, ByVal iZone As Integer, ByVal bSmart As Boolean) As String
        ' "sprinkler_timer_program" - /v1/sprinkler_devices
        Refresh_Devices()
        ' The cached device, refreshed just above, is serialized and read back inside {"device":
        ' ...} to produce the update class.
        Dim oDeviceUpdateO As OrbitDevicesUpdate = hsCommon.ToClass(Of OrbitDevicesUpdate)("{""device"":" & JsonConvert.SerializeObject(oOrbitDevices(iPanelIndex)) & "}", Nothing)

        ' Station n is taken to be Zones(n-1), so zone 3 edits Zones(2).
        oDeviceUpdateO.Device.Zones(iZone - 1).Smart_watering_enabled = bSmart

        Dim body As String = JsonConvert.SerializeObject(oDeviceUpdateO)
        body = RemoveNull(body)

        hsWritelog("zalreVex Debug", "Orbit SendPanelZoneSmartWatering Request " & body)


        Dim sReply As String = DoHttpRequest("PUT", DEVICES_PATH & "/" & oDeviceUpdateO.Device.Id, body)
        hsWritelog("zalreVex Debug", "Orbit SendPanelZoneSmartWatering Response " & sReply)
        If Not sReply.StartsWith("~") Then
            Dim oDevice As OrbitDevice = hsCommon.ToClass(Of OrbitDevice)(sReply, Nothing)
            ' The reply replaces the cached device at the same index before the features are
            ' rebuilt.
            oOrbitDevices(iPanelIndex) = oDevice
            CreateHSDevices()
        End If

        Return sReply
    End Function

    ''' <summary>
    ''' Starts one zone for run_time minutes over the socket only: it sends a change_mode event with
    ''' mode manual and a one-station list.
    ''' </summary>
    Private Sub SendManualZone(ByVal iPanelIndex As Integer, ByVal device_id As String, ByVal sZone As String, ByVal run_time As Integer)

        Dim timeStamp As String
        Dim payload As String
        Dim ts As DateTime
        ts = Now
        ts = ts.ToUniversalTime
        ' UTC with milliseconds and a literal Z. SendSetMode and SendRainDelay use the same form.
        timeStamp = ts.ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'")
        payload = "{""event"":""change_mode"",""device_id"":""" & device_id & """,""timestamp"":""" & timeStamp & """,""mode"":""manual"",""stations"":[{""station"":" & sZone & ",""run_time"":" & run_time.ToString & "}]}"

        SendWsText(payload)
    End Sub
    Private Sub SendPanelSetMode(ByVal iPanelIndex As Integer, ByVal mode As String, ByVal device_id As String)
    End Sub

    ''' <summary>
    ''' Sends a change_mode event with the given mode for device_id over the socket.
    ''' SendOrbitCommand passes only off or auto.
    ''' </summary>
    Private Sub SendSetMode(ByVal iPanelIndex As Integer, ByVal mode As String, ByVal device_id As String)
        ' {"event":"change_mode","mode":"auto/manual/off","device_id":"0000b45c00c9eac9","timestamp":"2012-04-23T18:25:43.511Z"}

        Dim timeStamp As String
        Dim payload As String
        Dim ts As DateTime

        ts = Now
        ts = ts.ToUniversalTime
        timeStamp = ts.ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'")
        payload = "{""event"":""change_mode"",""mode"":""" & mode & """,""device_id"":""" & device_id & """,""timestamp"":""" & timeStamp & """}"

        SendWsText(payload)
    End Sub

    ''' <summary>
    ''' Sends the delay in whole hours as a rain_delay socket event for the device.
    ''' </summary>
    Private Sub SendRainDelay(ByVal iPanelIndex As Integer, ByVal device_id As String, ByVal hours As Integer)
        Dim timeStamp As String
        Dim payload As String
        Dim ts As DateTime
        ts = Now
        ts = ts.ToUniversalTime
        timeStamp = ts.ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'")
        payload = "{""event"":""rain_delay"",""device_id"":""" & device_id & """,""delay"":" & hours.ToString & ",""timestamp"":""" & timeStamp & """}"
        SendWsText(payload)

    End Sub

    ''' <summary>
    ''' REST form of the rain delay: a PUT to RAIN_DELAY_PATH with the hours sent as a quoted
    ''' string.
    ''' </summary>
    Private Function SendPanelRainDelay(ByVal iPanelIndex As Integer, ByVal iHours As Integer) As String


        Return DoHttpRequest("PUT", RAIN_DELAY_PATH, "{""delay"":""" & iHours.ToString & """}")
    End Function

    ''' <summary>
    ''' Copies the JSON text while dropping each "name":null member. For each ":null" it looks back
    ''' to the quote that opens the name, includes a preceding comma, copies everything before that
    ''' point and resumes after ":null". For example, {"a":1,"b":null,"c":2} copies {"a":1, skips
    ''' ,"b":null, then appends ,"c":2} to give {"a":1,"c":2}.
    ''' </summary>
    Private Function RemoveNull(ByVal sData As String) As String
        ' need to remove null attributes else will lose data values outside content of application
        ' apps will send fixed json with all attributes - we dont want to overwite data attributes we dont know about
        Dim [iF] As Integer = 1
        Dim sb As StringBuilder = New StringBuilder

        While [iF] > 0 ' {"persisted":false,"deleted":null,"watering_program":null,"stations":[{"station":3,"run_time":10},{"station":18,"run_time":12}]}
            ' count occurance of :null
            Dim iP As Integer = InStr([iF], sData, ":null") ' points to ":null"
            If iP > 0 Then
                ' find name of element - "deleted"
                Dim iF2 As Integer = InStrRev(sData, """", iP - 2)
                ' The search from iP-2 starts just before the name's closing quote, so iF2 lands
                ' on its opening quote (1-based). Substring(iF2-2,1) is the character before that
                ' quote; when it is a comma, the cut moves back one to drop the comma too. The iF2
                ' > iF test keeps the cut inside text not yet copied.
                If iF2 > [iF] AndAlso sData.Substring(iF2 - 2, 1) = "," Then iF2 -= 1
                sb.Append(sData.Substring([iF] - 1, iF2 - [iF]))
                ' Copying resumes after the five characters of ":null". For {"b":null,"c":2} only
                ' "{" has been copied, so the comma after null is skipped next and the result is
                ' {"c":2}.
                [iF] = iP + 5
                ' A dropped first member has no comma before it, so the one after it goes instead.
                If sb.ToString.EndsWith("{") AndAlso sData.Length > iP + 4 AndAlso sData.Substring(iP + 4, 1) = "," Then [iF] += 1
            Else
                ' No nulls remain, so the rest is copied and iF = 0 ends the loop.
                sb.Append(sData.Substring([iF] - 1))
                [iF] = 0 ' end while
            End If
        End While


        Return sb.ToString
    End Function
    ' Get status values from Orbit once an hour
    Private Sub panelTimer_Elapsed(Sender As Object, e As ElapsedEventArgs) Handles panelTimer.Elapsed
        ' System.Timers.Timer raises Elapsed on a thread-pool thread when no SynchronizingObject
        ' is set, so this reload runs on that thread.
        GetState() ' Get settings once an hour
    End Sub
    Private Sub pingTimer_Elapsed(Sender As Object, e As ElapsedEventArgs) Handles pingTimer.Elapsed
        ' Each tick either pings the socket or reconnects it, as sendPing decides.
        sendPing()
    End Sub
    ''' <summary>
    ''' Reopens the event socket when the session token is non-empty and the socket is not
    ''' connected.
    ''' </summary>
    Private Sub Refresh()
        If ValidateSession() Then
            ' Session is active
            If state.webSocketConnected = False Then
                connectEventSocket()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sends an OPTIONS request for path and returns the body, or "~" plus the error messages on
    ''' failure, like DoHttpRequest.
    ''' </summary>
    Private Function PreFlight(ByVal path As String) As String

        Dim HttpStatus As String = ""
        Dim response As String = ""
        Dim body As String = ""

        Dim Method As String = "OPTIONS"
        Dim path0 = API_HOST & path

        Dim PreflightHeadersX As List(Of String) = New List(Of String)

        ' Preflight Header for Data request
        If state.token IsNot Nothing AndAlso Not state.token = "" Then
            ' Only with a token held does the request declare a later PUT carrying the
            ' content-type and session-token headers, with the origin and fetch headers.
            PreflightHeadersX.Add("Origin:" & MY_API_HOST)
            PreflightHeadersX.Add("Access-Control-Request-Method:PUT")
            PreflightHeadersX.Add("Access-Control-Request-Headers:content-type,orbit-session-token")
            PreflightHeadersX.Add("Accept-Encoding:gzip,deflalte,br")
            PreflightHeadersX.Add("Sec-Fetch-Mode:cors")
            PreflightHeadersX.Add("Sec-Fetch-Site:same-site")
        End If

        ' ServicePointManager settings are process-wide, so TLS 1.2 and the Expect100Continue
        ' setting apply to every later request.
        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        ' Ignore .NET rules for including "Expects" header in HTTP messages.
        ServicePointManager.Expect100Continue = False

        Dim request As HttpWebRequest = WebRequest.Create(path0)

        request.Method = Method 'Preflight
        request.Timeout = 10000
        request.Referer = MY_API_HOST
        request.Accept = "application/json, text/plain, */*"
        request.UserAgent = "Mozilla/5.0 (X11; Linux x86_64) AppleWebKit/537.36 (KHTML, Like Gecko) Chrome/72.0.3626.81 Safari/537.36"

        For Each header As String In PreflightHeadersX
            request.Headers.Add(header)

        Next
        ' Host is set explicitly to the authority of API_HOST.
        request.Host = New Uri(API_HOST).Authority

        Dim sHSException As String = ""
        Dim sReadResponse As String = ""
        Dim oResponse As HttpWebResponse = Nothing

        Try
            oResponse = request.GetResponse
            Using reader As New StreamReader(oResponse.GetResponseStream)
                sReadResponse = reader.ReadToEnd
            End Using
            response = sReadResponse

        Catch ex As Exception

            sHSException = ex.Message
            If ex.InnerException IsNot Nothing Then
                sHSException &= " " & ex.InnerException.Message
            End If
            response = "~" & sHSException
            hsWritelogEx("zalreVex Debug", "Orbit Preflight", ex)

        Finally
            If oResponse IsNot Nothing Then
                oResponse.Close()
                oResponse.Dispose()
            End If
        End Try

        Return response
    End Function
    ' ## don't log user names and passwords in plain text
    Private Function DoHttpRequest(ByVal method As String, ByVal path As String, ByVal Optional body As String = Nothing) As String

        ' DoHttpRequest performs one REST call against API_HOST and returns the body text, or "~"
        ' followed by the exception messages when the response fails. With a token held it adds
        ' the session header and browser-style headers. POST and PUT with a body send it as UTF-8
        ' JSON. A successful response also stamps every Monitor entry with Now.
        Dim HttpStatus As String = ""
        Dim response As String = ""
        If body IsNot Nothing Then

            If body.Contains("password") Then
                hsWritelog("zalreVex Debug", "Orbit DoHttpRequest /v1/session {""session"":  {""email"":...")
            Else
                hsWritelog("zalreVex Debug", "Orbit DoHttpRequest " & path & " " & body)
                Console.WriteLine("Orbit DoHttpRequest " & path & " " & body)
            End If

        Else
            hsWritelog("zalreVex Debug", "Orbit DoHttpRequest " & path & " No Body")
            Console.WriteLine("Orbit DoHttpRequest " & path & " No Body")
        End If

        Dim PreflightHeadersX As List(Of String) = New List(Of String)

        ' login runs before any token exists, so the session POST is sent without these headers.
        If state.token IsNot Nothing AndAlso Not state.token = "" Then
            PreflightHeadersX.Add("Orbit-Session-Token:" & state.token)
            PreflightHeadersX.Add("Origin:https://my.api.orbitbhyve.com")
            PreflightHeadersX.Add("Accept-Encoding:gzip,deflate")
            PreflightHeadersX.Add("Sec-Fetch-Mode:cors")
            PreflightHeadersX.Add("Sec-Fetch-Site:same-site")
        End If

        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        ' Ignore .NET rules for including "Expects" header in HTTP messages.
        ServicePointManager.Expect100Continue = False

        ' path already contains any query string, such as "?t=" with Unix seconds.
        Dim request As HttpWebRequest = WebRequest.Create(API_HOST & path)

        request.Method = method
        request.Timeout = 10000
        request.Referer = MY_API_HOST
        request.Accept = "application/json, text/plain, */*"
        request.UserAgent = "Mozilla/5.0 (X11; Linux x86_64) AppleWebKit/537.36 (KHTML, Like Gecko) Chrome/72.0.3626.81 Safari/537.36"
        ' The session headers accept gzip and deflate, so a reply in either is unpacked before it is read.
        request.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate

        For Each header As String In PreflightHeadersX
            ' Each entry is "Name:value", which Headers.Add(String) splits at the first colon.
            request.Headers.Add(header)

        Next
        request.Host = New Uri(API_HOST).Authority

        Dim sHSException As String = ""
        Dim sReadResponse As String = ""
        Dim oResponse As HttpWebResponse = Nothing

        ' GET requests, and calls whose body is Nothing, send no content.
        If (method = "POST" OrElse method = "PUT") AndAlso body IsNot Nothing Then

            request.ContentType = "application/json; charset=utf-8;"
            Dim bytes = System.Text.Encoding.UTF8.GetBytes(body)

            ' The length counts UTF-8 bytes rather than characters, so a body containing one "é"
            ' is one byte longer than its character count.
            request.ContentLength = bytes.Length
            Dim rs As System.IO.Stream = Nothing
            Try
                rs = request.GetRequestStream()
                rs.Write(bytes, 0, bytes.Length)

            Catch ex As Exception
                sHSException = ex.Message
                hsWritelogEx("zalreVex Debug", "Orbit POST Error", ex)
            Finally
                If rs IsNot Nothing Then
                    rs.Close()
                End If
            End Try
        End If
        ' If writing the body threw, the response is not read.
        If sHSException = "" Then
            Try
                ' GetResponse throws for HTTP error status codes as well as network failures, so a
                ' 4xx or 5xx reply also comes back as "~" text.
                oResponse = request.GetResponse
                Using reader As New StreamReader(oResponse.GetResponseStream)
                    sReadResponse = reader.ReadToEnd
                End Using

                Dim arrRefs() As Integer
                ' Any successful REST reply counts as hearing from the service for the Monitor
                ' check, the same as a socket message in ParseEvent.
                ReDim arrRefs(gOrbitLastReceivedDictionary.Count - 1)
                gOrbitLastReceivedDictionary.Keys.CopyTo(arrRefs, 0)
                Dim iRef As Integer
                For Each iRef In arrRefs
                    gOrbitLastReceivedDictionary.Item(iRef) = Now
                Next
                response = sReadResponse
            Catch ex As Exception

                sHSException = ex.Message
                If ex.InnerException IsNot Nothing Then
                    sHSException &= " " & ex.InnerException.Message
                End If
                ' The "~" prefix is the failure signal that every caller tests with StartsWith.
                response = "~" & sHSException
                hsWritelogEx("zalreVex Debug", "Orbit REST", ex)

            Finally
                If oResponse IsNot Nothing Then
                    oResponse.Close()
                    oResponse.Dispose()
                End If
            End Try

        End If

        ' Replies that carry the session token are logged as a fixed line instead of their text.
        If response.Contains("orbit_session_token") Then
            hsWritelog("zalreVex Debug", "Orbit DoHttpResponse session established")
        Else
            hsWritelog("zalreVex Debug", "Orbit DoHttpResponse " & response)
        End If

        Return response
    End Function

End Class
