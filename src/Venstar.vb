' Polls a configured list of thermostats over HTTP, mirrors their info, sensor and alert readings
' into HomeSeer features, and posts mode, fan, schedule, away and setpoint changes back to them. A
' timer and SendVenstarCommand both put items on one shared queue, and a single pool-thread
' worker, VenstarCommand, drains it: an empty-source item runs GetMobileStatus for every
' thermostat, and any other item is checked and posted to /control. GetMobileStatus fetches the
' query endpoints in order and hands each parsed reply to a Create...Features routine. That
' routine finds or builds an MqttReport per topic and, the first time a topic is seen, has
' UpdateVenstarFeature create, name and type the HomeSeer feature. Per-thermostat settings live in
' parallel arrays indexed by position in the IP list; the IP setter resizes them together, and the
' INI file stores the lists.
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

#Region "Venstar"
''' <summary>
''' Each thermostat is addressed by its index in gVenstarIP, called iHouse below, and every
''' per-thermostat array is read at that same index, so those arrays need one entry per configured
''' address.
''' </summary>
Public Class Venstar
    Private UDPReceiver As Object
    Private venstarIPList As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Work queue shared by the timer callback, SendVenstarCommand and the worker loop; every
    ''' access locks its SyncRoot, and its items are strVenstarCommand values.
    ''' </summary>
    Private oVenstarCollection As New Queue
    ''' <summary>
    ''' Auto-reset signal that producers set after each enqueue. The worker waits on it only after
    ''' draining the queue, and a Set that arrives while the worker is busy stays signalled, so the
    ''' next wait returns at once.
    ''' </summary>
    Private oVenstarQueueWaiting As New AutoResetEvent(False)
    Private bVenstarActive As Boolean = False
    ''' <summary>
    ''' Fires venstarPoll every gVenstarPollrate milliseconds; its Enabled flag is also the run
    ''' condition of the worker loop, so disabling it ends VenstarCommand.
    ''' </summary>
    Private venstarTimer As Timers.Timer
    Private venstarPollBusy As Boolean = False
    ''' <summary>
    ''' Host or address of each thermostat, used both in request URLs and inside feature topics such
    ''' as Venstar/&lt;host&gt;:Mode.
    ''' </summary>
    Private gVenstarIP() As String
    ''' <summary>
    ''' Model text per thermostat from the VenstarModel setting; padded entries hold Nothing, which
    ''' VB string comparison treats as equal to an empty string.
    ''' </summary>
    Private gVenstarInformation() As String
    ''' <summary>
    ''' Minimum gap between the cool and heat setpoints, taken from each info reply and checked
    ''' before a setpoint command is posted.
    ''' </summary>
    Private gSetpointDelta() As Integer
    ''' <summary>
    ''' Thermostat name from its info reply, applied to each new feature and to the parent device.
    ''' </summary>
    Private gName() As String
    Private gVenstarPollrate As Integer
    ''' <summary>
    ''' Degree suffix shown after temperatures, Chr(176) plus C or F, set by
    ''' CreateVenstarInfoFeatures and read by the sensor transform check and the unit logic.
    ''' </summary>
    Private gTempSuffix() As String
    ''' <summary>
    ''' Queue item: Source is the topic of the feature being controlled and Value the requested
    ''' value; an empty Source is the signal to poll.
    ''' </summary>
    Private Structure strVenstarCommand
        Dim Source As String
        Dim Value As Double
    End Structure
    ''' <summary>
    ''' Prefix joined to each icon file name when status graphics are added.
    ''' </summary>
    Private Const sGraphicPath = "/images/HomeSeer/status/"
    ''' <summary>
    ''' Latest parsed info reply, overwritten for each thermostat in turn and by each refresh after
    ''' a command; the sensor and alert objects below are reused the same way.
    ''' </summary>
    Private oVenstarInfo As VenstarInfo
    Private oVenstarSensors As VenstarSensors
    Private oVenstarRuntimes As VenstarRuntimes
    Private oVenstarAlerts As VenstarAlerts

    ''' <summary>
    ''' Loads the poll rate, thermostat list and model list from the INI file, then starts polling
    ''' if a positive rate and a non-empty address exist. The IP setter runs here, so the arrays it
    ''' sizes exist before the timer is wired up.
    ''' </summary>
    Public Sub New()
        Dim sTemp As String = hs.GetINISetting("General", "VenstarPollRate", "", MQTT_INI_FILE)
        ' A missing or non-numeric rate becomes 0, which keeps ActivateVenstar from starting the
        ' timer.
        If IsNumeric(sTemp) Then
            gVenstarPollrate = CInt(sTemp)
        Else
            gVenstarPollrate = 0
        End If
        sTemp = hs.GetINISetting("General", "VenstarIP", "", MQTT_INI_FILE)
        If sTemp <> "" Then
            ' Semicolons and commas both separate entries, so a;b and a,b both give two
            ' thermostats. Assigning through the property also writes the joined list back to the
            ' INI file.
            IP = sTemp.Replace(";", ",").Split(",")
            ' Every suffix stays empty until the first info reply sets the scale for that
            ' thermostat.
            ReDim Preserve gTempSuffix(0 To IP.Length - 1) ' zero based
            For i As Integer = 0 To gTempSuffix.Length - 1
                gTempSuffix(i) = ""
            Next
        Else
            IP = Nothing
        End If

        sTemp = hs.GetINISetting("General", "VenstarModel", "", MQTT_INI_FILE)
        If sTemp <> "" Then
            gVenstarInformation = sTemp.Split(",")
        Else
            gVenstarInformation = Nothing
        End If
        If IP IsNot Nothing Then
            ' Pads or trims the model list to one entry per thermostat, so lookups by iHouse stay
            ' in range even when fewer models than addresses are configured.
            ReDim Preserve gVenstarInformation(0 To IP.Length - 1) ' zero based
        End If

        venstarTimer = New Timers.Timer
        ' Elapsed events run on a pool thread; the handler only enqueues, so the HTTP work stays
        ' on the single worker.
        AddHandler venstarTimer.Elapsed, AddressOf venstarPoll
        ActivateVenstar()
    End Sub
    ''' <summary>
    ''' Reading returns the live array. Assigning Nothing clears the list and stores a pair of quote
    ''' characters as the INI value.
    ''' </summary>
    Public Property IP As String()
        Get
            Return gVenstarIP
        End Get
        Set(ByVal sValue As String())
            If sValue Is Nothing Then
                gVenstarIP = Nothing
                hs.SaveINISetting("General", "VenstarIP", """""", MQTT_INI_FILE)
            Else
                ' gVenstarIP is rebuilt fresh while the name, delta and suffix arrays keep
                ' existing entries by position, so cached values stay with an index rather than
                ' with an address.
                ReDim gVenstarIP(0 To sValue.Length - 1)
                ReDim Preserve gName(0 To sValue.Length - 1)
                ReDim Preserve gSetpointDelta(0 To sValue.Length - 1)
                ReDim Preserve gTempSuffix(0 To sValue.Length - 1)

                For i As Integer = 0 To sValue.Length - 1
                    gVenstarIP(i) = sValue(i)
                Next
                hs.SaveINISetting("General", "VenstarIP", Join(gVenstarIP, ","), MQTT_INI_FILE)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Replaces the model list exactly as given, without resizing it to the IP list, and saves it
    ''' comma-joined.
    ''' </summary>
    Public Property Info As String()
        Get
            Return gVenstarInformation
        End Get
        Set(ByVal sValue As String())
            If sValue Is Nothing Then
                gVenstarInformation = Nothing
                hs.SaveINISetting("General", "VenstarModel", """""", MQTT_INI_FILE)
            Else
                gVenstarInformation = sValue
                hs.SaveINISetting("General", "VenstarModel", Join(gVenstarInformation, ","), MQTT_INI_FILE)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The value is in milliseconds and becomes the timer interval when polling starts. Setting it
    ''' calls ActivateVenstar, which does nothing while the timer already runs; a rate of 0 is
    ''' picked up by venstarPoll, which disables the timer at its next tick.
    ''' </summary>
    Public Property PollRateMS As Integer
        Get
            Return gVenstarPollrate
        End Get
        Set(ByVal nValue As Integer)
            gVenstarPollrate = nValue
            ActivateVenstar()
        End Set
    End Property

    ''' <summary>
    ''' Starts the timer and a worker only when there is a list, a positive rate, at least one
    ''' non-empty entry, and the timer is not yet enabled, so a call while polling runs does
    ''' nothing. The loop exits after the first start, so one worker serves all thermostats.
    ''' </summary>
    Public Sub ActivateVenstar()
        If gVenstarIP IsNot Nothing Then
            If gVenstarPollrate > 0 Then
                For Each sIP As String In gVenstarIP
                    If sIP <> "" Then
                        If Not venstarTimer.Enabled Then
                            StartVenstarThread()
                            Exit For
                        End If
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' The timer is enabled before the worker is queued because VenstarCommand leaves its loop at
    ''' once while the timer is disabled.
    ''' </summary>
    Public Sub StartVenstarThread()
        venstarTimer.Interval = gVenstarPollrate
        venstarTimer.AutoReset = True
        venstarTimer.Enabled = gVenstarPollrate > 0
        ThreadPool.QueueUserWorkItem(AddressOf VenstarCommand)
    End Sub

    ''' <summary>
    ''' Timer callback. Enabled is re-evaluated on each tick, so shutdown or a rate of 0 stops
    ''' further ticks and, through the worker's loop condition, ends the worker. An empty-source
    ''' item is then queued and the worker woken, which treats it as a request to poll every
    ''' thermostat.
    ''' </summary>
    Private Sub venstarPoll()
        venstarTimer.Enabled = Not gShutdown And gVenstarPollrate > 0
        Dim objCommand As New strVenstarCommand
        objCommand.Source = ""
        objCommand.Value = 0
        SyncLock oVenstarCollection.SyncRoot
            oVenstarCollection.Enqueue(objCommand)
            oVenstarQueueWaiting.Set()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Refreshes one thermostat by fetching info, sensors, runtimes and alerts in that order. Info
    ''' comes first because CreateVenstarInfoFeatures sets gTempSuffix, which the sensor step reads
    ''' when it decides on a Fahrenheit transform. An index past the list returns without any
    ''' request.
    ''' </summary>
    Private Sub GetMobileStatus(ByVal iHouse As Integer)
        If iHouse > (gVenstarIP.Length - 1) Then Exit Sub
        Dim oResponse As HttpWebResponse = Nothing
        Dim oStream As Stream = Nothing
        Dim response As String = ""
        Dim sResponse As String = ""
        Dim sIP As String = gVenstarIP(iHouse)
        Dim sEndpoints() As String = {"info", "sensors", "runtimes", "alerts"}
        Dim xx As Boolean = False
        For Each sEP In sEndpoints
            Dim oRequest = venstarRequest(sIP, "/query/" + sEP)
            response = SubmitGet(oRequest)
            ' SubmitGet marks failures by putting a tilde in its text, so any reply containing a
            ' tilde is skipped, as is an empty one.
            xx = response.Contains("~")
            If response <> "" Then
                If Not xx Then
                    Select Case sEP
                        Case "info"
                            oVenstarInfo = ToClass(Of VenstarInfo)(response, Nothing)
                            CreateVenstarInfoFeatures(iHouse, oVenstarInfo)
                        Case "sensors"
                            oVenstarSensors = ToClass(Of VenstarSensors)(response, Nothing)
                            CreateVenstarSensorsFeatures(iHouse, oVenstarSensors)
                        Case "runtimes"
                            ' Runtimes are not turned into features; the raw reply goes to
                            ' SendMQTTInternal under Venstar/<host>/Runtimes.
                            SendMQTTInternal("Venstar/" + gVenstarIP(iHouse) + "/" + "Runtimes", response)
                        Case "alerts"
                            oVenstarAlerts = ToClass(Of VenstarAlerts)(response, Nothing)
                            CreateVenstarAlertsFeatures(iHouse, oVenstarAlerts)
                    End Select
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Makes one two-state feature per alert name, with topic
    ''' Venstar/&lt;host&gt;:Alert-&lt;name&gt;, and updates its payload on each poll. Setup runs
    ''' only when the topic is not yet in MQTTReceiveDictionary.
    ''' </summary>
    Private Sub CreateVenstarAlertsFeatures(ByVal iHouse As Integer, ByVal oItems As VenstarAlerts)
        Dim sName As String = gVenstarIP(iHouse)
        Dim sParentTopic As String = sName
        Dim sPayload As String = ""
        Dim sFeatureTopic As String = ""
        Dim lVsp As New List(Of VGPItem)
        For Each oItem As VenstarAlert In oItems.Alerts
            Dim sCode As String = oItem.Name
            sFeatureTopic = "Venstar/" & sParentTopic & ":Alert-" & sCode
            sPayload = CType(oItem.Active, String)
            Dim oMQTT As New MqttReport

            If Not MQTTReceiveDictionary.TryGetValue(sFeatureTopic, oMQTT) Then
                oMQTT = New MqttReport
                oMQTT.Init()
                lVsp.Clear()
                ' MQTT keys false and true map to HomeSeer values 0 and 1, labelled Inactive and
                ' Active.
                Dim gArray() As String = {"false", "true"}
                Dim hvArray() As String = {"Inactive", "Active"}
                For i As Integer = 0 To gArray.Length - 1 ' zero based.
                    Dim oVsp As New VGPItem
                    oVsp.MQTTKey = gArray(i)
                    oVsp.HSValue = i
                    oVsp.HSControl = hvArray(i)
                    oVsp.HSStatus = hvArray(i)
                    lVsp.Add(oVsp)
                Next
                ' No publish topic is given, so alerts are status only; the value list, not the
                ' range, decides the graphics.
                UpdateVenstarFeature(oMQTT, iHouse, "white-cool.png", sFeatureTopic, sPayload, StatusTypes.Button, "", lVsp, -50, 150)
                Dim sGp() As String = {"white-cool.png", "alarm.png"}
                ' UpdateVenstarFeature has already added one graphic per value with a single icon.
                ' These are cleared and replaced so value 0 shows white-cool.png and value 1 shows
                ' alarm.png, paired by list position.
                hs.ClearStatusGraphicsByRef(oMQTT.Ref)
                Dim oVSPix As Integer = 0
                For Each oVsp As VGPItem In lVsp
                    hs.AddStatusGraphicToFeature(oMQTT.Ref, New StatusGraphic(sGraphicPath & sGp(oVSPix), oVsp.HSValue, oVsp.HSStatus))
                    oVSPix += 1
                Next
            End If
            ' Runs on every poll for new and existing topics alike: the latest payload is stored,
            ' marked dirty and timestamped, then pushed with SetDeviceValueString. The other
            ' feature blocks below follow the same pattern.
            With oMQTT
                .Payload = sPayload
                .IsDirty = True
                .LastDate = Now
            End With
            SetDeviceValueString(oMQTT)
        Next
    End Sub

    ''' <summary>
    ''' Makes up to six numeric features per remote sensor, one for each reading present
    ''' (temperature, humidity, intensity, IAQ, CO2, battery), with topics
    ''' Venstar/&lt;host&gt;:Sensor-&lt;name&gt;-&lt;reading&gt;. The list passed to
    ''' UpdateVenstarFeature stays empty, so each gets a range graphic rather than per-value
    ''' graphics.
    ''' </summary>
    Private Sub CreateVenstarSensorsFeatures(ByVal iHouse As Integer, ByVal oItems As VenstarSensors)
        Dim sName As String = gVenstarIP(iHouse)
        Dim sParentTopic As String = sName
        Dim sPayload As String = ""
        Dim sFeatureTopic As String = ""
        Dim lVsp As New List(Of VGPItem)
        For Each oVenstarSensor As VenstarSensor In oItems.Sensors
            Dim sSensorName = oVenstarSensor.Name
            ' Appending the type keeps sensors that share a name apart: a sensor named Hall of
            ' type Remote gives Sensor-Hall Remote-Temp.
            If oVenstarSensor.Type IsNot Nothing Then
                sSensorName = sSensorName & " " + oVenstarSensor.Type
            End If
            If oVenstarSensor.Temp IsNot Nothing Then
                sFeatureTopic = "Venstar/" & sParentTopic & ":Sensor-" & sSensorName & "-Temp"
                sPayload = oVenstarSensor.Temp.ToString
                Dim oMQTT As New MqttReport

                If Not MQTTReceiveDictionary.TryGetValue(sFeatureTopic, oMQTT) Then
                    oMQTT = New MqttReport
                    oMQTT.Init()
                    Dim nValue As Integer = 0
                    ' The Fahrenheit transform is added only when the thermostat has a model entry
                    ' that does not start with col and its suffix is already Fahrenheit. Because
                    ' the info step ran first, the suffix reflects that thermostat's scale. The
                    ' expression shows a reading of 20 as ROUND(20*1.8+32,0) = 68, and it is saved
                    ' for the topic through SaveTransform.
                    If gVenstarInformation(iHouse) <> "" Then
                        If Not gVenstarInformation(iHouse).StartsWith("col") Then
                            If gTempSuffix(iHouse) = Chr(176) & "F" Then
                                Dim oTransform As Transform = oMQTT.Transform
                                oTransform.Expression = "ROUND($$PAYLOAD:*1.8+32,0)"
                                oMQTT.Transform = oTransform
                                SaveTransform(sFeatureTopic, oTransform)
                            End If
                        End If
                    End If

                    UpdateVenstarFeature(oMQTT, iHouse, "Thermometer-00.png", sFeatureTopic, sPayload, StatusTypes.Number, "", lVsp, -50, 150)
                End If
                With oMQTT
                    .Payload = sPayload
                    .IsDirty = True
                    .LastDate = Now
                End With
                SetDeviceValueString(oMQTT)
            End If
            If oVenstarSensor.Hum IsNot Nothing Then
                sFeatureTopic = "Venstar/" & sParentTopic & ":Sensor-" & sSensorName & "-Humidity"
                sPayload = oVenstarSensor.Hum.ToString
                Dim oMQTT As New MqttReport

                If Not MQTTReceiveDictionary.TryGetValue(sFeatureTopic, oMQTT) Then
                    oMQTT = New MqttReport
                    oMQTT.Init()
                    ' Humidity uses a 0 to 100 range, and UpdateVenstarFeature adds the percent
                    ' suffix because the topic contains hum.
                    UpdateVenstarFeature(oMQTT, iHouse, "water.gif", sFeatureTopic, sPayload, StatusTypes.Number, "", lVsp, 0, 100)
                End If
                With oMQTT
                    .Payload = sPayload
                    .IsDirty = True
                    .LastDate = Now
                End With
                SetDeviceValueString(oMQTT)
            End If

            If oVenstarSensor.Intensity IsNot Nothing Then
                sFeatureTopic = "Venstar/" & sParentTopic & ":Sensor-" & sSensorName & "-Intensity"
                sPayload = oVenstarSensor.Intensity.ToString
                Dim oMQTT As New MqttReport

                If Not MQTTReceiveDictionary.TryGetValue(sFeatureTopic, oMQTT) Then
                    oMQTT = New MqttReport
                    oMQTT.Init()
                    ' Range 0 to 200; no unit suffix is added because the topic contains none of
                    ' temp, hum or co2.
                    UpdateVenstarFeature(oMQTT, iHouse, "swipe-up.png", sFeatureTopic, sPayload, StatusTypes.Number, "", lVsp, 0, 200)
                End If
                With oMQTT
                    .Payload = sPayload
                    .IsDirty = True
                    .LastDate = Now
                End With
                SetDeviceValueString(oMQTT)
            End If

            If oVenstarSensor.Iaq IsNot Nothing Then
                sFeatureTopic = "Venstar/" & sParentTopic & ":Sensor-" & sSensorName & "-IAQ"
                sPayload = oVenstarSensor.Iaq.ToString
                Dim oMQTT As New MqttReport

                If Not MQTTReceiveDictionary.TryGetValue(sFeatureTopic, oMQTT) Then
                    oMQTT = New MqttReport
                    oMQTT.Init()
                    ' Range 0 to 500, also without a suffix.
                    UpdateVenstarFeature(oMQTT, iHouse, "daytime.png", sFeatureTopic, sPayload, StatusTypes.Number, "", lVsp, 0, 500)
                End If
                With oMQTT
                    .Payload = sPayload
                    .IsDirty = True
                    .LastDate = Now
                End With
                SetDeviceValueString(oMQTT)
            End If

            If oVenstarSensor.Co2 IsNot Nothing Then
                sFeatureTopic = "Venstar/" & sParentTopic & ":Sensor-" & sSensorName & "-CO2"
                sPayload = oVenstarSensor.Co2.ToString
                Dim oMQTT As New MqttReport

                If Not MQTTReceiveDictionary.TryGetValue(sFeatureTopic, oMQTT) Then
                    oMQTT = New MqttReport
                    oMQTT.Init()
                    ' The 0 to 100000 range applies, and the ppm suffix is chosen from the co2 in
                    ' the topic.
                    UpdateVenstarFeature(oMQTT, iHouse, "fan-state-low.png", sFeatureTopic, sPayload, StatusTypes.Number, "", lVsp, 0, 100000)
                End If
                With oMQTT
                    .Payload = sPayload
                    .IsDirty = True
                    .LastDate = Now
                End With
                SetDeviceValueString(oMQTT)
            End If

            If oVenstarSensor.Battery IsNot Nothing Then
                sFeatureTopic = "Venstar/" & sParentTopic & ":Sensor-" & sSensorName & "-Battery"
                sPayload = oVenstarSensor.Battery.ToString
                Dim oMQTT As New MqttReport

                If Not MQTTReceiveDictionary.TryGetValue(sFeatureTopic, oMQTT) Then
                    oMQTT = New MqttReport
                    oMQTT.Init()
                    ' The battery icon name makes UpdateVenstarFeature clear the default graphics
                    ' and call BatteryIcons instead of adding a range graphic.
                    UpdateVenstarFeature(oMQTT, iHouse, "battery_100.png", sFeatureTopic, sPayload, StatusTypes.Number, "", lVsp, 0, 100)
                End If
                With oMQTT
                    .Payload = sPayload
                    .IsDirty = True
                    .LastDate = Now
                End With
                SetDeviceValueString(oMQTT)
            End If

        Next
    End Sub

    ''' <summary>
    ''' Builds or updates the thermostat's main features from one info reply, covering its mode,
    ''' state, fan, schedule, away, setpoint, temperature, stage, humidity and available-modes
    ''' values. Topics take the form Venstar/&lt;host&gt;:&lt;Name&gt;; in this routine sPayload
    ''' holds that topic and nValue the value. Features given a publish topic
    ''' Venstar/&lt;host&gt;/&lt;command&gt; get a command template; the others are status only.
    ''' VenstarCommand also calls this after a successful command to refresh the same features.
    ''' </summary>
    Private Sub CreateVenstarInfoFeatures(ByVal iHouse As Integer, ByVal oItem As VenstarInfo)
        Dim sName As String = gVenstarIP(iHouse)
        Dim nValue As String = ""
        Dim sPayload = ""
        Dim sPubTopic As String = ""
        Dim lVsp As New List(Of VGPItem)
        Dim lVspHorizontal As New List(Of VGPItem)
        Dim sParentTopic As String = sName
        Dim sFeatureTopic As String
        Dim sDeviceTopic As String = "Venstar/" + sName + "/"
        Dim oMQTT As New MqttReport
        Dim ooTypeInfo As Identification.TypeInfo

        If oItem.Mode IsNot Nothing Then
            sFeatureTopic = "Mode"
            sPayload = "Venstar/" & sParentTopic & ":" & sFeatureTopic
            nValue = CInt(oItem.Mode).ToString
            ' Name and delta are cached before any feature is created because UpdateVenstarFeature
            ' names features from gName and VenstarCommand checks setpoints against
            ' gSetpointDelta. Both are refreshed only when the reply has a mode.
            gName(iHouse) = oItem.Name
            gSetpointDelta(iHouse) = CInt(oItem.Setpointdelta)

            If Not MQTTReceiveDictionary.TryGetValue(sPayload, oMQTT) Then
                oMQTT = New MqttReport
                oMQTT.Init()
                lVsp.Clear()
                ' Value i is labelled gArray(i), so 0 is Off and 3 is Auto; VenstarCommand treats
                ' a mode value of 3 as Auto.
                Dim gArray() As String = {"Off", "Heat", "Cool", "Auto"}
                nValue = oItem.Mode.ToString
                For i As Integer = 0 To gArray.Length - 1 ' zero based.
                    Dim oVsp As New VGPItem
                    oVsp.MQTTKey = i.ToString
                    oVsp.HSValue = i
                    oVsp.HSControl = gArray(i)
                    oVsp.HSStatus = gArray(i)
                    lVsp.Add(oVsp)
                Next
                sPubTopic = sDeviceTopic + "mode"
                ' Mode publishes to Venstar/<host>/mode, so its template starts with mode=.
                UpdateVenstarFeature(oMQTT, iHouse, "auto-mode.png", sPayload, nValue, StatusTypes.Button, sPubTopic, lVsp, -50, 150)
            End If
            With oMQTT
                .Payload = nValue
                .IsDirty = True
                .LastDate = Now
            End With
            SetDeviceValueString(oMQTT)
        End If
        ' State gets no publish topic, so it is status only; values 0 to 4 are labelled Idle
        ' through Error.
        If oItem.State IsNot Nothing Then
            sFeatureTopic = "State"
            sPayload = "Venstar/" & sParentTopic & ":" & sFeatureTopic
            nValue = CInt(oItem.State).ToString
            oMQTT = New MqttReport

            If Not MQTTReceiveDictionary.TryGetValue(sPayload, oMQTT) Then
                oMQTT = New MqttReport
                oMQTT.Init()
                lVsp.Clear()
                Dim gArray() As String = {"Idle", "Heating", "Cooling", "Lockout", "Error"}
                For i As Integer = 0 To gArray.Length - 1 ' zero based.
                    Dim oVsp As New VGPItem
                    oVsp.MQTTKey = i.ToString
                    oVsp.HSValue = i
                    oVsp.HSControl = gArray(i)
                    oVsp.HSStatus = gArray(i)
                    lVsp.Add(oVsp)
                Next
                UpdateVenstarFeature(oMQTT, iHouse, "auto-mode.png", sPayload, nValue, StatusTypes.Button, "", lVsp, -50, 150)
            End If
            With oMQTT
                .Payload = nValue
                .IsDirty = True
                .LastDate = Now
            End With
            SetDeviceValueString(oMQTT)
        End If
        If oItem.Fan IsNot Nothing Then
            sFeatureTopic = "Fan"
            sPayload = "Venstar/" & sParentTopic & ":" & sFeatureTopic
            nValue = CInt(oItem.Fan).ToString
            oMQTT = New MqttReport

            If Not MQTTReceiveDictionary.TryGetValue(sPayload, oMQTT) Then
                oMQTT = New MqttReport
                oMQTT.Init()
                lVsp.Clear()
                Dim gArray() As String = {"Auto", "On"}
                For i As Integer = 0 To gArray.Length - 1 ' zero based.
                    Dim oVsp As New VGPItem
                    oVsp.MQTTKey = i.ToString
                    oVsp.HSValue = i
                    oVsp.HSControl = gArray(i)
                    oVsp.HSStatus = gArray(i)
                    lVsp.Add(oVsp)
                Next
                sPubTopic = sDeviceTopic + "fan"
                UpdateVenstarFeature(oMQTT, iHouse, "fan-auto.png", sPayload, nValue, StatusTypes.Button, sPubTopic, lVsp, -50, 150)
            End If
            With oMQTT
                .Payload = nValue
                .IsDirty = True
                .LastDate = Now
            End With
            SetDeviceValueString(oMQTT)
        End If

        If oItem.Fanstate IsNot Nothing Then
            sFeatureTopic = "Fanstate"
            sPayload = "Venstar/" & sParentTopic & ":" & sFeatureTopic
            nValue = CInt(oItem.Fanstate).ToString
            oMQTT = New MqttReport

            If Not MQTTReceiveDictionary.TryGetValue(sPayload, oMQTT) Then
                oMQTT = New MqttReport
                oMQTT.Init()
                lVsp.Clear()
                Dim gArray() As String = {"Off", "On"}
                For i As Integer = 0 To gArray.Length - 1 ' zero based.
                    Dim oVsp As New VGPItem
                    oVsp.MQTTKey = i.ToString
                    oVsp.HSValue = i
                    oVsp.HSControl = gArray(i)
                    oVsp.HSStatus = gArray(i)
                    lVsp.Add(oVsp)
                Next
                UpdateVenstarFeature(oMQTT, iHouse, "fan1.png", sPayload, nValue, StatusTypes.Button, "", lVsp, -50, 150)
            End If
            With oMQTT
                .Payload = nValue
                .IsDirty = True
                .LastDate = Now
            End With
            SetDeviceValueString(oMQTT)
        End If

        If oItem.Schedule IsNot Nothing Then
            ' disable and enable the schedule runs
            sFeatureTopic = "Schedule"
            sPayload = "Venstar/" & sParentTopic & ":" & sFeatureTopic
            nValue = CInt(oItem.Schedule).ToString
            oMQTT = New MqttReport

            If Not MQTTReceiveDictionary.TryGetValue(sPayload, oMQTT) Then
                oMQTT = New MqttReport
                oMQTT.Init()
                lVsp.Clear()
                Dim gArray() As String = {"Disabled", "Enabled"}
                For i As Integer = 0 To gArray.Length - 1 ' zero based.
                    Dim oVsp As New VGPItem
                    oVsp.MQTTKey = i.ToString
                    oVsp.HSValue = i
                    oVsp.HSControl = gArray(i)
                    oVsp.HSStatus = gArray(i)
                    lVsp.Add(oVsp)
                Next
                sPubTopic = sDeviceTopic + "schedule"
                UpdateVenstarFeature(oMQTT, iHouse, "timers.png", sPayload, nValue, StatusTypes.Button, sPubTopic, lVsp, -50, 150)
            End If
            With oMQTT
                .Payload = nValue
                .IsDirty = True
                .LastDate = Now
            End With
            SetDeviceValueString(oMQTT)
        End If
        ' Schedule-part keys are not contiguous: 0 to 3 are the day parts and 255 is inactive, so
        ' HSValue follows the key rather than the list index. The empty publish topic makes it
        ' status only.
        If oItem.Schedulepart IsNot Nothing Then
            sFeatureTopic = "SchedulePart"
            sPayload = "Venstar/" & sParentTopic & ":" & sFeatureTopic
            nValue = CInt(oItem.Schedulepart).ToString
            oMQTT = New MqttReport

            If Not MQTTReceiveDictionary.TryGetValue(sPayload, oMQTT) Then
                oMQTT = New MqttReport
                oMQTT.Init()
                lVsp.Clear()
                Dim gArray() As Integer = {0, 1, 2, 3, 255}
                Dim hvArray() As String = {"morning", "day", "evening", "night", "inactive"}
                For i As Integer = 0 To hvArray.Length - 1 ' zero based.
                    Dim oVsp As New VGPItem
                    oVsp.MQTTKey = gArray(i)
                    oVsp.HSValue = CInt(gArray(i).ToString)
                    oVsp.HSControl = hvArray(i)
                    oVsp.HSStatus = hvArray(i)
                    lVsp.Add(oVsp)
                Next
                sPubTopic = ""
                UpdateVenstarFeature(oMQTT, iHouse, "timers.png", sPayload, nValue, StatusTypes.Button, sPubTopic, lVsp, -50, 150)
            End If
            With oMQTT
                .Payload = nValue
                .IsDirty = True
                .LastDate = Now
            End With
            SetDeviceValueString(oMQTT)
        End If

        ' Away value 0 is Home and 1 is Away, and the feature publishes to the away command.
        If oItem.Away IsNot Nothing Then
            sFeatureTopic = "Away"
            sPayload = "Venstar/" & sParentTopic & ":" & sFeatureTopic
            nValue = CInt(oItem.Away).ToString
            oMQTT = New MqttReport

            If Not MQTTReceiveDictionary.TryGetValue(sPayload, oMQTT) Then
                oMQTT = New MqttReport
                oMQTT.Init()
                lVsp.Clear()
                Dim gArray() As String = {"Home", "Away"}
                For i As Integer = 0 To gArray.Length - 1 ' zero based.
                    Dim oVsp As New VGPItem
                    oVsp.MQTTKey = i.ToString
                    oVsp.HSValue = i
                    oVsp.HSControl = gArray(i)
                    oVsp.HSStatus = gArray(i)
                    lVsp.Add(oVsp)
                Next
                sPubTopic = sDeviceTopic + "away"
                UpdateVenstarFeature(oMQTT, iHouse, "armed-away.png", sPayload, nValue, StatusTypes.Button, sPubTopic, lVsp, -50, 150)
            End If
            With oMQTT
                .Payload = nValue
                .IsDirty = True
                .LastDate = Now
            End With
            SetDeviceValueString(oMQTT)
        End If

        ooTypeInfo = New Identification.TypeInfo
        ' heat and cooltemp control
        Dim nTempMin As Integer = CInt(oItem.Heattempmin)
        Dim nTempMax As Integer = CInt(oItem.Heattempmax)
        Dim nCoolTempMin As Integer = CInt(oItem.Cooltempmin)
        Dim nCoolTempMax As Integer = CInt(oItem.Cooltempmax)
        ' bMetric set to 1 means the thermostat reports Celsius while HomeSeer shows Fahrenheit;
        ' the setpoint and space temperature features then get a conversion transform.
        Dim bMetric As Integer = 0
        gTempSuffix(iHouse) = Chr(176) & "C"
        ' Only a Celsius unit lets the global Fahrenheit option switch the display to Fahrenheit.
        ' Otherwise the suffix follows the unit the thermostat reports, and Celsius is the
        ' default.
        If nTempMax < 36 AndAlso nTempMax > 0 Then ' or if temp values < 35, then temps must be celcius regardless
            If gGlobalTempScaleF Then
                bMetric = 1
                gTempSuffix(iHouse) = Chr(176) & "F"
            End If
        ElseIf oItem.Tempunits = VenstarInfo.TemperatureUnits.F Then
            gTempSuffix(iHouse) = Chr(176) & "F"
        End If

        If oItem.Heattempmin IsNot Nothing Then
            sFeatureTopic = "HeatTemp"
            sPayload = "Venstar/" & sParentTopic & ":" & sFeatureTopic
            nValue = oItem.Heattemp.ToString
            oMQTT = New MqttReport
            If Not MQTTReceiveDictionary.TryGetValue(sPayload, oMQTT) Then
                oMQTT = New MqttReport
                oMQTT.Init()
                lVsp.Clear()
                ' For a Celsius unit shown in Fahrenheit, the list bounds are converted too: 5 to
                ' 32 becomes CInt(41.0) = 41 to CInt(89.6) = 90. The payload transform shows the
                ' unit's 20 as 68, and the template turns a chosen 68 back into
                ' ROUND((68-32)/1.8,0) = 20; UpdateVenstarFeature then puts that expression where
                ' the raw value goes in the request.
                If bMetric <> 0 Then
                    nTempMin = CInt((nTempMin * 1.8) + 32)
                    nTempMax = CInt((nTempMax * 1.8) + 32)
                    Dim oTransform As Transform = oMQTT.Transform
                    oTransform.Expression = "ROUND($$PAYLOAD:*1.8+32,0)"
                    oMQTT.Transform = oTransform
                    SaveTransform(sPayload, oTransform)
                    oMQTT.Template = "<<ROUND(($$VALUE:-32)/1.8,0)>>" ' reverse transform of the Expression.
                End If
                ' Adds one entry per whole degree between the bounds, keyed and valued by the
                ' number and labelled with the suffix, so 68 shows as 68°F.
                For i As Integer = nTempMin To nTempMax
                    Dim oVsp As New VGPItem
                    oVsp.MQTTKey = i.ToString
                    oVsp.HSValue = CInt(i)
                    oVsp.HSControl = i.ToString & gTempSuffix(iHouse)
                    oVsp.HSStatus = i.ToString & gTempSuffix(iHouse)
                    lVsp.Add(oVsp)
                Next
                sPubTopic = sDeviceTopic + "heattemp"
                UpdateVenstarFeature(oMQTT, iHouse, "Heat.png", sPayload, nValue, StatusTypes.List, sPubTopic, lVsp, -50, 150)
            End If
            With oMQTT
                .Payload = nValue
                .IsDirty = True
                .LastDate = Now
            End With
            SetDeviceValueString(oMQTT)
        End If

        ' Mirrors the heat setpoint with the cool bounds; its template keeps the heat setpoint in
        ' each request instead.
        If oItem.Cooltemp IsNot Nothing Then
            sFeatureTopic = "CoolTemp"
            sPayload = "Venstar/" & sParentTopic & ":" & sFeatureTopic
            nValue = oItem.Cooltemp.ToString
            oMQTT = New MqttReport

            If Not MQTTReceiveDictionary.TryGetValue(sPayload, oMQTT) Then
                oMQTT = New MqttReport
                oMQTT.Init()
                lVsp.Clear()
                If bMetric <> 0 Then
                    nCoolTempMin = CInt((nCoolTempMin * 1.8) + 32)
                    nCoolTempMax = CInt((nCoolTempMax * 1.8) + 32)
                    Dim oTransform As Transform = oMQTT.Transform
                    oTransform.Expression = "ROUND($$PAYLOAD:*1.8+32,0)"
                    oMQTT.Transform = oTransform
                    SaveTransform(sPayload, oTransform)
                    oMQTT.Template = "<<ROUND(($$VALUE:-32)/1.8,0)>>" ' reverse transform of the Expression.
                End If
                For i As Integer = nCoolTempMin To nCoolTempMax
                    Dim oVsp As New VGPItem
                    oVsp.MQTTKey = i.ToString
                    oVsp.HSValue = CInt(i)
                    oVsp.HSControl = i.ToString & gTempSuffix(iHouse)
                    oVsp.HSStatus = i.ToString & gTempSuffix(iHouse)
                    lVsp.Add(oVsp)
                Next
                sPubTopic = sDeviceTopic + "cooltemp"
                UpdateVenstarFeature(oMQTT, iHouse, "Cool.png", sPayload, nValue, StatusTypes.List, sPubTopic, lVsp, -50, 150)
            End If
            With oMQTT
                .Payload = nValue
                .IsDirty = True
                .LastDate = Now
            End With
            SetDeviceValueString(oMQTT)
        End If

        ' Space temperature is read-only: it gets the payload transform but no reverse template
        ' and no publish topic.
        If oItem.Spacetemp IsNot Nothing Then
            sFeatureTopic = "SpaceTemp"
            sPayload = "Venstar/" & sParentTopic & ":" & sFeatureTopic
            nValue = oItem.Spacetemp.ToString

            lVsp.Clear()
            oMQTT = New MqttReport
            If Not MQTTReceiveDictionary.TryGetValue(sPayload, oMQTT) Then
                oMQTT = New MqttReport
                oMQTT.Init()
                If bMetric <> 0 Then
                    Dim oTransform As Transform = oMQTT.Transform
                    oTransform.Expression = "ROUND($$PAYLOAD:*1.8+32,0)"
                    oMQTT.Transform = oTransform
                    SaveTransform(sPayload, oTransform)
                End If
                UpdateVenstarFeature(oMQTT, iHouse, "Thermometer-50.png", sPayload, nValue, StatusTypes.Number, "", lVsp, -50, 150)
            End If
            With oMQTT
                .Payload = nValue
                .IsDirty = True
                .LastDate = Now
            End With
            SetDeviceValueString(oMQTT)
        End If

        ' The active stage is shown as a plain number with no value list.
        If oItem.Activestage IsNot Nothing Then
            sFeatureTopic = "ActiveStage"
            sPayload = "Venstar/" & sParentTopic & ":" & sFeatureTopic
            nValue = oItem.Activestage.ToString

            lVsp.Clear()
            oMQTT = New MqttReport
            If Not MQTTReceiveDictionary.TryGetValue(sPayload, oMQTT) Then
                oMQTT = New MqttReport
                oMQTT.Init()
                UpdateVenstarFeature(oMQTT, iHouse, "cyan.png", sPayload, nValue, StatusTypes.Number, "", lVsp, -50, 150)
            End If
            With oMQTT
                .Payload = nValue
                .IsDirty = True
                .LastDate = Now
            End With
            SetDeviceValueString(oMQTT)
        End If

        If oItem.Hum IsNot Nothing Then
            ' A humidity of 0 or a non-numeric value skips only the current-humidity feature; the
            ' humidity setpoints inside the same outer block are still processed.
            If IsNumeric(oItem.Hum) AndAlso oItem.Hum > 0 Then
                sFeatureTopic = "Humidity"
                sPayload = "Venstar/" & sParentTopic & ":" & sFeatureTopic
                nValue = oItem.Hum.ToString
                oMQTT = New MqttReport

                If Not MQTTReceiveDictionary.TryGetValue(sPayload, oMQTT) Then
                    oMQTT = New MqttReport
                    oMQTT.Init()
                    UpdateVenstarFeature(oMQTT, iHouse, "water.gif", sPayload, nValue, StatusTypes.Number, "", lVsp, 0, 100)
                End If
                With oMQTT
                    .Payload = nValue
                    .IsDirty = True
                    .LastDate = Now
                End With
                SetDeviceValueString(oMQTT)
            End If

            If oItem.Hum_setpoint IsNot Nothing Then
                sFeatureTopic = "HumSetpoint"
                sPayload = "Venstar/" & sParentTopic & ":" & sFeatureTopic
                nValue = oItem.Hum_setpoint.ToString
                oMQTT = New MqttReport

                If Not MQTTReceiveDictionary.TryGetValue(sPayload, oMQTT) Then
                    oMQTT = New MqttReport
                    oMQTT.Init()
                    lVsp.Clear()
                    ' The setpoint list covers 0 to 99 percent, keyed and valued by the number.
                    For i As Integer = 0 To 99  'zero based
                        Dim oVsp As New VGPItem
                        oVsp.MQTTKey = i.ToString
                        oVsp.HSValue = CInt(i)
                        oVsp.HSControl = i.ToString & " %"
                        oVsp.HSStatus = i.ToString & " %"
                        lVsp.Add(oVsp)
                    Next
                    sPubTopic = sDeviceTopic + "hum_setpoint"
                    UpdateVenstarFeature(oMQTT, iHouse, "water.gif", sPayload, nValue, StatusTypes.List, sPubTopic, lVsp, -50, 150)
                End If
                With oMQTT
                    .Payload = nValue
                    .IsDirty = True
                    .LastDate = Now
                End With
                SetDeviceValueString(oMQTT)
            End If
            If oItem.Dehum_setpoint IsNot Nothing Then
                sFeatureTopic = "DeHumSetpoint"
                sPayload = "Venstar/" & sParentTopic & ":" & sFeatureTopic
                nValue = oItem.Dehum_setpoint.ToString
                oMQTT = New MqttReport

                If Not MQTTReceiveDictionary.TryGetValue(sPayload, oMQTT) Then
                    oMQTT = New MqttReport
                    oMQTT.Init()
                    lVsp.Clear()
                    For i As Integer = 0 To 99  'zero based
                        Dim oVsp As New VGPItem
                        oVsp.MQTTKey = i.ToString
                        oVsp.HSValue = CInt(i)
                        oVsp.HSControl = i.ToString & " %"
                        oVsp.HSStatus = i.ToString & " %"
                        lVsp.Add(oVsp)
                    Next
                    sPubTopic = sDeviceTopic + "dehum_setpoint"
                    UpdateVenstarFeature(oMQTT, iHouse, "water.gif", sPayload, nValue, StatusTypes.List, sPubTopic, lVsp, -50, 150)
                End If
                With oMQTT
                    .Payload = nValue
                    .IsDirty = True
                    .LastDate = Now
                End With
            End If
            SetDeviceValueString(oMQTT)
        End If


        ' Available modes are set up directly rather than through UpdateVenstarFeature: the report
        ' is added to the receive dictionary and saved with Ref -1 and a list status type, so that
        ' routine's naming, graphics and device typing do not run for it. Values 0 to 3 are
        ' labelled from all modes to cool only.
        If oItem.Availablemodes IsNot Nothing Then
            sFeatureTopic = "AvailableModes"
            sPayload = "Venstar/" & sParentTopic & ":" & sFeatureTopic
            nValue = CInt(oItem.Availablemodes).ToString
            oMQTT = New MqttReport

            If Not MQTTReceiveDictionary.TryGetValue(sPayload, oMQTT) Then
                oMQTT = New MqttReport
                oMQTT.Init()
                lVsp.Clear()
                Dim gArray() As String = {"all modes", "heat/ cool only", "heat only", "cool only"}
                For i As Integer = 0 To gArray.Length - 1 ' zero based.
                    Dim oVsp As New VGPItem
                    oVsp.MQTTKey = i.ToString
                    oVsp.HSValue = i
                    oVsp.HSControl = gArray(i)
                    oVsp.HSStatus = gArray(i)
                    lVsp.Add(oVsp)
                Next
                With oMQTT
                    .StatusType = StatusTypes.ListStatus
                    .Source = sPayload
                    .VgpMax = lVsp.Count
                    For Each oVsp As VGPItem In lVsp
                        .AddVGP(oVsp)
                    Next
                    .PluginDevice = Enums.PluginDevice.Field
                    .Ref = -1
                    MQTTReceiveDictionaryAdd(sPayload, oMQTT)
                    SaveReceive(oMQTT)
                End With
            End If
            With oMQTT
                .Payload = nValue
                .IsDirty = True
                .LastDate = Now
            End With
            SetDeviceValueString(oMQTT)
        End If
    End Sub

    ''' <summary>
    ''' Completes a new MqttReport and creates its HomeSeer feature. It stores the status type,
    ''' source and publish topic, adds the value list and builds the command template, then
    ''' registers the report, gets its Ref from InitNewSensor, names it, adds status graphics, sets
    ''' the thermostat device type and rewrites control uses. Callers use it only for topics not yet
    ''' in MQTTReceiveDictionary and set the payload themselves afterwards.
    ''' </summary>
    Private Sub UpdateVenstarFeature(ByVal oMQTT As MqttReport, ByVal iHouse As Integer, ByVal sIcon As String, ByVal sTopic As String, ByVal sPayload As String, ByVal sType As StatusTypes, ByVal sPubTopic As String, Optional ByVal vspList As List(Of VGPItem) = Nothing, Optional ByVal minRange As Integer = -50, Optional ByVal maxRange As Integer = 150)
        Dim sDevice As String
        Dim sCommand As String
        ' Without a publish topic, the device part is the text before the colon, so
        ' Venstar/thermo:State gives Venstar/thermo and no command. With one, Venstar/thermo/mode
        ' gives device Venstar/thermo and command mode.
        If sPubTopic = "" Then
            Dim sTokens() As String = sTopic.Split(":")
            sDevice = sTokens(0)
            sCommand = ""
        Else
            Dim sTokens() As String = sPubTopic.Split("/") 'Venstar/Venstar1/Mode
            sDevice = sTokens(0) & "/" & sTokens(1) '"Venstar/Venstar1"
            sCommand = sTokens(2)
        End If
        With oMQTT
            .StatusType = sType
            .Source = sTopic
            .Topic = sPubTopic
            If vspList IsNot Nothing Then
                .VgpMax = vspList.Count
                For Each oItem As VGPItem In vspList
                    .AddVGP(oItem)
                Next
            End If

            ' A template the caller set before this point, such as the Fahrenheit-to-Celsius
            ' reverse expression, is kept here and later put where the raw value goes.
            Dim template As String = .Template
            ' Every request carries both setpoints, with the other one named by its topic in a
            ' $$PAYLOAD:(topic): placeholder for ExpandedPayload, which VenstarCommand calls. For
            ' mode on Venstar/thermo this gives
            ' mode=$$VALUE:&cooltemp=$$PAYLOAD:(Venstar/thermo:CoolTemp):&heattemp=$$PAYLOAD:(Venstar/thermo:HeatTemp):.
            If sCommand = "heattemp" Then
                .Template = "heattemp=$$VALUE:&cooltemp=$$PAYLOAD:(" & sDevice & ":CoolTemp):" ' keep cooltemp setting when sending heattemp
            ElseIf sCommand = "cooltemp" Then
                .Template = "cooltemp=$$VALUE:&heattemp=$$PAYLOAD:(" & sDevice & ":HeatTemp):" ' keep heattemp setting when sending cooltemp
            Else
                .Template = sCommand & "=$$VALUE:&cooltemp=$$PAYLOAD:(" & sDevice & ":CoolTemp):&heattemp=$$PAYLOAD:(" & sDevice & ":HeatTemp):" ' keep temp setting when sending heattemp
            End If
            ' Example: a heat setpoint whose saved template is <<ROUND(($$VALUE:-32)/1.8,0)>> ends
            ' up as heattemp=<<ROUND(($$VALUE:-32)/1.8,0)>>&cooltemp=..., and VenstarCommand later
            ' replaces $$VALUE: with the chosen number.
            If template <> "" Then .Template = Replace(.Template, "$$VALUE:", template)
            .Accept = True
            .PluginDevice = Enums.PluginDevice.Field
            MQTTReceiveDictionaryAdd(sTopic, oMQTT)
            .Ref = InitNewSensor(sTopic, "")

            ' The feature and the parent device, keyed Venstar/<host>, both take the thermostat's
            ' name; the parent is renamed only if its key is already in the dictionary.
            hs.UpdatePropertyByRef(.Ref, EProperty.Name, gName(iHouse))
            Dim sDeviceKey As String = "Venstar/" + gVenstarIP(iHouse)
            Dim nDeviceRef As Integer
            If MQTTReceiveDictionary.ContainsKey(sDeviceKey) Then
                nDeviceRef = MQTTReceiveDictionary(sDeviceKey).Ref
                hs.UpdatePropertyByRef(nDeviceRef, EProperty.Name, gName(iHouse))
            End If
            Dim oControlView As Controls.EControlUse = 0
            ' Numeric features get a range graphic whose suffix depends on words in the topic,
            ' matched without regard to case: temp gives the thermostat's degree suffix, hum gives
            ' percent, and co2 gives ppm.
            If sType = StatusTypes.Number Then
                NumberType(oMQTT.Ref, (.Topic <> ""), oMQTT, minRange, maxRange)
                Dim sUnit As String = ""
                If InStr(sTopic, "temp", CompareMethod.Text) > 0 Then
                    sUnit = gTempSuffix(iHouse)
                ElseIf InStr(sTopic, "hum", CompareMethod.Text) > 0 Then
                    sUnit = " %"
                ElseIf InStr(sTopic, "co2", CompareMethod.Text) > 0 Then
                    sUnit = " ppm"
                End If
                If sIcon = "battery_100.png" Then
                    hs.ClearStatusGraphicsByRef(.Ref)
                    BatteryIcons(.Ref)
                Else
                    Dim vrRange As New ValueRange(minRange, maxRange) With {
                            .Prefix = "",
                            .Suffix = sUnit,
                            .DecimalPlaces = 0
                        }
                    Dim sgThermostat As New StatusGraphic(sGraphicPath & sIcon, vrRange) With {
                            .IsRange = True,
                            .TargetRange = vrRange
                        }
                    hs.AddStatusGraphicToFeature(oMQTT.Ref, sgThermostat)
                End If
                oControlView = Controls.EControlUse.SetPoint
            Else
                ' List and button features get one graphic per value, all with the same icon; with
                ' no list, one graphic covers the whole min-to-max range.
                If vspList IsNot Nothing AndAlso vspList.Count > 0 Then
                    For Each oItem As VGPItem In vspList
                        hs.AddStatusGraphicToFeature(oMQTT.Ref, New StatusGraphic(sGraphicPath & sIcon, oItem.HSValue, oItem.HSStatus))
                    Next
                Else
                    hs.AddStatusGraphicToFeature(oMQTT.Ref, New StatusGraphic(sGraphicPath & sIcon, minRange, maxRange))
                End If
            End If
            ' The device type is Thermostat; features with a publish topic get type number 17, and
            ' those without get 16.
            Dim typeCurrent = New Identification.TypeInfo With {
                    .ApiType = Identification.EApiType.Thermostat
                }
            If sPubTopic = "" Then
                typeCurrent.Type = 16
            Else
                typeCurrent.Type = 17
            End If
            ' 10 marks that no control subtype was chosen, and Setpoint marks that no status
            ' subtype was chosen; the checks below overwrite one of them. Order matters because
            ' names overlap: fanstate is tested before fan, heattemp and cooltemp before the
            ' generic temp, and humsetpoint before hum. DeHumSetpoint matches humsetpoint, and
            ' SchedulePart matches schedule.
            Dim tempControl As Identification.EThermostatControlFeatureSubType = 10
            Dim tempStatus As Identification.EThermostatStatusFeatureSubType = Identification.EThermostatStatusFeatureSubType.Setpoint
            If InStr(sTopic, "heattemp", CompareMethod.Text) > 0 Then
                tempControl = Identification.EThermostatControlFeatureSubType.SetHeat
                oControlView = Controls.EControlUse.HeatingSetPoint
            ElseIf InStr(sTopic, "cooltemp", CompareMethod.Text) > 0 Then
                tempControl = Identification.EThermostatControlFeatureSubType.SetCool
                oControlView = Controls.EControlUse.CoolingSetPoint
            ElseIf InStr(sTopic, "mode", CompareMethod.Text) > 0 Then
                tempControl = Identification.EThermostatControlFeatureSubType.Mode
            ElseIf InStr(sTopic, "fanstate", CompareMethod.Text) > 0 Then
                tempStatus = Identification.EThermostatStatusFeatureSubType.FanStatus
            ElseIf InStr(sTopic, "fan", CompareMethod.Text) > 0 Then
                tempControl = Identification.EThermostatControlFeatureSubType.FanMode
            ElseIf InStr(sTopic, "state", CompareMethod.Text) > 0 Then
                tempStatus = Identification.EThermostatStatusFeatureSubType.State
            ElseIf InStr(sTopic, "schedule", CompareMethod.Text) > 0 Then
                tempControl = Identification.EThermostatControlFeatureSubType.Mode
            ElseIf InStr(sTopic, "temp", CompareMethod.Text) > 0 Then
                tempStatus = Identification.EThermostatStatusFeatureSubType.Temperature
            ElseIf InStr(sTopic, "humsetpoint", CompareMethod.Text) > 0 Then
                tempControl = Identification.EThermostatControlFeatureSubType.HumiditySetpoint
                oControlView = Controls.EControlUse.SetPoint
            ElseIf InStr(sTopic, "hum", CompareMethod.Text) > 0 Then
                tempStatus = Identification.EThermostatStatusFeatureSubType.Humidity
            ElseIf InStr(sTopic, "availablemodes", CompareMethod.Text) > 0 Then
                tempStatus = Identification.EThermostatStatusFeatureSubType.State
            ElseIf InStr(sTopic, "alert", CompareMethod.Text) > 0 Then
                tempStatus = Identification.EThermostatStatusFeatureSubType.State
            End If
            ' A status subtype wins over a control subtype, and State is used when neither
            ' matched. For example, HeatTemp gets SetHeat, SpaceTemp gets Temperature, and
            ' ActiveStage falls through to State.
            If tempStatus <> Identification.EThermostatStatusFeatureSubType.Setpoint Then
                typeCurrent.SubType = tempStatus
            Else
                If tempControl <> 10 Then
                    typeCurrent.SubType = tempControl
                Else
                    typeCurrent.SubType = Identification.EThermostatStatusFeatureSubType.State
                End If
            End If
            hs.UpdatePropertyByRef(oMQTT.Ref, EProperty.DeviceType, typeCurrent)

            ' When a control use was chosen, every existing control across the full value range is
            ' cleared and added back with that use.
            If oControlView <> 0 Then
                Dim myControls As Controls.StatusControlCollection = hs.GetStatusControlCollectionByRef(.Ref)
                Dim allControls As List(Of Controls.StatusControl) = myControls.GetControlsForRange(Int32.MinValue, Int32.MaxValue)
                If allControls IsNot Nothing Then
                    hs.ClearStatusControlsByRef(.Ref)
                    For Each control As Controls.StatusControl In allControls
                        control.ControlUse = oControlView
                        hs.AddStatusControlToFeature(.Ref, control)
                    Next
                End If
            End If
        End With
    End Sub
    ''' <summary>
    ''' Entry point for commands: sSource is the feature topic, for example Venstar/thermo:HeatTemp,
    ''' and nValue is the chosen value. The item is only queued; the worker does the HTTP work, and
    ''' it runs only while polling is active.
    ''' </summary>
    Public Sub SendVenstarCommand(ByVal sSource As String, ByVal nValue As Double)
        Dim objCommand As New strVenstarCommand
        objCommand.Source = sSource
        objCommand.Value = nValue
        SyncLock oVenstarCollection.SyncRoot
            oVenstarCollection.Enqueue(objCommand)
            oVenstarQueueWaiting.Set()
        End SyncLock
    End Sub
    ''' <summary>
    ''' Worker loop started by StartVenstarThread. It drains the queue, then waits on
    ''' oVenstarQueueWaiting, and it exits once shutdown is set or the timer is disabled. Poll items
    ''' refresh every thermostat in order; command items are checked, expanded into a form body,
    ''' posted to /control and followed by an info refresh.
    ''' </summary>
    Private Sub VenstarCommand()
        Dim success As Boolean
        Dim vCount As Integer
        Dim objCommand As strVenstarCommand
        Dim oRequest As HttpWebRequest
        While Not gShutdown And venstarTimer.Enabled
            Try
                SyncLock oVenstarCollection.SyncRoot
                    vCount = oVenstarCollection.Count
                End SyncLock

                ' The count is re-read under the lock after each item, so items queued in the
                ' meantime are handled before the worker waits again.
                While vCount > 0 AndAlso Not gShutdown AndAlso venstarTimer.Enabled
                    Try
                        SyncLock oVenstarCollection.SyncRoot
                            objCommand = CType(oVenstarCollection.Dequeue, strVenstarCommand)
                        End SyncLock
                        Dim source As String = objCommand.Source
                        Dim value As Double = objCommand.Value

                        ' One poll item queries every thermostat in turn, each request allowed up
                        ' to the 3000 ms timeout.
                        If source = "" Then ' this is signal to poll
                            venstarPollBusy = True
                            For iPoll As Integer = 0 To gVenstarIP.Length - 1
                                GetMobileStatus(iPoll)
                            Next
                            venstarPollBusy = False
                        Else
                            ' Takes the host from the topic: Venstar/thermo:Mode becomes
                            ' Venstar/thermo/Mode, and element 1 is thermo.
                            Dim sAction As String = source.Replace(":", "/").Split("/")(1)
                            Dim oResponse As HttpWebResponse = Nothing
                            Dim oStream As Stream = Nothing
                            Dim response As String = ""
                            Dim sResponse As String = ""
                            Dim oMQTT As New MqttReport
                            Dim xx As Boolean = False
                            success = False
                            ' Setting xx to True means the command will not be posted.
                            If Not MQTTReceiveDictionary.TryGetValue(source, oMQTT) Then
                                hsWritelog("branelorMQTT Debug", "venstar Command Source not recognized: " & source)
                                xx = True
                            End If

                            ' enforce any setpoint limitations
                            ' if proceeding with command, assemble command
                            Dim iHouse As Integer = FindHouse(source)
                            Dim sTemp As String = oMQTT.Template
                            If source.EndsWith("Mode") Then
                                ' Example: switching to Auto with heat at 72 and cool at 70 sends
                                ' mode=3&cooltemp=70&heattemp=69, lowering heat to one below cool.
                                ' If the setpoints are already apart, the mode's own template is
                                ' used unchanged. A missing HeatTemp or CoolTemp entry makes the
                                ' dictionary indexer throw, and the inner handler then empties the
                                ' queue.
                                If value = 3 Then ' auto.  Prevent the possibility of a wronge setpoint/mode combination
                                    Dim sSetpointHeat As String = Replace(source, "Mode", "HeatTemp")
                                    Dim sSetpointCool As String = Replace(source, "Mode", "CoolTemp")
                                    Dim sHeat As String = MQTTReceiveDictionary(sSetpointHeat).Payload
                                    Dim sCool As String = MQTTReceiveDictionary(sSetpointCool).Payload
                                    If IsNumeric(sCool) AndAlso IsNumeric(sHeat) Then
                                        If CDbl(sCool) <= CDbl(sHeat) Then
                                            sHeat = (CInt(sCool) - 1).ToString
                                            hsWritelog(PLUGIN_NAME, "Venstar Heat Setpoint set to " & sHeat & " because mode changed to Auto and needs to be below cool setpoint of " & sCool)
                                            sTemp = ("mode=3&cooltemp=" & sCool & "&heattemp=" & sHeat)
                                        End If
                                    End If
                                End If
                            ElseIf source.EndsWith("HeatTemp") Then
                                ' A setpoint request is dropped when it leaves the cool setpoint
                                ' less than the device's setpointdelta above the heat setpoint.
                                ' With a delta of 2 and cool at 75, a heat request of 74 is not
                                ' sent and 73 is. Payloads are in the unit's own scale, so a
                                ' Celsius unit shown in Fahrenheit compares the request as its
                                ' template sends it, in Celsius.
                                Dim nSetpoint As Double = If(oMQTT.Transform.Expression <> "", Math.Round((value - 32) / 1.8), value)
                                Dim oOther As New MqttReport
                                If MQTTReceiveDictionary.TryGetValue(Replace(source, "HeatTemp", "CoolTemp"), oOther) AndAlso CDbl(oOther.Payload) - nSetpoint < gSetpointDelta(iHouse) Then
                                    hsWritelog(PLUGIN_NAME, "Venstar Heat Setpoint delta must be at least " & gSetpointDelta(iHouse).ToString & ", Cool at " & oOther.Payload & ", trying To Set To " & value.ToString)
                                    xx = True
                                End If
                            ElseIf source.EndsWith("CoolTemp") Then
                                ' Mirror of the heat check: with a delta of 2 and heat at 70, a
                                ' cool request of 71 is dropped and 72 is sent. A Fahrenheit
                                ' display value of 72 is first turned back into ROUND(40/1.8) = 22
                                ' before the comparison.
                                Dim nSetpoint As Double = If(oMQTT.Transform.Expression <> "", Math.Round((value - 32) / 1.8), value)
                                Dim oOther As New MqttReport
                                If MQTTReceiveDictionary.TryGetValue(Replace(source, "CoolTemp", "HeatTemp"), oOther) AndAlso nSetpoint - CDbl(oOther.Payload) < gSetpointDelta(iHouse) Then
                                    hsWritelog(PLUGIN_NAME, "Venstar Cool Setpoint delta must be at least " & gSetpointDelta(iHouse).ToString & ", Heat at " & oOther.Payload & ", trying to set to " & value.ToString)
                                    xx = True
                                End If
                            End If
                            If Not xx Then
                                ' The value replaces $$VALUE:, which may sit inside the reverse
                                ' conversion; ExpandedPayload then expands the rest of the
                                ' template, including the placeholders for the other setpoint.
                                Dim sRequest As String = ExpandedPayload(Replace(sTemp, "$$VALUE:", value.ToString), oMQTT, "", 0, "")

                                Try
                                    Dim done As Boolean = False
                                    ' The request is built for the host and switched to POST with
                                    ' the form body. An error while writing is recorded in
                                    ' sResponse, which stops the response from being read.
                                    oRequest = venstarRequest(sAction, "/control")
                                    oRequest.Method = "POST"
                                    Dim byteArray As Byte() = Encoding.UTF8.GetBytes(sRequest)
                                    oRequest.ContentLength = byteArray.Length
                                    oStream = oRequest.GetRequestStream()
                                    oStream.Write(byteArray, 0, byteArray.Length)
                                Catch ex As Exception
                                    sResponse = ex.Message
                                    hsWritelogEx("branelorMQTT Debug", "venstar Command Error", ex)
                                Finally
                                    If oStream IsNot Nothing Then
                                        oStream.Close()
                                    End If
                                End Try
                                If sResponse = "" Then
                                    Try
                                        oResponse = oRequest.GetResponse
                                        Using oReader As StreamReader = New StreamReader(oResponse.GetResponseStream())
                                            response = oReader.ReadToEnd()
                                        End Using
                                    Catch ex As Exception
                                        sResponse = ex.Message
                                        hsWritelogEx("branelorMQTT Debug", "venstar Command 2", ex)
                                    Finally
                                        If oResponse IsNot Nothing Then
                                            oResponse.Close()
                                            oResponse.Dispose()
                                        End If
                                    End Try
                                End If

                                ' Only a reply containing success counts; an empty reply after an
                                ' error also counts as a failure and is logged with the request
                                ' body.
                                If Not response.Contains("success") Then
                                    success = False
                                    hsWritelog("branelorMQTT Debug", "Venstar Command Failure " & sResponse & " for " & sRequest)
                                Else
                                    success = True
                                End If

                            End If
                            ' After a successful command, the info reply is fetched at once and
                            ' the features are rebuilt, so HomeSeer shows the new state without
                            ' waiting for the next poll.
                            If success Then
                                ' refresh
                                oRequest = venstarRequest(sAction, "/query/info")
                                response = SubmitGet(oRequest)
                                success = Not (response.Contains("~"))
                                If response <> "" AndAlso success Then
                                    oVenstarInfo = ToClass(Of VenstarInfo)(response, Nothing)
                                    CreateVenstarInfoFeatures(iHouse, oVenstarInfo)
                                End If

                            End If
                        End If
                        SyncLock oVenstarCollection.SyncRoot
                            vCount = oVenstarCollection.Count
                        End SyncLock
                    Catch ex As Exception
                        ' Any error while handling an item drops every queued item, pending polls
                        ' included; the next timer tick queues a new poll.
                        SyncLock oVenstarCollection.SyncRoot
                            oVenstarCollection.Clear()
                        End SyncLock
                        vCount = 0
                        venstarPollBusy = False
                    End Try
                End While

            Catch ex As Exception
                hsWritelogEx(PLUGIN_NAME, "venstarCommand Thread", ex)
            End Try
            ' The worker waits only while still running; after shutdown or a disabled timer, the
            ' loop condition ends the thread.
            If Not gShutdown And venstarTimer.Enabled Then oVenstarQueueWaiting.WaitOne()
        End While
    End Sub
    ''' <summary>
    ''' Maps a topic such as Venstar/thermo:HeatTemp to the index of thermo in gVenstarIP by taking
    ''' the text before the colon and then the part after the first slash. An unmatched host gives
    ''' 0, the first thermostat.
    ''' </summary>
    Private Function FindHouse(ByVal sSource As String) As Integer
        Dim sLparts As String()
        sLparts = sSource.Split(":")
        Dim sparts As String()
        sparts = sLparts(0).Split("/")
        For i As Integer = 0 To gVenstarIP.Length - 1
            If sparts(1) = gVenstarIP(i) Then
                Return i
            End If
        Next
        Return 0
    End Function

    Private Function venstarRequest(ByVal sIP As String, sEndpoint As String) As HttpWebRequest
        Dim oRequest As HttpWebRequest
        Try
            Dim oUrl As New Uri("http://" & sIP & sEndpoint)
            ServicePointManager.Expect100Continue = False

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
            oRequest = WebRequest.Create(oUrl)
            Dim myWebHeaderCollection As WebHeaderCollection = New WebHeaderCollection
            oRequest.Headers = myWebHeaderCollection
            oRequest.ContentType = "application/x-www-form-urlencoded"
            oRequest.Accept = "application/json"
            oRequest.UserAgent = "branelorMQTT"
            oRequest.KeepAlive = True
            oRequest.Host = sIP
            oRequest.ServicePoint.Expect100Continue = False
            oRequest.Timeout = 3000
            oRequest.Method = "GET"
        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "venstarRequest", ex)
            oRequest = Nothing
        End Try
        Return oRequest
    End Function
    ''' <summary>
    ''' Sends the request as GET and returns the body text. Any exception, including the one
    ''' GetResponse raises for an error status, comes back as a tilde followed by the message, which
    ''' is how GetMobileStatus and VenstarCommand spot failures. The text built in the Finally block
    ''' when there is no response is only logged.
    ''' </summary>
    Private Function SubmitGet(ByVal request As HttpWebRequest) As String
        Dim response As HttpWebResponse = Nothing
        Dim sReturn As String = ""
        Dim sResponseText As String
        Dim sUri As String = request.Address.ToString()
        Dim sErrorSource As String = request.Address.ToString

        request.Method = "Get"
        Try
            response = request.GetResponse()
            If response IsNot Nothing Then
                Using reader As StreamReader = New StreamReader(response.GetResponseStream())
                    sResponseText = reader.ReadToEnd()
                End Using
            Else
                sResponseText = "~Venstar no Response for " & sErrorSource
                hsWritelog("branelorMQTT Debug", "venstar Get No Response for " & sErrorSource)
            End If
        Catch ex As Exception
            sResponseText = "~" & ex.Message
            hsWritelogEx("branelorMQTT Debug", "Venstar Response Error for " & sErrorSource, ex)
        Finally
            If response Is Nothing Then
                sReturn = sReturn & "~VenstarEquipment Finally no Response for " & sErrorSource
                hsWritelog("branelorMQTT Debug", sReturn)
            Else
                response.Close()
                response.Dispose()
            End If
        End Try
        Return sResponseText
    End Function
    ''' <summary>
    ''' Collects distinct hosts from location text by taking whatever sits between each // and the
    ''' next slash, then stores them as the thermostat list.
    ''' </summary>
    Public Sub Discovery()
        Dim testString As String = "Thu Apr 24 2014 12: 22:12 GMT-0700 (PDT) RECEIVER received from 192.168.1.104 " & vbCrLf &
            "HTTP/ 1.1 200 OK" & vbCrLf &
            "Cache-Control: max-age = 300" & vbCrLf &
            "ST:     Venstar : thermostat : ecp" & vbCrLf &
            "Location: http : //192.168.1.104/" & vbCrLf &
            "USN:    colortouch : ecp : 78:c4 : 0e:01:66:58:name : TEST1 : Type : residential" & vbCrLf &
            vbCrLf &
            "Thu Apr 24 2014 12: 22:12 GMT-0700 (PDT) RECEIVER received from 192.168.1.102 " & vbCrLf &
            "HTTP/ 1.1 200 OK" & vbCrLf &
            "Cache-Control: max-age = 300" & vbCrLf &
            "ST:     Venstar : thermostat : ecp" & vbCrLf &
            "Location: http : //192.168.1.102/" & vbCrLf &
            "USN:    colortouch : ecp : 78:c4 : 0e:01:67:c7 : name : TEST2 : Type : commercial" & vbCrLf
        Dim i As Integer = 1
        Dim V = New List(Of String)
        While (True)
            Dim m1 As Integer = InStr(i, testString, "//")
            If m1 = 0 Then Exit While
            Dim m2 As Integer = InStr(m1 + 2, testString, "/")
            If m2 = 0 Then Exit While

            ' InStr positions are 1-based and Substring is 0-based, so this starts just after the
            ' // and stops before the closing slash: for x//ab/, m1 is 2, m2 is 6, and the result
            ' is ab.
            Dim Q = testString.Substring(m1 + 1, m2 - m1 - 2)
            ' A repeated host is kept only once.
            If Not V.Contains(Q) Then V.Add(Q)
            ' The search resumes after the closing slash, so each location is read once.
            i = m2 + 1
        End While
        ' The found addresses replace the first entries, and the list grows when more are found
        ' than are configured. It is stored through the IP setter, which sizes the per-thermostat
        ' arrays to match and saves the list to the INI file; the model list is padded to match as
        ' at start-up.
        Dim aIP() As String = If(gVenstarIP, New String() {})
        ' Example: with three configured and two found, the first two entries are replaced and the
        ' third is kept; with one configured and two found, the array grows to two.
        If aIP.Length < V.Count Then ReDim Preserve aIP(V.Count - 1)
        V.CopyTo(aIP)
        IP = aIP
        ReDim Preserve gVenstarInformation(0 To gVenstarIP.Length - 1)
    End Sub
End Class


#End Region
