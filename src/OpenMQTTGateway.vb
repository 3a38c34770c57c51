Imports System.Timers
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Identification
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Text


'Implements OpenMQTTGateway/Bluetooth capable support devices
'Implements Generic Shelly devices
Public Class OpenMQTTGateway


    Const DISCOVER = 0 'Recieved Payload contains information for all devices attached to the base station
    Const UPDATE = 1 'Recieved Payload contains information for a specific sensor attached to the base station
    Const IGNORE = 2 'Recieved Payload contains information for a specific sensor that is not to be updated

    Const BLACKLIST = True 'Services that feed payloads into OMG use a scene filter to limit these payloads
    Const WHITELIST = False 'If ANY scene filter sets the accept flag then all payloads are fed into OMG and this is then used to limit what is processes

    Dim iBroker As Integer = 0 'index of Broker to be used when publishing
    ''' <summary>
    ''' The key is the first two topic segments of a base station and the value is the broker of
    ''' the first report seen for it.
    ''' </summary>
    Dim bluetoothTopicList As Dictionary(Of String, Integer) 'List of Bluetooth topics
    Dim WithEvents PeriodicStatusTimer As New Timers.Timer 'Time object used to reset Shelly button and motion status after an interval
    ''' <summary>
    ''' The key is a feature ref and the value is the number of timer ticks left before it is
    ''' set back to 0.
    ''' </summary>
    Dim ResetList As New Dictionary(Of Integer, Integer) 'Devices whose status needs to be cleared periodically

    Public WriteOnly Property Broker As Integer
        Set(value As Integer)
            iBroker = value
        End Set
    End Property

    'Constructor
    Public Sub New()
        ' The timer is created stopped and runs only while ResetList has entries; the 1000 ms
        ' interval makes the ResetList counts into seconds.
        With PeriodicStatusTimer
            .Stop()
            .Interval = 1000
            .AutoReset = True
        End With
    End Sub

    'Called when receiving both Discovery and Configuration data
    'Sends the MQTTtoBT commands to configure the whitelist, blacklist, sensor types, etc
    Public Sub SetupOMGConfiguration()

        'Set the filter list for everything
        SendFilterlist(BLACKLIST)

        'Send the sensors only flag
        SendSensorOnly()

        ' Every other call here loops over bluetoothTopicList, which stays Nothing until
        ' SendFilterlist rebuilds it, so the SendFilterlist call must stay first or the loops
        ' throw NullReferenceException.
        If gOMGEnable = 0 Then
            'Disable All black/white listing and allow immediate report
            SendUseWhiteList(WHITELIST)
            SendEnable(True)
        ElseIf gOMGEnable = 1 Then
            'Enable Black List listing only and allow immediate report
            SendFilterlist(False)
            SendUseWhiteList(BLACKLIST)
            SendEnable(True)
        Else
            'Disable the feed entirely
            SendEnable(False)
        End If

    End Sub

    'Reset button/motion devices
    Private Sub PeriodicStatusTimer_Elapsed(Sender As Object, e As ElapsedEventArgs) Handles PeriodicStatusTimer.Elapsed

        Try
            ' On shutdown the timer stops without resetting pending features.
            If gShutdown Then
                PeriodicStatusTimer.Stop()
                Return
            End If

            SyncLock Me.ResetList
            If Me.ResetList.Count > 0 Then

                ''Copy the dictionary keys
                Dim aKeys(Me.ResetList.Count - 1) As Integer
                ' The keys are copied because the loop changes and removes entries, and a
                ' dictionary cannot be changed while its own key collection is being
                ' enumerated.
                Me.ResetList.Keys.CopyTo(aKeys, 0)

                Dim bCheckComleteFlag As Boolean = True

                'Process counters for all IDs in the reset list
                For Each iKey As Integer In aKeys
                    ' Each value is the number of remaining one-second ticks; entries already
                    ' at zero or below are skipped, never removed, and do not keep the timer
                    ' running.
                    Dim iCount As Integer = Me.ResetList.Item(iKey)

                    If iCount > 0 Then
                        iCount = iCount - 1
                        Me.ResetList(iKey) = iCount

                        If iCount <= 0 Then
                            ' Zero matches the "off" state of buttons and the "nomotion" state
                            ' of motion features.
                            hs.UpdateFeatureValueByRef(iKey, 0)
                            Me.ResetList.Remove(iKey)
                        Else
                            bCheckComleteFlag = False
                        End If

                    End If
                Next

                'Check if timer needs to continue counting off features to be reset
                If bCheckComleteFlag Then
                    PeriodicStatusTimer.Stop()
                End If

            Else
                PeriodicStatusTimer.Stop()
            End If
            End SyncLock

        Catch ex As Exception
            ' The log line includes the number of pending resets at the time of the failure.
            hsWritelogEx("branelorMQTT Debug", "OMG PeriodicStatusTimer Count" & Me.ResetList.Count.ToString, ex)
        End Try

    End Sub

    'Send the command to configure the /commands payload reporting
    Private Sub SendSensorOnly()

        For Each sTopic As String In bluetoothTopicList.Keys
            DefaultPublish(sTopic & "/commands/MQTTtoBT/config", "{""onlysensors"":true}", iBroker, True)
        Next

    End Sub

    'Send the command to configure the /commands whitelist
    Private Sub SendUseWhiteList(bUse As Boolean)

        ''Setup whitelist/blacklist strings
        Dim sUse As String
        ' The flag is inverted on the wire: True (BLACKLIST) sends ignoreWBlist false so the
        ' gateway applies its lists, and False (WHITELIST) sends ignoreWBlist true so all
        ' lists are ignored.
        If bUse Then
            sUse = "false"
        Else
            sUse = "true"
        End If

        ''Publish the whitlelist and blacklist to the bluetooth device
        For Each sTopic As String In bluetoothTopicList.Keys
            DefaultPublish(sTopic & "/commands/MQTTtoBT/config", "{""ignoreWBlist"":" & sUse & "}", iBroker, True)
        Next

    End Sub

    'Send the command to enable bluetooth processing and /commands
    Private Sub SendEnable(bUse As Boolean)

        ''Setup whitelist/blacklist strings
        Dim sUse As String
        If bUse Then
            sUse = "true"
        Else
            sUse = "false"
        End If

        ''Publish the whitlelist and blacklist to the bluetooth device
        For Each sTopic As String In bluetoothTopicList.Keys
            DefaultPublish(sTopic & "/commands/MQTTtoBT/config", "{""enabled"":" & sUse & "}", iBroker, True)
        Next

    End Sub

    'Setup the whitelist or blacklist filter
    Private Sub SendFilterlist(bBlacklist As Boolean)

        'Setup blacklist/whitelist string
        Dim sb As New StringBuilder
        Dim OMGDevlist As New List(Of String)
        ' The topic list is rebuilt on each call, so each base station is reached only if at
        ' least one four-segment OMG report from it is still in MQTTReceiveDictionary.
        bluetoothTopicList = New Dictionary(Of String, Integer)
        sb.Append("[")

        'Create blacklist or whitlist for each base connected via MQTT
        Dim keys() As String = MQTTReceiveDictionaryKeys()
        For Each key As String In keys

            Dim r As MqttReport = MQTTReceiveDictionary.Item(key)
            'Add to the list if the source is an OMG device
            If OMGDevice(r.Source) AndAlso Not r.Source.StartsWith("ShellyBLU") Then
                Dim bUse As Boolean
                If bBlacklist Then
                    bUse = r.Reject
                Else
                    bUse = r.Accept
                End If

                ' A source looks like base/gateway/BTtoMQTT/MAC:feature; the part before ":"
                ' identifies the device, and its first two segments identify the base station.
                Dim sTopic As String = r.Source.Split(":")(0)
                Dim sSplit() As String = sTopic.Split("/")

                If sSplit.Length = 4 Then

                    ' Each device topic is taken once, so the first report found for a device
                    ' decides whether its MAC is listed, even if its other features carry a
                    ' different Accept or Reject flag.
                    If Not OMGDevlist.Contains(sTopic) Then
                        OMGDevlist.Add(sTopic)

                        'Build up the bluetooth topic list
                        Dim sBluetoothTopic As String = sSplit(0) & "/" & sSplit(1)
                        If Not bluetoothTopicList.ContainsKey(sBluetoothTopic) Then
                            bluetoothTopicList.Add(sBluetoothTopic, r.Broker)
                        End If

                        'Add the MAC addres to the list
                        If bUse Then

                            ' A 12-character MAC such as AABBCCDDEEFF expands to
                            ' AA:BB:CC:DD:EE:FF, which is 17 characters; anything else is left
                            ' out of the list.
                            Dim sMAC As String = HexExpand(sTopic)
                            If sMAC.Length = 17 Then
                                ' sb starts with "[", so a length above 1 means an entry is
                                ' already present and a separator is needed.
                                If sb.Length > 1 Then
                                    sb.Append(",")
                                End If
                                sb.Append("""")
                                sb.Append(sMAC)
                                sb.Append("""")
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' This closes the JSON array and the object that is opened in front of the list below,
        ' giving e.g. {"black-list":["AA:BB:CC:DD:EE:FF"]}.
        sb.Append("]}")

        'Build the final command string
        Dim sblist As String = sb.ToString
        If bBlacklist Then
            sblist = "{""black-list"":" & sblist
        Else
            sblist = "{""white-list"":" & sblist
        End If

        'Send the the filter list to all connected bluetooth base stations
        ''Publish the whitlelist and blacklist to the bluetooth device
        For Each sTopic As String In bluetoothTopicList.Keys
            DefaultPublish(sTopic & "/commands/MQTTtoBT/config", sblist, iBroker, True)
        Next

    End Sub

    'Setup the HEX expanded MAC address
    Private Function HexExpand(sSource As String) As String

        ' The MAC is the last of four topic segments and must have an even length, since it is
        ' read two characters at a time; any other segment count gives an empty string.
        Dim sDevice() As String = sSource.Split(":")
        Dim sSplit() As String = sDevice(0).Split("/")
        Dim sb As New StringBuilder
        If sSplit.Length = 4 Then
            Dim sMAC As String = sSplit(sSplit.Length - 1)
            For i As Integer = 0 To sMAC.Length - 1 Step 2
                If sb.Length > 0 Then
                    sb.Append(":")
                End If
                sb.Append(sMAC.Substring(i, 2))
            Next
        End If

        Return sb.ToString

    End Function

    'Process payloads for devices connected via OMG
    Public Sub ProcessPayload(sTopic As String, PayloadList As Dictionary(Of String, String))

        Try

            'Check if the Bluetooth Manufacturer is from Shelly
            Dim sDeviceType As String = ""
            If PayloadList.TryGetValue("brand", sDeviceType) Then

                If sDeviceType = "Shelly" Then
                    'Extract the device template
                    Dim iIndex As Integer = InStrRev(sTopic, "/")
                    If iIndex = 0 Then
                        hsWritelog("branelorMQTT Debug", "OMG Topic ill-formed " & sTopic)
                        Return
                    End If
                    Dim sSubtopic As String = sTopic.Substring(iIndex)
                    Dim sNormalisedTopic As String = sTopic

                    'Create a parent device if it doesn't exist
                    Dim bSkipChildProcessing As Boolean = False
                    Dim bSkipParentProcessing As Boolean = False
                    Dim iParentRef As Integer = -1
                    ' A negative NewParent result is taken as the negated ref of a parent
                    ' already owned by another topic, so no new children are made and the
                    ' other topic's features are copied below instead.
                    If Not ParentDictionary.TryGetValue(sNormalisedTopic, iParentRef) Then
                        iParentRef = NewParent(sNormalisedTopic)
                        'Check if a new parent has been created
                        If iParentRef < 0 Then
                            bSkipChildProcessing = True
                            bSkipParentProcessing = True
                            iParentRef = -iParentRef
                        End If
                    Else
                        bSkipChildProcessing = True
                    End If

                    Dim bButton As Boolean = PayloadList.ContainsKey("button")
                    Dim bMotion As Boolean = PayloadList.ContainsKey("mot")

                    'A new parent device has been created
                    If Not bSkipChildProcessing Then

                        'Set the device type string
                        hs.UpdatePropertyByRef(iParentRef, EProperty.Interface, "shellies")
                        hs.UpdatePropertyByRef(iParentRef, EProperty.DeviceType, "shellies")

                        'Add children of parent
                        If bButton Then
                            ShellyButton(sTopic, iParentRef)
                        ElseIf bMotion Then
                            ShellyMotion(sTopic, iParentRef)
                        ElseIf PayloadList.ContainsKey("open") Then
                            ShellyContact(sTopic, iParentRef)
                        ElseIf PayloadList.ContainsKey("temp") Then

                        End If

                    ElseIf bSkipParentProcessing Then
                        'Update existing parent device
                        Dim sPrefix As String = "+/+/BTtoMQTT/" & sSubtopic

                        ' This copies the accepted features of every other topic that maps to
                        ' the same parent, rebased onto this topic, but only where that
                        ' topic's batt report is accepted.
                        For Each stp As String In ParentDictionary.Keys
                            If stp <> sTopic Then
                                If ParentDictionary.Item(stp) = iParentRef Then
                                    ' The keys are copied first because
                                    ' MQTTReceiveDictionaryAdd below adds to the same
                                    ' dictionary inside the loop.
                                    Dim sChildKeys() As String = MQTTReceiveDictionaryKeys()
                                    For Each sChildKey As String In sChildKeys

                                        'Add VDs to existing parent
                                        Dim sChild() As String = sChildKey.Split(":")
                                        If sChild(0) = stp AndAlso sChild.Length > 1 Then

                                            'Only copy the battery state if enabled
                                            Dim r As New MqttReport

                                            'If an existing child has the status enabled then add any other VDs using the update status
                                            If MQTTReceiveDictionary.TryGetValue(stp & ":batt", r) Then
                                                If r.Accept Then
                                                    Dim rNew As MqttReport = MQTTReceiveDictionary.Item(sChildKey).Clone
                                                    If rNew.Accept Then
                                                        rNew.Source = sTopic & ":" & sChild(1)

                                                        'Check if this report is a duplicate
                                                        Dim rUpdate As New MqttReport
                                                        ' If the rebased source already exists, only its
                                                        ' Accept and Ref are taken over so its other
                                                        ' settings are kept.
                                                        If MQTTReceiveDictionary.TryGetValue(rNew.Source, rUpdate) Then
                                                            rUpdate.Accept = rNew.Accept
                                                            rUpdate.Ref = rNew.Ref
                                                            SaveReceive(rUpdate)
                                                        Else
                                                            MQTTReceiveDictionaryAdd(rNew.Source, rNew)
                                                            SaveReceive(rNew)
                                                        End If
                                                    End If
                                                End If

                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        Next

                    End If

                    If bButton Then
                        Dim sButtonSource As String = sTopic & ":button"
                        Dim r As New MqttReport
                        ' A reset is queued only once the feature exists and has a ref other
                        ' than -1, so reports arriving before the device is set up are not
                        ' reset.
                        If MQTTReceiveDictionary.TryGetValue(sButtonSource, r) Then
                            Dim iButtonRef As Integer = MQTTReceiveDictionary.Item(sButtonSource).Ref
                            If iButtonRef <> -1 Then
                                SyncLock ResetList
                                If ResetList.ContainsKey(iButtonRef) Then
                                    ' A press always restarts the countdown at one tick, so
                                    ' the button reads "press" for about one second after the
                                    ' last press.
                                    ResetList(iButtonRef) = 1
                                Else
                                    ResetList.Add(iButtonRef, 1)
                                End If
                                PeriodicStatusTimer.Start()
                                End SyncLock
                            End If
                        End If

                    ElseIf bMotion Then
                        Dim sMotionSource As String = sTopic & ":mot"
                        Dim r As New MqttReport
                        If MQTTReceiveDictionary.TryGetValue(sMotionSource, r) Then
                            Dim iButtonRef As Integer = MQTTReceiveDictionary.Item(sMotionSource).Ref
                            If iButtonRef <> -1 Then

                                SyncLock ResetList
                                If ResetList.ContainsKey(iButtonRef) Then
                                    ' A motion report restarts the countdown at ten ticks, so
                                    ' motion holds for about ten seconds after the last
                                    ' report.
                                    ResetList(iButtonRef) = 10
                                Else
                                    ResetList.Add(iButtonRef, 10)
                                End If

                                PeriodicStatusTimer.Start()
                                End SyncLock

                            End If
                        End If
                        ' A motion payload ends processing here.
                        Return
                    End If

                ElseIf sDeviceType = "SwitchBot" Then
                    If oSwitchbot Is Nothing Then Return

                    'Extract the Device Type
                    Dim sSplit() As String = sTopic.Split("/")
                    ' Only base/gateway/BTtoMQTT/id topics are handled; the fourth segment is
                    ' used as the deviceId.
                    If sSplit.Length <> 4 Then Return
                    Dim sModel As String = ""
                    If Not PayloadList.TryGetValue("model", sModel) Then Return
                    ' The key has the form Switchbot/<id>/<model>, e.g. Switchbot/AABB/Bot.
                    Dim sTopicKey As String = "Switchbot/" & sSplit(3) & "/" & sModel

                    If sModel = "Bot" Then

                        'Populate and send a Switchbot style payload
                        Dim sPayload As String = "{""statusCode"":100," &
                                """body"":{""deviceId"":""" & sSplit(3) & """," &
                                """deviceType"":""Bot""," &
                                """hubDeviceId"":""" & sSplit(0) & "-" & sSplit(1) & """," &
                                """version"":""V6.4""," &
                                """power"":""" & PayloadList.Item("state") & """," &
                                """battery"":" & PayloadList.Item("batt") & "," &
                                """deviceMode"":""" & PayloadList.Item("mode") & """}," &
                                """message"":""success""}"
                        oSwitchbot.ProcessReceivedData(sPayload, sModel, sTopicKey)


                    ElseIf sModel = "Contact Sensor" Then
                        Dim sPayload As String

                        'Populate and send a Switchbot style payload

                        'Translate time format
                        Dim sOpenState As String = PayloadList.Item("contact")
                        ' Any contact value starting with "time" is passed on as
                        ' "timeOutNotClose".
                        If sOpenState.StartsWith("time") Then sOpenState = "timeOutNotClose"

                        ' The motion and batt values are inserted unquoted, so they must
                        ' already be JSON literals.
                        sPayload = "{""statusCode"":100," &
                                    """body"":{""deviceId"":""" & sSplit(3) & """," &
                                    """deviceType"":""Contact Sensor""," &
                                    """hubDeviceId"":""" & sSplit(0) & "-" & sSplit(1) & """," &
                                    """moveDetected"":" & PayloadList.Item("motion") & "," &
                                    """brightness"":""" & PayloadList.Item("lightlevel") & """," &
                                    """openState"":""" & sOpenState & """," &
                                    """version"":""V1.0""," &
                                    """battery"":" & PayloadList.Item("batt") & "}," &
                                    """message"":""success""}"
                        oSwitchbot.ProcessReceivedData(sPayload, sModel, sTopicKey)

                    ElseIf sModel = "Plug Mini (US)" Then

                    End If
                End If
            End If

        Catch ex As Exception
            ' Only the payload key names are logged, which shows which expected key was
            ' missing.
            Dim sKeys(PayloadList.Count - 1) As String
            PayloadList.Keys.CopyTo(sKeys, 0)
            hsWritelogEx("branelorMQTT Debug", "OpenMQTTGateway ProcessPayload " & sTopic & " " & Join(sKeys, ","), ex)
        End Try

    End Sub

    'Check if the bluetooth address has already been allocated a virtual device
    'If it has then return the Ref otherwise -1
    Private Function DevicePreviouslyDiscovered(sBluetoothId As String) As Integer

        ''If the topic has already been seen then update associated virtual devices
        Dim keys() As String = MQTTReceiveDictionaryKeys()

        'Check if an Ref matching the bluetooth address is known
        For Each key As String In keys
            ' This returns the first key in dictionary order that ends with the id and has a
            ' ref other than -1.
            If key.EndsWith(sBluetoothId) Then
                Dim iRef As Integer = MQTTReceiveDictionary.Item(key).Ref
                If iRef <> -1 Then
                    Return iRef
                End If
            End If
        Next

        Return -1

    End Function

    'Process payloads for Shelly door/window features
    Private Sub ShellyContact(sTopic As String, ByVal iParentRef As Integer)

        Dim iIndex As Integer = InStrRev(sTopic, "/")
        Dim sSubtopic As String = sTopic.Substring(iIndex)

        'Update the parent device type string
        hs.UpdatePropertyByRef(iParentRef, EProperty.Device_SubType, "SBDW_002C-" & sTopic.Substring(iIndex))

        'Define the child device names
        Dim aFeatures As String() = {"batt", "lux", "rot", "open"}
        ' aFeatures, aVDPairs, aSuffix and aDecimals are parallel and are indexed by the same
        ' i.
        Dim aVDPairs As Integer() = {ePairType.VoltageBattery, ePairType.Lightness_Lux, ePairType.Rotation, ePairType.Contact}

        ' Chr(176) is the degree sign used as the rotation suffix.
        Dim aSuffix As String() = {" %", " lux", " " & Chr(176), " "}
        Dim aDecimals As Integer() = New Integer() {0, 0, 0, 0}

        For i = 0 To aFeatures.Length - 1
            Dim sFeature As String = aFeatures(i)
            Dim r As New MqttReport
            With r
                .Init()
                .Source = sTopic & ":" & sFeature
                ' Only features missing from MQTTReceiveDictionary are created, so calling
                ' this again adds only the missing ones.
                If Not MQTTReceiveDictionary.ContainsKey(.Source) Then
                    .Accept = True
                    .PluginDevice = 1
                    .StatusType = StatusTypes.Number
                    ' Bit value 256 is added on top of DEFAULTMISC for every feature made
                    ' here.
                    .Misc = DEFAULTMISC Or EnumMisc.ShowValues

                    'Build up status conditions
                    Dim aOpenFeatureStatus As String()
                    ' The last entry in the parallel arrays is the two-state feature, which
                    ' gets StatusType 1 and value pairs; the others keep StatusType 2.
                    If i = aVDPairs.Length - 1 Then
                        .StatusType = StatusTypes.Button
                        .AddVGPNew("false", "close", "closed")
                        .AddVGPNew("true", "open", "opened")
                        aOpenFeatureStatus = New String() {"closed", "opened"}
                    Else
                        aOpenFeatureStatus = New String() {}
                    End If

                    Dim sDeviceName As String = "shellies/SBDW_002C-" & sTopic.Substring(iIndex)
                    Dim iRef As Integer = UseNextVirtualDevice(sTopic.Substring(iIndex) & "-" & sFeature, "shellies/shellies", sFeature, iParentRef, False)
                    .Ref = iRef

                    ' The report is registered by source and by ref before the device
                    ' properties are updated from it.
                    MQTTReceiveDictionaryAdd(.Source, r)
                    AddToMQTTRefDictionary(iRef, .Source)
                    SaveReceive(r)
                    hsCommon.UpdateDeviceProperties(r, False)

                    'Setup the number of decimals and suffix
                    ShellyModule.AddGraphic(iRef, aVDPairs(i), aOpenFeatureStatus)

                    'Setup the additional decmal places and suffix
                    Dim aStatusList As List(Of StatusGraphic) = hs.GetPropertyByRef(iRef, EProperty.StatusGraphics)
                    ' The graphics are re-added with a suffix token that refers to the first
                    ' AdditionalStatusData entry, which is set just below to this feature's
                    ' suffix.
                    hs.ClearStatusGraphicsByRef(iRef)
                    For Each sg In aStatusList
                        sg.TargetRange.DecimalPlaces = aDecimals(i)
                        sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                        sg.HasAdditionalData = True
                        hs.AddStatusGraphicToFeature(iRef, sg)
                    Next
                    ' This list has exactly one entry, matching the token index 0 used in the
                    ' graphics above.
                    hs.UpdatePropertyByRef(iRef, EProperty.AdditionalStatusData, New List(Of String) From {aSuffix(i)})

                End If
            End With
        Next

    End Sub

    'Process payloads for Shelly pushbutton
    Private Sub ShellyButton(sTopic As String, ByVal iParentRef As Integer)

        'Update the parent device type string
        Dim iIndex As Integer = InStrRev(sTopic, "/")
        hs.UpdatePropertyByRef(iParentRef, EProperty.Device_SubType, "SBBT_002C-" & sTopic.Substring(iIndex))

        'Define the child device names
        Dim aFeatures As String() = {"batt", "button"}
        Dim aVDPairs As Integer() = {ePairType.VoltageBattery, ePairType.Button}
        Dim aSuffix As String() = {" %", " "}
        Dim aDecimals As Integer() = New Integer() {0, 0}

        For i = 0 To aFeatures.Length - 1
            Dim sFeature As String = aFeatures(i)
            Dim r As New MqttReport
            With r
                .Init()
                .Source = sTopic & ":" & sFeature
                If Not MQTTReceiveDictionary.ContainsKey(.Source) Then
                    .Accept = True
                    .PluginDevice = 1
                    .StatusType = StatusTypes.Number
                    .Misc = DEFAULTMISC Or EnumMisc.ShowValues

                    'Build up the status conditions
                    If i = aVDPairs.Length - 1 Then
                        .StatusType = StatusTypes.Button
                        .AddVGPNew("0", "off", "off")
                        .AddVGPNew("1", "press", "press")
                    End If
                    Dim aPressModes As String() = New String() {"off", "press"}

                    Dim sDeviceName As String = "shellies/SBBT_002C" & sTopic.Substring(iIndex)
                    Dim iRef As Integer = UseNextVirtualDevice(sTopic.Substring(iIndex) & "-" & sFeature, "shellies/shellies", sFeature, iParentRef, False)
                    .Ref = iRef

                    MQTTReceiveDictionaryAdd(.Source, r)
                    AddToMQTTRefDictionary(iRef, .Source)
                    SaveReceive(r)
                    hsCommon.UpdateDeviceProperties(r, False)

                    'Setup the number of decimals and suffix
                    ShellyModule.AddGraphic(iRef, aVDPairs(i), aPressModes)

                    'Setup the additional decmal places and suffix
                    Dim aStatusList As List(Of StatusGraphic) = hs.GetPropertyByRef(iRef, EProperty.StatusGraphics)
                    hs.ClearStatusGraphicsByRef(iRef)
                    For Each sg In aStatusList
                        sg.TargetRange.DecimalPlaces = aDecimals(i)
                        sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                        sg.HasAdditionalData = True
                        hs.AddStatusGraphicToFeature(iRef, sg)
                    Next

                    hs.UpdatePropertyByRef(iRef, EProperty.AdditionalStatusData, New List(Of String) From {aSuffix(i)})

                End If
            End With
        Next

    End Sub

    'Process payloads for Shelly motion sensor
    Private Sub ShellyMotion(sTopic As String, ByVal iParentRef As Integer)

        Dim iIndex As Integer = InStrRev(sTopic, "/")
        hs.UpdatePropertyByRef(iParentRef, EProperty.Device_SubType, "SBMO_003Z-" & sTopic.Substring(iIndex))

        'Define the child device names
        Dim aFeatures As String() = {"batt", "lum", "mot"}
        Dim aVDPairs As Integer() = {ePairType.VoltageBattery, ePairType.Lightness_Lux, ePairType.Generic_On_Off}
        Dim aSuffix As String() = {" %", "", ""}
        ' Only the first three entries are read, one per feature.
        Dim aDecimals As Integer() = New Integer() {0, 0, 0, 0}

        For i = 0 To aFeatures.Length - 1
            Dim sFeature As String = aFeatures(i)
            Dim r As New MqttReport
            With r
                .Init()
                .Source = sTopic & ":" & sFeature
                If Not MQTTReceiveDictionary.ContainsKey(.Source) Then
                    .Accept = True
                    .PluginDevice = 1
                    .StatusType = StatusTypes.Number
                    .Misc = DEFAULTMISC Or EnumMisc.ShowValues

                    'Build up the status conditions
                    Dim aMotionModes As String() = New String() {"nomotion", "motion"}
                    ' The last feature, mot, gets StatusType 1 and the values "0" and "1", so
                    ' the timer's reset to 0 shows "nomotion".
                    If i = aVDPairs.Length - 1 Then
                        .StatusType = StatusTypes.Button
                        .AddVGPNew("0", "nomotion", "nomotion")
                        .AddVGPNew("1", "motion", "motion")
                        aMotionModes = New String() {"nomotion", "motion"}
                    End If

                    Dim sDeviceName As String = "shellies/SBMO_003Z-" & sTopic.Substring(iIndex)
                    Dim iRef As Integer = UseNextVirtualDevice(sTopic.Substring(iIndex) & "-" & sFeature, "shellies/shellies", sFeature, iParentRef, False)
                    .Ref = iRef

                    MQTTReceiveDictionaryAdd(.Source, r)
                    AddToMQTTRefDictionary(iRef, .Source)
                    SaveReceive(r)
                    hsCommon.UpdateDeviceProperties(r, False)

                    'Setup the number of decimals and suffix
                    ShellyModule.AddGraphic(iRef, aVDPairs(i), aMotionModes)

                    'Setup the additional decmal places and suffix
                    Dim aStatusList As List(Of StatusGraphic) = hs.GetPropertyByRef(iRef, EProperty.StatusGraphics)
                    hs.ClearStatusGraphicsByRef(iRef)
                    For Each sg In aStatusList
                        sg.TargetRange.DecimalPlaces = aDecimals(i)
                        sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                        sg.HasAdditionalData = True
                        hs.AddStatusGraphicToFeature(iRef, sg)
                    Next
                    hs.UpdatePropertyByRef(iRef, EProperty.AdditionalStatusData, New List(Of String) From {aSuffix(i)})

                End If
            End With
        Next

    End Sub

End Class
