' Turns each incoming MQTT message into HomeSeer feature updates and new receive entries. The
' constructor decodes and normalises the topic and payload, updates the receive counters and
' status features, and then lets topic-specific branches consume the message, reshape it or create
' devices. Whatever no handler claims is flattened by GetPayloadList and its recursive helpers
' into colon-joined key paths in PayloadList, using the shared arrJSONKey stack and iJSONLevel
' depth. Each flattened key is written through du, which updates a known receive entry or creates
' one and returns a parent ref that the constructor keeps in iParentRef. Unknown topics are then
' registered, and ManageNewMessage receives the final topic, payload and save flags, including
' bSaveParentHistory as accumulated by du. Side paths decode buffered radar frames (MWRadar),
' store image payloads as files (SaveJPG), derive hex colours (XY_RGB, RGB_RGB) and build
' garage-opener devices (Ratdgo).
Imports System.Text
Imports VALNEVIA.MqttAppModule
Imports Newtonsoft.Json.Linq
Imports HomeSeer.PluginSdk.Devices

''' <summary>
''' An instance is created per received message and does its work in the constructor; the fields
''' below carry parsing state between the constructor, the flattening helpers and du during that
''' pass, and PayloadList is cleared only by the branches that rebuild it.
''' </summary>
Public Class ProcessMessage
    Private bJSONPayload As Boolean = False
    ''' <summary>
    ''' Last positive parent ref returned by du while the flattened values are written; when the
    ''' topic has no plugin-managed report and this is non-zero, that parent's status string is
    ''' cleared.
    ''' </summary>
    Private iParentRef As Integer
    ''' <summary>
    ''' Set inside du from each matched entry's History and Accept flags, according to the global
    ''' retain settings, and handed to ManageNewMessage at the end of the constructor; it is only
    ''' ever combined with Or, so once True it stays True.
    ''' </summary>
    Private bSaveParentHistory As Boolean = False
    ''' <summary>
    ''' Broker index of the message, stamped onto every report du touches and onto each new entry.
    ''' </summary>
    Private iBroker As Integer
    ''' <summary>
    ''' Elevate keys of the topic's report split on ';', always followed by one extra Nothing slot
    ''' that the elevate loops skip.
    ''' </summary>
    Private arrElevateKey() As String
    Private sElevateValue As String = ""
    Private arrElevateValue() As String = {"", "", "", ""}
    ''' <summary>
    ''' Flattened payload: colon-joined JSON key paths mapped to their values as strings, or a
    ''' single 'notJSON' entry for a plain payload. Where a helper checks for an existing path, the
    ''' first value stored for that path wins.
    ''' </summary>
    Private PayloadList As New Dictionary(Of String, String)
    Private JSONList As New Dictionary(Of String, String)
    ''' <summary>
    ''' Key-path stack used while flattening: slot n holds the key or the two-digit array index at
    ''' depth n, and the array is resized so that its last slot is always index iJSONLevel.
    ''' </summary>
    Private arrJSONKey(0) As String
    ''' <summary>
    ''' Current depth in arrJSONKey; each recursive step raises it before descending and lowers it
    ''' afterwards, so a completed walk leaves it at its starting value.
    ''' </summary>
    Private iJSONLevel As Integer

    ''' <summary>
    ''' Decoding, statistics, topic-specific dispatch, generic flattening and registration run in
    ''' that order. Most topic-specific branches either rewrite sTopic and sPayLoad for the generic
    ''' path or end processing with Exit Sub. Exceptions inside the Try block are logged together
    ''' with the topic and payload instead of propagating.
    ''' </summary>
    Public Sub New(eventArg As MQTTnet.MqttApplicationMessage, iPubBroker As Integer)
        Dim bSaveParent As Boolean = False

        'Convert Subscribe Payload from array of UTF8 bytes into a string
        iBroker = iPubBroker
        ' Colons separate the topic from flattened key paths in entry keys, so any colon in the
        ' topic itself becomes a dot, and a leading slash is dropped. Example: '/a/b:c' becomes
        ' 'a/b.c'.
        Dim sTopic As String = eventArg.Topic.Replace(":", ".")
        If sTopic.StartsWith("/") Then sTopic = sTopic.Substring(1)
        Dim sPayLoad As String
        If eventArg.Payload IsNot Nothing Then
            sPayLoad = System.Text.Encoding.UTF8.GetString(eventArg.Payload)
            ' Null characters are stripped only for topics under the bridge prefix; a null payload
            ' becomes the empty string.
            If sTopic.StartsWith("zigbee2mqtt/bridge") Then sPayLoad = sPayLoad.Replace(Chr(0), "")
        Else
            sPayLoad = ""
        End If

        ' An empty payload ends processing here when retained messages are being removed, or when
        ' CheckStorePayload has queued the stored value for the topic instead.
        If sPayLoad = "" Then
            If gRemovingRetain OrElse CheckStorePayload(sTopic) Then Exit Sub
        End If

        ' Topics starting with 'knx' bypass JSON detection and are unpacked later from their name,
        ' unit and value fields in the non-JSON branch.
        Dim _SpecialProcessing As Boolean = (sTopic.Length > 2 AndAlso sTopic.StartsWith("knx"))
        ' JSON is recognised only by a leading '{' or '[{' after trimming, so a bare array of
        ' scalars such as '[1,2]' takes the plain-value path.
        Dim bJSONPayload As Boolean = (sPayLoad <> "" AndAlso Not _SpecialProcessing AndAlso (sPayLoad.Trim.StartsWith("{") OrElse sPayLoad.Trim.StartsWith("[{")))
        ' Messages on the topic 'HS' are not counted. For all other messages the counters, the
        ' last topic and payload and the status features are updated; the two numeric status
        ' features show received minus accepted counts.
        If sTopic <> "HS" Then
            gReceiveMessageCount += 1
            gReceiveMessageCountToday += 1
            gLastReceiveTopic = sTopic
            gLastReceivePayload = sPayLoad
            ' A broker index outside gLastReceiveTime ends processing for the message, after the
            ' counters above have already been incremented.
            If iPubBroker < gLastReceiveTime.Length Then gLastReceiveTime(iBroker) = Now Else Exit Sub
            If gStatusRef(5) > 0 Then hs.UpdateFeatureValueByRef(gStatusRef(5), gReceiveMessageCount - gReceiveAcceptedCount)
            If gStatusRef(6) <> 0 Then hs.UpdateFeatureValueByRef(gStatusRef(6), gReceiveMessageCountToday - gReceiveAcceptedCountToday)

            If gStatusRef(11) <> 0 Then hs.UpdateFeatureValueStringByRef(gStatusRef(11), sTopic)
            If gStatusRef(12) <> 0 Then hs.UpdateFeatureValueStringByRef(gStatusRef(12), sPayLoad)
            If gStatusRef(13) <> 0 Then hs.UpdateFeatureValueStringByRef(gStatusRef(13), Now.ToString("yyyy-MM-dd HH:mm:ss"))


        End If

        'Look for devices that can self define themselves and those that require a JSON payload to be parsed
        Dim _arrTopic() As String = sTopic.Split("/")
        ' Only the Shelly branches set ot; when it is non-null and auto creation is enabled, the
        ' payload later goes through its ProcessPayload instead of the generic path.
        Dim ot As Shelly = Nothing
        ' The serial is the second topic segment with underscores turned back into colons, so
        ' 'x/AA_BB/Jacuzzi' looks up 'AA:BB'. Unknown serials are ignored and processing
        ' continues.
        If sTopic.EndsWith("Jacuzzi") Then
            Dim _serial As String = _arrTopic(1).Replace("_", ":")
            If MqttAppModule.SerialDictionary.ContainsKey(_serial) Then MqttAppModule.SerialDictionary(_serial).JacuzziReceive(sTopic, sPayLoad)
        End If
        ' The distance field assigns the device to a room; the message continues through generic
        ' processing only when raw data capture is switched on.
        If sTopic.StartsWith("espresense/devices") Then
            Dim sCurrentDistance As String = hsCommon.GetJSONItem("distance", sPayLoad)
            Espresense.AssignDeviceToRoom(sTopic, sCurrentDistance, False)
            If Espresense.gEspresenseRawData Then
                'Drop through now
            Else
                Exit Sub
            End If

        ElseIf MqttAppModule.ShellyGen2(sTopic) Then
            'Data from sTopic holds the current JSON object.  Reconstruct it so the BuildJSON reads it correctly
            Dim _OrigTopic As String = sTopic
            ' A second segment of 'online' is a last-will message: it goes to HandleLWT and ends
            ' processing. Otherwise the topic is rebuilt as 'shellies/<first segment>', the
            ' payload is reshaped by ReformatShellyPlus using the original topic, and anything
            ' from '/status/' onwards is trimmed.
            If Not _arrTopic(1) = "online" Then
                sTopic = "shellies/" & _arrTopic(0)
                ot = New Shelly(sTopic, iBroker)
                sTopic = Replace(sTopic, ":", ".")
                sPayLoad = ot.ReformatShellyPlus(_OrigTopic, sPayLoad)
                ' InStr is 1-based, so Substring(0, iInsertPos - 1) keeps exactly the text before
                ' '/status/'.
                Dim iInsertPos As Integer = InStr(sTopic, "/status/")
                If iInsertPos > 0 Then
                    sTopic = sTopic.Substring(0, iInsertPos - 1)
                End If
            Else
                sTopic = "shellies/" & sTopic
                ot = New Shelly(sTopic, iBroker)
                ot.HandleLWT(sPayLoad)
                Exit Sub
            End If

        ElseIf _arrTopic(0) = "Hubspace" Then
            ' The handler is created only once, from a payload that carries '"pid":' followed by a
            ' number, and only while connecting is enabled and credentials exist. While no handler
            ' exists, a payload without a pid, or one containing 'exit', ends processing. Example:
            ' for '{"pid":1234}' InStr finds the quote at 2, Substring(7) gives '1234}', and
            ' removing '}' leaves '1234'.
            If oHubspace Is Nothing Then
                If gHubspaceDisconnect = 0 AndAlso gHubspacePassword <> "" AndAlso gHubspaceUsername <> "" Then
                    Dim _pidpos As Integer = InStr(sPayLoad, """pid"":")
                    If _pidpos > 0 Then
                        If Not sPayLoad.Contains("exit") Then
                            Dim _spid As String = sPayLoad.Substring(_pidpos + 5).Replace("}", "")
                            If IsNumeric(_spid) Then
                                If oHubspace IsNot Nothing Then oHubspace.StopHubspaceThread()
                                oHubspace = New Hubspace(_spid)
                            End If
                        Else
                            Exit Sub
                        End If
                    Else
                        Exit Sub
                    End If
                End If
            End If
            ' Once a handler exists, 'Meta' payloads are consumed entirely. 'Attributes' payloads
            ' are converted and continue under the topic 'Hubspace', whose keys are later split on
            ' '_' before du. 'LWT' payloads are forwarded and also continue to the generic path.
            If oHubspace IsNot Nothing Then
                If _arrTopic.Length > 1 Then
                    If _arrTopic(1) = "Meta" Then
                        oHubspace.ProcessMeta(sPayLoad)
                        Exit Sub
                    ElseIf _arrTopic(1) = "Attributes" Then
                        sPayLoad = oHubspace.ProcessAttributes(sPayLoad)
                        sTopic = "Hubspace"
                    ElseIf _arrTopic(1) = "LWT" Then
                        oHubspace.ProcessResponse(sPayLoad)
                    End If
                End If
            End If
        ElseIf _arrTopic(0) = "Carrier" Then
            ' Same pid handshake as the branch above. Here 'Telemetry' is consumed and ends
            ' processing, while 'LWT' is forwarded and then also processed generically.
            If oCarrier Is Nothing Then
                If gCarrierDisconnect = 0 AndAlso gCarrierPassword <> "" AndAlso gCarrierUsername <> "" Then
                    Dim _pidpos As Integer = InStr(sPayLoad, """pid"":")
                    If _pidpos > 0 Then
                        If Not sPayLoad.Contains("exit") Then
                            Dim _spid As String = sPayLoad.Substring(_pidpos + 5).Replace("}", "")
                            If IsNumeric(_spid) Then
                                If oCarrier IsNot Nothing Then oCarrier.StopCarrierThread()
                                oCarrier = New Carrier(_spid)
                            End If
                        Else
                            Exit Sub
                        End If
                    Else
                        Exit Sub
                    End If
                End If
            End If
            If oCarrier IsNot Nothing Then
                If _arrTopic.Length > 1 Then
                    If _arrTopic(1) = "Telemetry" Then
                        oCarrier.ProcessTelemetry(sPayLoad)
                        Exit Sub
                    ElseIf _arrTopic(1) = "LWT" Then
                        oCarrier.ProcessResponse(sPayLoad)
                    End If
                End If
            End If
        ElseIf _arrTopic(0) = "Omnilogic" Then
            ' Same pid handshake again. Unlike the two branches above, every second segment other
            ' than 'Telemetry' is forwarded to ProcessResponse, and the message continues.
            If oOmnilogic Is Nothing Then
                If gOmnilogicDisconnect = 0 AndAlso gOmnilogicPassword <> "" AndAlso gOmnilogicUsername <> "" Then
                    Dim _pidpos As Integer = InStr(sPayLoad, """pid"":")
                    If _pidpos > 0 Then
                        If Not sPayLoad.Contains("exit") Then
                            Dim _spid As String = sPayLoad.Substring(_pidpos + 5).Replace("}", "")
                            If IsNumeric(_spid) Then
                                If oOmnilogic IsNot Nothing Then oOmnilogic.StopOmnilogicThread()
                                oOmnilogic = New Omnilogic(_spid)
                            End If
                        Else
                            Exit Sub
                        End If
                    Else
                        Exit Sub
                    End If
                End If
            End If
            If oOmnilogic IsNot Nothing Then
                If _arrTopic.Length > 1 Then
                    If _arrTopic(1) = "Telemetry" Then
                        oOmnilogic.ProcessTelemetry(sPayLoad)
                        Exit Sub
                    Else
                        oOmnilogic.ProcessResponse(sPayLoad)
                    End If
                End If
            End If


        ElseIf _arrTopic(0) = "shellies" Then
            ' These topics keep their topic unchanged; only the handler object is created here.
            ot = New Shelly(sTopic, iBroker)
        ElseIf sTopic.StartsWith("Plex") Then
            'Plex LWT is an XML file not json. Order fields account, device, player then body.json
            Dim _startJSON As Integer = InStr(sPayLoad, """body"":")
            ' Only the object after the '"body":' key is kept. The text is cut two characters past
            ' that key, prefixed with '{' and stripped of backslashes, then truncated before its
            ' last comma and closed with '}'. Payloads without the key pass through unchanged.
            If _startJSON > 0 Then
                sPayLoad = "{" & sPayLoad.Substring(_startJSON + 8).Replace("\", "")
                _startJSON = InStrRev(sPayLoad, ",")
                If _startJSON > 0 Then sPayLoad = sPayLoad.Substring(0, _startJSON - 1) & "}"
            End If
        ElseIf sTopic.Contains("ratgdo") Then
            ' Builds the parent and child devices when auto creation is on; the message still
            ' continues to the generic path.
            If gEnableAutoDeviceCreation Then Ratdgo(sTopic)
        ElseIf sTopic.Contains("LD2410C/") AndAlso sPayLoad.StartsWith("{""SSerial") Then
            ' Payload fragments are buffered per topic; an empty result means there is no complete
            ' or changed reading yet, so the message is dropped.
            sPayLoad = MWRadar(sTopic, sPayLoad)
            If sPayLoad = "" Then Exit Sub
        End If

        Try
            ' A topic that is also in the publish list is checked only when debug logging is on.
            ' If no receive entry publishes to that topic, the topic is dropped from the publish
            ' list and processing continues; otherwise the message is logged and discarded.
            If MQTTSendTopicList.Contains(sTopic) Then
                If gDebugLog Then
                    Dim _List As String = ""
                    ' gReceiveProtected gets a marker and MQTTReceiveDictionaryLock is reset for
                    ' the scan. Both are restored after the inner Try whether or not the loop
                    ' threw, because its exceptions are caught and simply end the scan early.
                    gReceiveProtected.Push(-72)
                    MQTTReceiveDictionaryLock.Reset()
                    Try
                        For Each item In MQTTReceiveDictionary
                            If item.Value.Topic = sTopic Then _List &= " " & item.Key & " (Ref " & item.Value.Ref.ToString & ")"
                        Next
                    Catch
                    End Try
                    gReceiveProtected2 = -72
                    If gReceiveProtected.Count > 0 Then gReceiveProtected.Pop()
                    MQTTReceiveDictionaryLock.Set()
                    If _List = "" Then
                        MqttAppModule.MQTTSendTopicList.Remove(sTopic)
                    Else
                        hsCommon.hsWritelog("branelorMQTT Debug", "Received " & sTopic & " discarded because it is also a pub topic for " & _List)
                        Exit Sub
                    End If
                End If
            End If

            Dim bPluginManaged As Boolean
            Dim bWLEDManaged As Boolean = False
            Dim bIsHomeAssistant As Boolean = False
            Dim bOwnTracks As Boolean = False
            Dim bPoolEquip As Boolean = False

            ' The Shelly, WLED, pool and discovery handlers return flags. When any flag is set,
            ' the generic flattening below is skipped and bSaveParent is set instead.
            If gEnableAutoDeviceCreation Then
                'HS4 Create device for Shelly, WLED and Tasmota devices
                If ot IsNot Nothing Then
                    ' PayloadList is filled here first, so the generic path later finds it
                    ' non-empty and does not flatten the payload again.
                    GetPayloadList(sPayLoad)
                    bPluginManaged = ot.ProcessPayload(PayloadList)
                Else
                    bPluginManaged = False
                    ' Add new device type above this line
                    If _arrTopic(0) = "wled" Then
                        ' The WLED and pool handlers each return whether they claimed the message.
                        ' For 'voicemonkey', the second topic segment names the action and the
                        ' message still continues.
                        Dim o As WLED = New WLED(sTopic, iBroker)
                        bWLEDManaged = o.ProcessPayload(sPayLoad)
                    ElseIf _arrTopic(0) = "pool" Then
                        Dim oPool As Pool = New Pool(sTopic, iBroker)
                        bPoolEquip = oPool.ProcessPayload(sPayLoad)
                    ElseIf _arrTopic(0) = "voicemonkey" Then
                        If _arrTopic.Length > 1 Then VoiceMonkey.VoiceMonkeyAction(_arrTopic(1), sPayLoad)
                    ElseIf _arrTopic(0) = "Broadlink" Then
                        'broadlink/192.168.1.109/rmpro/data/set
                        If _arrTopic(_arrTopic.Length - 1) = "set" Then Exit Sub
                        ' Topics whose last segment is 'set' were ignored just above. A learned
                        ' topic is matched by its second segment against the configured device
                        ' IPs, and the first match plays a code keyed '<seg2>|<seg3>|<code>'. With
                        ' five segments the fifth segment is the code; otherwise the payload is.
                        ' This branch always ends processing.
                        If MQTTReceiveDictionary.ContainsKey(sTopic) Then
                            Dim _DeviceIP As String = _arrTopic(1)
                            For bcl As Integer = 0 To gArrBroadlinkIP.Length - 1
                                If hsCommon.IPOnly(gArrBroadlinkIP(bcl)) = _DeviceIP Then
                                    If oBroadlinkUI(bcl) Is Nothing Then oBroadlinkUI(bcl) = New BroadlinkUI(bcl)
                                    Dim sData As String
                                    If _arrTopic.Length = 5 Then
                                        sData = _arrTopic(4)
                                    Else
                                        sData = sPayLoad
                                    End If
                                    If sPayLoad.Length > 1 AndAlso sPayLoad.StartsWith("{") Then
                                        Dim sCode As String = hsCommon.GetJSONItem("code", sPayLoad)
                                        Dim sRepeat As String = hsCommon.GetJSONItem("repeat", sPayLoad)
                                        Dim sPulseInterval As String = hsCommon.GetJSONItem("pulse", sPayLoad)
                                        If sCode = "" Then sCode = sData
                                        If sRepeat = "" Then sRepeat = "0"
                                        If sPulseInterval = "" Then sPulseInterval = "0"
                                        oBroadlinkUI(bcl).BroadlinkPlayTweakedCodeAsync(_arrTopic(2) & "|" & _arrTopic(3) & "|" & sCode, sRepeat, sPulseInterval)
                                    Else
                                        oBroadlinkUI(bcl).BroadlinkPlayCodeAsync(_arrTopic(2) & "|" & _arrTopic(3) & "|" & sData)
                                    End If
                                    Exit For
                                End If
                            Next bcl
                        Else
                            hsCommon.hsWritelog("DebugLog", "Broadlink Topic " & sTopic & " has Not yet been learned")
                        End If
                        Exit Sub
                    ElseIf _arrTopic(0) = "homeassistant" AndAlso _arrTopic.Length >= 4 AndAlso _arrTopic(_arrTopic.Length - 1) = "config" AndAlso sPayLoad <> "" Then
                        If _arrTopic(2) = "HomeSeer" Then Exit Sub
                        Dim ha As New HomeAssistantDiscovery
                        bIsHomeAssistant = ha.HomeAssistantConfig(sTopic, sPayLoad, _arrTopic(1))

                    ElseIf sTopic.StartsWith("tasmota/discovery") Then
                        ' A 'config' topic defines the device. A 'sensors' topic is processed only
                        ' when the retained config at the same path, with '/config' in place of
                        ' '/sensors', is known; otherwise it is marked as handled so the generic
                        ' path ignores it.
                        If _arrTopic(_arrTopic.Length - 1) = "config" Then
                            Dim ot2 As New TasmotaDiscovery(sTopic)
                            bIsHomeAssistant = ot2.TasmotaConfig(sTopic, sPayLoad)
                        ElseIf _arrTopic(_arrTopic.Length - 1) = "sensors" Then
                            Dim RetainedConfigTopic As String = Replace(sTopic, "/sensors", "/config")
                            Dim rc As New HomeAssistantDefinition(sTopic)
                            ' TryGetValue replaces rc with the stored definition, whose SubTopic
                            ' and Parent build the '.../SENSOR' key used for the readings.
                            If TasmotaDictionary.TryGetValue(RetainedConfigTopic, rc) Then
                                'Sensor and Configuration found
                                GetPayloadList(sPayLoad)
                                Dim ot2 As New TasmotaDiscovery(sTopic)
                                bIsHomeAssistant = ot2.TasmotaSensor(rc.SubTopic & rc.Parent & "/SENSOR", PayloadList)
                            Else
                                bIsHomeAssistant = True
                            End If
                        End If
                    End If
                End If
            End If

            ' Generic path, reached when no handler claimed the message, which includes every
            ' message when auto creation is off.
            If Not bPluginManaged AndAlso Not bWLEDManaged AndAlso Not bIsHomeAssistant AndAlso Not bPoolEquip Then
                ' Three-segment location topics get a distance and a here/away status for every
                ' geofence appended to the payload before it is flattened. A non-numeric lat or
                ' lon leaves the payload unchanged.
                If _arrTopic.Length = 3 AndAlso _arrTopic(0) = "owntracks" Then
                    Dim _sLat As String = hsCommon.GetJSONItem("lat", sPayLoad)
                    Dim _sLon As String = hsCommon.GetJSONItem("lon", sPayLoad)
                    Dim sLatTopic As String = ""
                    If IsNumeric(_sLat) AndAlso IsNumeric(_sLon) Then
                        Dim _sb As New System.Text.StringBuilder
                        ' The payload's final character, the closing brace, is dropped so that
                        ' fence objects can be appended inside the same object. Example:
                        ' '{"lat":1,"lon":2}' becomes
                        ' '{"lat":1,"lon":2,"Home":{"Distance":120,"HereAway":"Here"}}'.
                        _sb.Append(sPayLoad.Substring(0, sPayLoad.Length - 1))
                        Dim DLat1 As Double = _sLat * (Math.PI / 180)
                        Dim DLon1 As Double = _sLon * (Math.PI / 180)
                        Dim Distance As Double
                        For Each gf As GeoFence In GeoFenceList.Values
                            Dim DLat2 As Double = gf.Lat * (Math.PI / 180)
                            Dim DLon2 As Double = gf.Lon * (Math.PI / 180)
                            ' Spherical law of cosines: the arc cosine gives the angle between the
                            ' two points in radians, and the constant scales it to a distance. The
                            ' factor 0.3048 is applied when the global scale is not Fahrenheit.
                            Distance = 20902230.97 * Math.Acos(Math.Sin(DLat1) * Math.Sin(DLat2) + Math.Cos(DLat1) * Math.Cos(DLat2) * Math.Cos(DLon2 - DLon1))
                            If Not gGlobalTempScaleF Then Distance *= 0.3048
                            Dim sTopicHereAway As String = sTopic & ":" & gf.Name & ":HereAway"
                            Dim sHereAway As String
                            ' With a stored status the fence uses hysteresis: 'Here' switches to
                            ' 'Away' only beyond 1.2 times the fence distance, and any other
                            ' status switches to 'Here' only inside 0.8 times. Example with a
                            ' fence of 1000: at 1100 'Here' stays 'Here', and at 1250 it becomes
                            ' 'Away'. Without a stored status, the plain fence distance decides.
                            If MQTTReceiveDictionary.ContainsKey(sTopicHereAway) Then
                                ' sLatTopic ends up naming the last fence whose HereAway entry is
                                ' accepted.
                                If MQTTReceiveDictionary(sTopicHereAway).Accept Then sLatTopic = sTopicHereAway
                                sHereAway = MQTTReceiveDictionary(sTopicHereAway).Payload
                                Dim bHere As Boolean = (MQTTReceiveDictionary(sTopicHereAway).Payload = "Here")
                                If bHere And Distance > gf.Distance * 1.2 Then sHereAway = "Away" Else If Not bHere And Distance < gf.Distance * 0.8 Then sHereAway = "Here"
                            Else
                                If Distance < gf.Distance Then sHereAway = "Here" Else sHereAway = "Away"
                            End If
                            _sb.Append(",""" & gf.Name & """:{""Distance"":" & Math.Round(Distance, 0).ToString & ",""HereAway"":""" & sHereAway & """}")
                        Next
                        _sb.Append("}")
                        sPayLoad = _sb.ToString
                    End If

                    ' The map marker is updated when any fence status entry is accepted; otherwise
                    ' it is updated only when the '<topic>:Lat' entry exists and is accepted.
                    If sLatTopic = "" Then
                        sLatTopic = sTopic & ":Lat"
                        If MQTTReceiveDictionary.ContainsKey(sLatTopic) Then
                            If MQTTReceiveDictionary(sLatTopic).Accept Then UpdateMarker(_arrTopic(2), _sLat, _sLon)
                        End If
                    Else
                        UpdateMarker(_arrTopic(2), _sLat, _sLon)
                    End If
                End If

                'No Plugin specific message. Remove any existing plugin data and look at topic and payload and see if it can be split.
                Dim arrTopic() As String = {sTopic}
                If bJSONPayload Then
                    Dim oMqttReport As New MqttReport
                    Dim _elevatedKey As String = ""
                    ' TryGetValue leaves oMqttReport Nothing when the topic is unknown, which
                    ' sends the check near the end of this branch to its Else path.
                    If MQTTReceiveDictionary.TryGetValue(sTopic, oMqttReport) Then
                        _elevatedKey = oMqttReport.ElevateKeys
                        If _elevatedKey <> "" Then arrElevateKey = _elevatedKey.Split(";") Else arrElevateKey = {""}
                    Else
                        arrElevateKey = {""}
                    End If
                    ' Adds one Nothing slot, so 'a;b' becomes {'a','b',Nothing}; the elevate loops
                    ' skip Nothing entries.
                    ReDim Preserve arrElevateKey(arrElevateKey.Length)
                    ' The payload is flattened only if a handler has not already filled
                    ' PayloadList. The key stack and depth are reset first so that paths start at
                    ' the root.
                    If Me.PayloadList.Count = 0 Then
                        ReDim arrJSONKey(0)
                        Me.iJSONLevel = 0
                        GetPayloadList(sPayLoad)
                    End If
                    ' Topics under 'EcoNet/Location' only set a flag here; their flattened list is
                    ' handed to oEcoNet after processing.
                    If sTopic.StartsWith("EcoNet/Location") Then
                        bOwnTracks = True
                    ElseIf sTopic.StartsWith("URL/api.emporiaenergy.com.GET") Then
                        'strip off '?' devicegid and instead add to vendor-product
                        Dim _Payload As New Dictionary(Of String, String)
                        ' For this URL topic, six-segment keys with 'channelUsages' in the fourth
                        ' segment get their fifth segment (the array index) replaced by the
                        ' channel name. The name carries forward in enumeration order until the
                        ' next 'name' key, and the channel named 'Main' also gets its deviceGid.
                        ' Example: 'a:b:c:channelUsages:00:name'='Main' with deviceGid 123 becomes
                        ' 'a:b:c:channelUsages:Main-123:name'.
                        For Each kvp As KeyValuePair(Of String, String) In PayloadList
                            _Payload.Add(kvp.Key, kvp.Value)
                        Next
                        PayloadList.Clear()
                        Dim _sPrefix As String = "?"
                        For Each Item As KeyValuePair(Of String, String) In _Payload
                            Dim bSave As Boolean = False
                            Dim _arrKeys() As String = Item.Key.Split(":")
                            If _arrKeys.Length = 6 Then
                                If _arrKeys(3) = "channelUsages" Then
                                    If _arrKeys(5) = "name" Then
                                        _sPrefix = Item.Value
                                        If _sPrefix = "Main" Then
                                            Dim sDeviceGiKey As String = Replace(Item.Key, "name", "deviceGid")
                                            Dim sDeviceGid As String = ""
                                            If _Payload.TryGetValue(sDeviceGiKey, sDeviceGid) Then
                                                _sPrefix &= "-" & sDeviceGid
                                            End If
                                        End If
                                    End If
                                    _arrKeys(4) = _sPrefix
                                    PayloadList.Add(Join(_arrKeys, ":"), Item.Value)
                                Else
                                    PayloadList.Add(Item.Key, Item.Value)
                                End If
                            Else
                                PayloadList.Add(Item.Key, Item.Value)
                            End If
                        Next
                    End If
                    Dim _arrDeviceList As New Dictionary(Of String, String())
                    ' Elevation regroups values by the value of an elevate key, so that each
                    ' distinct value gets its own device. A leading '*' selects the grandchild
                    ' form (type 2); otherwise the sibling form (type 1) is used. The first pass
                    ' collects entries whose key ends with the elevate key's last segment, the
                    ' second builds '<key>-<value>:<child>' names, and leftover keys keep their
                    ' own names.
                    If _elevatedKey <> "" Then
                        'Is this sufficiently important to collapse an array of elevate options on a single device into a device per option.
                        Dim _Payload As New Dictionary(Of String, String)
                        For Each kvp As KeyValuePair(Of String, String) In PayloadList
                            _Payload.Add(kvp.Key, kvp.Value)
                        Next
                        PayloadList.Clear()
                        ' One collected dictionary, type, value prefix and search text per elevate
                        ' slot, indexed like arrElevateKey; the trailing Nothing slot leaves its
                        ' entries empty.
                        Dim _arrProcessedPayload(arrElevateKey.Length - 1) As Dictionary(Of String, String)
                        Dim _arrType(arrElevateKey.Length - 1) As String
                        Dim _arrValueTopic(arrElevateKey.Length - 1) As String
                        Dim _arrSearchFor(arrElevateKey.Length - 1) As String
                        Dim _arrReplaceWith(arrElevateKey.Length - 1) As String
                        Dim _arrAcceptedElevateKey As New List(Of String)
                        For zzz As Integer = 0 To arrElevateKey.Length - 1
                            _arrProcessedPayload(zzz) = New Dictionary(Of String, String)
                            Dim sElevateKey As String = arrElevateKey(zzz)
                            If sElevateKey IsNot Nothing Then
                                Dim iType As Integer
                                If sElevateKey.StartsWith("*") Then
                                    iType = 2
                                Else
                                    iType = 1
                                End If
                                _arrType(zzz) = iType
                                ' For an elevate key 'p:a:b:c', the text after the first colon is
                                ' 'a:b:c'. Its last segment 'c' becomes the search suffix,
                                ' sValueTopic becomes 'a:b:', and _arrSearchFor gets 'a', the text
                                ' before the colon that precedes 'b'. A key without colons, such
                                ' as 'id', uses 'id' for all three.
                                Dim iPos As Integer = InStr(sElevateKey, ":")
                                Dim sValueTopic As String
                                If iPos > 0 Then
                                    sValueTopic = sElevateKey.Substring(iPos)
                                Else
                                    sValueTopic = sElevateKey
                                End If
                                _arrReplaceWith(zzz) = sValueTopic
                                iPos = InStrRev(sValueTopic, ":")
                                Dim _SearchFor As String = ""
                                If iPos > 0 Then
                                    _SearchFor = sValueTopic.Substring(iPos)
                                    sValueTopic = sValueTopic.Substring(0, iPos)
                                Else
                                    _SearchFor = sValueTopic
                                End If
                                _arrValueTopic(zzz) = sValueTopic
                                Dim iReplacePos As Integer = InStrRev(sValueTopic, ":", sValueTopic.Length - 1)
                                Dim _sAppendTo As String
                                If iReplacePos = 0 Then _sAppendTo = sValueTopic Else _sAppendTo = sValueTopic.Substring(0, iReplacePos - 1)
                                _arrSearchFor(zzz) = _sAppendTo
                                For Each kvp As KeyValuePair(Of String, String) In _Payload
                                    ' The suffix test is a plain EndsWith, so 'id' also matches a
                                    ' key such as 'x:uuid'. Type 1 keeps the full key; type 2
                                    ' keeps only the segment before the last, so 'x:y:z' is stored
                                    ' as 'y'.
                                    If kvp.Key.EndsWith(_SearchFor) Then
                                        If iType = 1 Then
                                            _arrProcessedPayload(zzz).Add(kvp.Key, kvp.Value)
                                        Else
                                            Dim iPos2 As Integer = InStrRev(kvp.Key, ":")
                                            If iPos2 > 0 Then
                                                Dim iPos3 As Integer = InStrRev(kvp.Key, ":", iPos2 - 1)
                                                If iPos3 > 0 Then
                                                    _arrProcessedPayload(zzz).Add(kvp.Key.Substring(iPos3, iPos2 - iPos3 - 1), kvp.Value)
                                                Else
                                                    _arrProcessedPayload(zzz).Add(kvp.Key.Substring(0, iPos2 - 1), kvp.Value)
                                                End If
                                            Else
                                                _arrProcessedPayload(zzz).Add(kvp.Key, kvp.Value)
                                            End If
                                        End If
                                    End If
                                Next kvp
                            End If
                        Next zzz

                        ' Sibling form: for each other key, its last segment is the child, and
                        ' '<prefix>:<elevate key>' is the expected sibling. Example: payload
                        ' 'dev:id'='5' and 'dev:temp'='20' with elevate key 'id' gives device
                        ' 'dev:id-5:temp' holding '20', while 'dev:id' itself is kept later as an
                        ' ordinary entry. A key with no colon matches every collected entry.
                        For zzz = 0 To arrElevateKey.Length - 1
                            Dim sElevateKey As String = arrElevateKey(zzz)
                            If sElevateKey IsNot Nothing Then
                                Dim sValueTopic As String = _arrValueTopic(zzz)
                                Dim iType As Integer = _arrType(zzz)
                                For Each kvp As KeyValuePair(Of String, String) In _Payload
                                    If kvp.Key <> sElevateKey Then
                                        Dim sAppendTo As String = _arrSearchFor(zzz)
                                        If iType = 1 Then
                                            'Simply child test
                                            Dim sPossibleParent As String = ""
                                            Dim sPossibleChild As String = ""
                                            Dim iPos As Integer = InStrRev(kvp.Key, ":")
                                            If iPos = 0 Then
                                                sPossibleChild = kvp.Key
                                            Else
                                                sPossibleChild = kvp.Key.Substring(iPos)
                                                sPossibleParent = kvp.Key.Substring(0, iPos) & sElevateKey
                                            End If
                                            If sPossibleChild <> sElevateKey Then
                                                For Each kvpChild As KeyValuePair(Of String, String) In _arrProcessedPayload(zzz)
                                                    If (sPossibleParent = kvpChild.Key OrElse sPossibleParent = "") Then
                                                        Dim sFullParent As String = kvpChild.Key & "-" & kvpChild.Value & ":" & sPossibleChild
                                                        ' A name seen again collects further values in its
                                                        ' array, and du is later called once per value. Only
                                                        ' the first value of a name marks its source key as
                                                        ' accepted, and the inner loop stops there.
                                                        If _arrDeviceList.ContainsKey(sFullParent) Then
                                                            Dim arrValue() As String = _arrDeviceList.Item(sFullParent)
                                                            ReDim Preserve arrValue(arrValue.Length)
                                                            arrValue(arrValue.Length - 1) = kvp.Value
                                                            _arrDeviceList.Item(sFullParent) = arrValue
                                                        Else
                                                            _arrDeviceList.Add(sFullParent, {kvp.Value})
                                                            _arrAcceptedElevateKey.Add(kvp.Key)
                                                            Exit For
                                                        End If
                                                    End If
                                                Next kvpChild
                                            End If

                                        ElseIf iType = 2 Then
                                            'Grandchild test
                                            Dim _arrSubElevate As String() = kvp.Key.Split(":")
                                            ' Grandchild form: the second-to-last segment must
                                            ' equal a collected child name, and the last segment
                                            ' must differ from the _arrSearchFor text. The name is
                                            ' '*:<that text>-<child value>:<last segment>',
                                            ' prefixed by the first segment when the key has more
                                            ' than two segments. Example: with search text 'a' and
                                            ' collected 'q'='k1', the key 'r:q:v'='9' becomes
                                            ' 'r:*:a-k1:v'.
                                            If _arrSubElevate.Length > 1 Then
                                                Dim sPossibleChild As String = _arrSubElevate(_arrSubElevate.Length - 2)
                                                For Each kvpChild As KeyValuePair(Of String, String) In _arrProcessedPayload(zzz)
                                                    If kvpChild.Key = sPossibleChild Then
                                                        If _arrSubElevate(_arrSubElevate.Length - 1) <> sAppendTo Then
                                                            Dim sFullParent As String = "*:" & sAppendTo & "-" & kvpChild.Value & ":" & _arrSubElevate(_arrSubElevate.Length - 1)
                                                            If _arrSubElevate.Length > 2 Then sFullParent = _arrSubElevate(0) & ":" & sFullParent
                                                            If _arrDeviceList.ContainsKey(sFullParent) Then
                                                                Dim arrValue() As String = _arrDeviceList.Item(sFullParent)
                                                                ReDim Preserve arrValue(arrValue.Length)
                                                                arrValue(arrValue.Length - 1) = kvp.Value
                                                                _arrDeviceList.Item(sFullParent) = arrValue
                                                            Else
                                                                _arrDeviceList.Add(sFullParent, {kvp.Value})
                                                                _arrAcceptedElevateKey.Add(kvp.Key)
                                                                Exit For
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        End If
                                    End If
                                Next kvp
                            End If
                        Next
                        ' Every payload key that was not consumed as the first source of an
                        ' elevated name is kept under its own key. Once _arrDeviceList is
                        ' non-empty, values are written from it instead of from PayloadList.
                        For Each kvp As KeyValuePair(Of String, String) In _Payload
                            If Not _arrAcceptedElevateKey.Contains(kvp.Key) Then _arrDeviceList.Add(kvp.Key, {kvp.Value})
                        Next
                    End If
                    iParentRef = 0
                    bSaveParent = bSaveParent Or (iParentRef <> 0)
                    ' With an OMG handler and auto creation on, OMG topics are passed the
                    ' flattened list; an 'online' payload first triggers its configuration.
                    If MqttAppModule.oOMG IsNot Nothing Then
                        MqttAppModule.oOMG.Broker = iBroker
                        If MqttAppModule.gEnableAutoDeviceCreation Then
                            If MqttAppModule.OMGDevice(sTopic) Then
                                'There is an OMG Device
                                If sPayLoad = "online" Then MqttAppModule.oOMG.SetupOMGConfiguration()
                                GetPayloadList(sPayLoad)
                                MqttAppModule.oOMG.ProcessPayload(sTopic, PayloadList)
                            End If
                        End If

                    End If


                    ' Colour payloads get an extra derived value. Values for x and y plus
                    ' brightness become '<topic>:color:rgb' via XY_RGB, and r, g and b components
                    ' become '<topic>:rgb' via RGB_RGB, both as six hex digits.
                    If PayloadList.ContainsKey("color:x") AndAlso PayloadList.ContainsKey("color:y") AndAlso PayloadList.ContainsKey("brightness") Then
                        Dim sRGBTopic As String = sTopic & ":color:rgb"
                        du(sRGBTopic, XY_RGB(PayloadList("color:x"), PayloadList("color:y"), PayloadList("brightness")))
                    End If
                    If PayloadList.ContainsKey("color:r") AndAlso PayloadList.ContainsKey("color:g") AndAlso PayloadList.ContainsKey("color:b") Then
                        Dim sRGBTopic As String = sTopic & ":rgb"
                        du(sRGBTopic, RGB_RGB(PayloadList("color:r"), PayloadList("color:g"), PayloadList("color:b")))
                    End If
                    ' Each value is written through du under '<topic>:<key>'. Elevated names may
                    ' carry several values, written in order, so the entry ends up holding the
                    ' last one.
                    If _arrDeviceList.Count > 0 Then
                        For Each kvpDeviceList As KeyValuePair(Of String, String()) In _arrDeviceList
                            For i As Integer = 0 To kvpDeviceList.Value.Length - 1
                                Dim iGoodRef As Integer = du(sTopic & ":" & kvpDeviceList.Key, kvpDeviceList.Value(i))
                                If iGoodRef > 0 Then iParentRef = iGoodRef
                            Next
                        Next
                    Else
                        For Each kvpPayload As KeyValuePair(Of String, String) In PayloadList
                            Dim sTopicKey As String
                            ' For the converted 'Hubspace' topic, each key is filed under a
                            ' sub-topic named by its text before the first underscore: key
                            ' 'light_power' goes to 'Hubspace/light:light_power'. Keys without an
                            ' underscore stay under 'Hubspace'.
                            If sTopic = "Hubspace" Then
                                Dim iPos As Integer = InStr(kvpPayload.Key, "_")
                                If iPos > 0 Then
                                    sTopicKey = "Hubspace/" & kvpPayload.Key.Substring(0, iPos - 1)
                                Else
                                    sTopicKey = sTopic
                                End If
                            Else
                                sTopicKey = sTopic
                            End If
                            Dim iGoodRef As Integer = du(sTopicKey & ":" & kvpPayload.Key, kvpPayload.Value)
                            If iGoodRef > 0 Then iParentRef = iGoodRef
                        Next
                    End If

                    ' A topic entry with PluginDevice 0 also keeps the whole raw payload as its
                    ' string; in every other case, the parent found by du has its status string
                    ' cleared.
                    If oMqttReport IsNot Nothing AndAlso oMqttReport.PluginDevice = 0 Then
                        oMqttReport.Payload = sPayLoad
                        oMqttReport.IsDirty = True
                        SetDeviceValueString(oMqttReport)
                    Else
                        If iParentRef > 0 Then hs.UpdateFeatureValueStringByRef(iParentRef, "")
                    End If

                Else
                    ' knx topics carry name, unit and value in JSON. The value becomes the
                    ' payload, and the sanitised name plus the unit become a new last topic
                    ' segment. Example: '{"name":"a/b","value":"21","unit":"C"}' on 'knx/x'
                    ' becomes 'knx/x/a-b C' with payload '21'.
                    If _SpecialProcessing Then
                        Dim _sName As String = hsCommon.GetJSONItem("name", sPayLoad).Replace("/", "-").Replace(":", "-")
                        Dim _sUnit As String = hsCommon.GetJSONItem("unit", sPayLoad)
                        If _sUnit <> "" Then _sUnit = " " & _sUnit
                        sPayLoad = hsCommon.GetJSONItem("value", sPayLoad)
                        sTopic &= "/" & _sName & _sUnit
                    End If
                    ' For plain payloads, an 'online' message on an OMG topic triggers its
                    ' configuration.
                    If oOMG IsNot Nothing Then If sPayLoad = "online" AndAlso MqttAppModule.OMGDevice(sTopic) Then oOMG.SetupOMGConfiguration()
                    Dim bSaveChildHistory As Boolean = False
                    Dim bValueCallback As Boolean = True

                    '---------------- Not JSON Payload message ---------------
                    bSaveChildHistory = True

                    If bSaveChildHistory Then
                        ' Image topics are saved as files from the original bytes rather than from
                        ' the decoded string.
                        If JpgList.Contains(sTopic) Then
                            SaveJPG(sTopic, eventArg.Payload)
                        Else
                            Dim _Report As New MqttReport
                            If MQTTReceiveDictionary.TryGetValue(sTopic, _Report) Then
                                ' An entry with Elevate set gets a separate topic per distinct
                                ' payload, so 'door/state' with 'open' is written to
                                ' 'door/state:open'.
                                If _Report.Elevate > 0 Then
                                    sTopic &= ":" & sPayLoad
                                End If
                            End If
                            iParentRef = du(sTopic, sPayLoad)
                            bSaveParent = bSaveParent Or (iParentRef <> 0)
                        End If
                    End If
                End If
                ' Unknown topics are registered. A JSON topic becomes a plugin parent
                ' (PluginDevice 2). A plain topic becomes a plugin child (PluginDevice 1) whose
                ' parent, the text before its last '/', is created too if missing. knx topics get
                ' '<parent>/write' as their publish topic, where the parent is the topic before
                ' the appended name segment.
                If Not MqttAppModule.MQTTReceiveDictionary.ContainsKey(sTopic) Then
                    Dim oMqttReport As New MqttReport
                    Dim sParentDevice As String = ""
                    With oMqttReport
                        .Init()
                        .Source = sTopic
                        If bJSONPayload Then
                            Dim iPos As Integer = InStr(sTopic, ":")
                            If iPos > 0 Then sParentDevice = sTopic.Substring(0, iPos - 1)
                            .PluginDevice = 2
                        Else
                            .PluginDevice = 1
                            Dim iPos As Integer = InStrRev(sTopic, "/")
                            If iPos > 0 Then
                                ' For 'a/b/c' the parent is 'a/b'; InStrRev is 1-based, hence iPos
                                ' - 1.
                                sParentDevice = sTopic.Substring(0, iPos - 1)
                                If Not MQTTReceiveDictionary.ContainsKey(sParentDevice) Then

                                    Dim MQTTParent As New MqttReport
                                    With MQTTParent
                                        .Init()
                                        .PluginDevice = 2
                                        .Source = sParentDevice
                                    End With

                                    oMqttReport.Broker = iBroker
                                    If sPayLoad.Length < 1024 Then oMqttReport.Payload = sPayLoad
                                    MQTTReceiveDictionaryAdd(sParentDevice, MQTTParent)
                                    Database.SaveReceive(MQTTParent)
                                End If
                            End If
                        End If
                        .Express = gExpressModeDefault
                        .Broker = iBroker
                        If _SpecialProcessing Then .Topic = sParentDevice & "/write"
                    End With
                    MQTTReceiveDictionaryAdd(sTopic, oMqttReport)
                    Database.SaveReceive(oMqttReport)
                End If
            Else
                ' A handler claimed the message, so the parent is always saved.
                bSaveParent = True
            End If

            ' The EcoNet flag set in the JSON branch hands the flattened list to oEcoNet for
            ' device creation when that object exists.
            If bOwnTracks AndAlso oEcoNet IsNot Nothing Then oEcoNet.CreateHSDevices(PayloadList)
            ' ManageNewMessage runs for every message that got this far, except pool messages
            ' while pool equipment handling is off.
            If Not bPoolEquip OrElse gPoolEquipment Then ManageNewMessage(sTopic, sPayLoad, bSaveParent, bSaveParentHistory)
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "ProcessMessage New " & sTopic & "=" & sPayLoad, ex)
        End Try

    End Sub

    ' Temp test system
    Private Function MWRadar(sTopic As String, sPayload As String) As String
        ' Each topic gets its own slot in gArrLD2410CBuffer, allocated on first use and recorded
        ' in LD2410CBufferDictionary. Fragments are appended until the buffer holds an end marker
        ' with a start marker before it. The text from just after the start marker through the end
        ' marker is decoded, and only the text after the end marker stays buffered. Without a
        ' complete frame, the result is empty.
        Dim iBufferCount As Integer = 0
        If Not LD2410CBufferDictionary.TryGetValue(sTopic, iBufferCount) Then
            If gArrLD2410CBuffer Is Nothing Then
                iBufferCount = 0
            Else
                iBufferCount = gArrLD2410CBuffer.Length
            End If
            LD2410CBufferDictionary.Add(sTopic, iBufferCount)
            ReDim Preserve gArrLD2410CBuffer(iBufferCount)
        End If
        gArrLD2410CBuffer(iBufferCount) &= sPayload
        Dim iEndPos As Integer = 0
        ' InStrRev is 1-based. iStartPos + 7 is the 0-based index just past the eight-character
        ' start marker, and the length iEndReading - iStartPos reaches the end of the end marker;
        ' iEndReading + 7 likewise skips past the end marker.
        Dim iEndReading As Integer = InStrRev(gArrLD2410CBuffer(iBufferCount), "F8F7F6F5")
        If iEndReading > 0 Then
            Dim iStartPos As Integer = InStrRev(gArrLD2410CBuffer(iBufferCount), "F4F3F2F1", iEndReading)
            If iStartPos > 0 Then
                Dim sValue As String = DecodeMWRadarPacket(gArrLD2410CBuffer(iBufferCount).Substring(iStartPos + 7, iEndReading - iStartPos))
                gArrLD2410CBuffer(iBufferCount) = gArrLD2410CBuffer(iBufferCount).Substring(iEndReading + 7)
                Return sValue
            End If
        End If
        Return ""

    End Function

    Private Function DecodeMWRadarPacket(sHexPacket As String) As String
        ' Only 38-character strings are decoded. Values equal to the previous report in
        ' gArrLastMWReport are left out, so the result holds only changed fields and is empty when
        ' nothing changed; each reported value becomes the new previous value. Any exception, such
        ' as a detection state outside 0 to 3 or non-decimal digits at position 8, gives an empty
        ' result.
        Try
            'F4F3F2F1         0D00         0202         3700         4B00         0301         1E00         0802                 0D040046 F8F7F6F5
            'StartofFrame     Frame Length FRAME type   Motiondis    StatDist     DetectDist   Stationary   DetectEnergy OutPin
            'Now try to peel the packet
            If sHexPacket.Length <> 38 Then Return ""
            Dim arrDecodeKeys() As String = {"", "MotionDistance", "StationaryDistance", "DetectionDistance", "MotionEnergy", "StationaryEnergy"}
            Dim arrDetection() As String = {"None", "Motion", "Stationary", "Motion+Stationary"}

            Dim sb As New Text.StringBuilder
            Dim _arrValues(5) As Integer
            ' Position 8 is read as a two-digit decimal number that indexes arrDetection. The
            ' other fields are hex, and the four-digit ones go through FromHex4's byte order.
            _arrValues(0) = CInt(sHexPacket.Substring(8, 2))
            _arrValues(1) = FromHex4(sHexPacket.Substring(10, 4))
            _arrValues(2) = FromHex4(sHexPacket.Substring(16, 4))
            _arrValues(3) = FromHex4(sHexPacket.Substring(22, 4))
            _arrValues(4) = FromHex2(sHexPacket.Substring(14, 2))
            _arrValues(5) = FromHex2(sHexPacket.Substring(20, 2))
            If _arrValues(0) <> gArrLastMWReport(0) Then
                gArrLastMWReport(0) = _arrValues(0)
                sb.Append("{""motion"":""")
                sb.Append(arrDetection(_arrValues(0)))
                sb.Append("""")
            End If
            ' Example: if only MotionDistance changed, to 55, the output is
            ' '{"MotionDistance":55}'; the opening brace comes from whichever field is written
            ' first.
            For i As Integer = 1 To arrDecodeKeys.Length - 1
                If _arrValues(i) <> gArrLastMWReport(i) Then
                    If sb.Length = 0 Then
                        sb.Append("{")
                    Else
                        sb.Append(",")
                    End If
                    gArrLastMWReport(i) = _arrValues(i)
                    sb.Append("""")
                    sb.Append(arrDecodeKeys(i))
                    sb.Append("""")
                    sb.Append(":")
                    sb.Append(_arrValues(i).ToString)
                End If
            Next
            If sb.Length = 0 Then Return ""
            sb.Append("}")
            Return sb.ToString
        Catch ex As Exception

        End Try
        Return ""
    End Function
    Private Function FromHex4(sHex As String) As Integer
        ' Reads two hex bytes, low byte first: '3700' is 55, and '0D04' is 13 + 4 * 256 = 1037.
        ' Any string that is not four characters long gives 0.
        If sHex.Length <> 4 Then Return 0
        Return HexInteger(sHex.Substring(0, 1)) * 16 + HexInteger(sHex.Substring(1, 1)) + HexInteger(sHex.Substring(2, 1)) * 4096 + HexInteger(sHex.Substring(3, 1)) * 256

    End Function
    Private Function FromHex2(sHex As String) As Integer
        ' Two hex digits, high digit first: '1E' is 30. A wrong length gives 0.
        If sHex.Length <> 2 Then Return 0
        Return HexInteger(sHex.Substring(0, 1)) * 16 + HexInteger(sHex.Substring(1, 1))

    End Function
    Private Function HexInteger(sValue As String) As Integer
        ' One character: digits count as themselves, A-F or a-f as 10 to 15, and anything else as
        ' 0.
        If sValue >= "0" AndAlso sValue <= "9" Then
            Return CInt(sValue)
        Else
            Dim sAsHex As String = sValue.ToUpper
            If sAsHex >= "A" AndAlso sAsHex <= "F" Then
                Return Asc(sAsHex) - Asc("A") + 10
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Writes an image payload to '&lt;HomeSeer
    ''' path&gt;/html/&lt;plugin&gt;/File/&lt;Location2&gt;/&lt;Location&gt;/&lt;feature
    ''' name&gt;.jpg' for a topic that already has a receive entry. It makes an 'x.jpg' thumbnail
    ''' beside the file, raises the feature value by one per image, and sets the status string to a
    ''' link to the thumbnail. The entry's payload becomes the file path. Unknown topics are
    ''' ignored, and file or decoding errors are logged.
    ''' </summary>
    Private Function SaveJPG(sTopic As String, iPayload() As Byte) As Boolean
        Dim iGoodRef As Integer
        Dim _bAccepted As Boolean = False
        Dim _MqttReport As New MqttReport
        If MQTTReceiveDictionary.TryGetValue(sTopic, _MqttReport) Then
            iGoodRef = _MqttReport.Ref
            _bAccepted = _MqttReport.Accept
            Dim _sFolder As String = hs.GetPropertyByRef(iGoodRef, EProperty.Location2)
            Dim _sLocation As String = hs.GetPropertyByRef(iGoodRef, EProperty.Location)
            ' Colons in the feature name become dashes so the name can be used as a file name.
            Dim _sFeature As String = hs.GetPropertyByRef(iGoodRef, EProperty.Name).Replace(":", "-")
            Dim sServerPath As String = slash & PLUGIN_NAME & slash & "File" & slash & _sFolder & slash & _sLocation & slash
            Dim sBrowserPath As String = sServerPath.Replace(slash, "/")
            Dim sLevel1 As String = gHomeseerPath & slash & "html" & sServerPath
            Dim FilePath As String = sLevel1 & _sFeature & ".jpg"
            Dim sThumbnailPath As String = sLevel1 & _sFeature & "x.jpg"
            Try
                System.IO.Directory.CreateDirectory(sLevel1)
                ' Bytes that already begin with the fixed JPEG header are written as they are.
                ' Otherwise the payload is read as Base64 text, and the decoded bytes are written
                ' when they carry the header; if not, the raw bytes are written. A payload shorter
                ' than four bytes, or one without the header that is not valid Base64, throws and
                ' is logged.
                If iPayload(0) = &HFF AndAlso iPayload(1) = &HD8 AndAlso iPayload(2) = &HFF AndAlso iPayload(3) = &HE0 Then
                    System.IO.File.WriteAllBytes(FilePath, iPayload)
                Else
                    Dim newBytes() As Byte = System.Convert.FromBase64String(System.Text.Encoding.UTF8.GetString(iPayload))
                    If newBytes(0) = &HFF AndAlso newBytes(1) = &HD8 AndAlso newBytes(2) = &HFF AndAlso newBytes(3) = &HE0 Then
                        System.IO.File.WriteAllBytes(FilePath, newBytes)
                    Else
                        System.IO.File.WriteAllBytes(FilePath, iPayload)
                    End If
                End If
                hs.UpdateFeatureValueByRef(iGoodRef, hs.GetPropertyByRef(iGoodRef, EProperty.Value) + 1)
                Dim sImageHTML As String = "<a href='" & sBrowserPath & _sFeature & "x.jpg'><img src='" & sServerPath.Replace("\", "/") & _sFeature & "x.jpg'></a>"
                MakeThumbnailFile(FilePath, sThumbnailPath)
                hs.UpdateFeatureValueStringByRef(iGoodRef, sImageHTML)
                _MqttReport.Payload = FilePath
            Catch ex As Exception
                Call hsCommon.hsWritelogEx(PLUGIN_NAME, "Unable to create file " & FilePath, ex)
            End Try

        End If

    End Function

    ''' <summary>
    ''' Entry point for flattening. A payload with no colon, or one that starts with neither '[' nor
    ''' '{', is stored whole under 'notJSON', so '42' gives 'notJSON'='42'. Dictionary.Add throws on
    ''' a duplicate key, so that case needs a PayloadList without a 'notJSON' key.
    ''' </summary>
    Private Sub GetPayloadList(sValue As String)
        If Not sValue.Contains(":") Then
            PayloadList.Add("notJSON", sValue)
        ElseIf sValue.StartsWith("[") Then
            GetJSONArrayKeyList(sValue)
        ElseIf sValue.StartsWith("{") Then
            GetJSONKeyList(sValue)
        Else
            PayloadList.Add("notJSON", sValue)
        End If

    End Sub
    ''' <summary>
    ''' Flattens a top-level array. Object elements are flattened at the current level without an
    ''' index, so elements sharing key names collapse to the first element's values. Integer,
    ''' float, string and boolean elements are keyed by their two-digit position.
    ''' </summary>
    Private Sub GetJSONArrayKeyList(sValue As String)
        ' Parse errors are not caught here and propagate to the caller.
        Dim _SChildArray As Newtonsoft.Json.Linq.JArray = Newtonsoft.Json.Linq.JArray.Parse(sValue)
        Dim iItem As Integer = -1
        For Each _SChildObject As Object In _SChildArray
            iItem += 1
            ' Type codes are Newtonsoft JTokenType values: 1 object, 2 array, 6 integer, 9
            ' boolean, 10 null. A nested array flattens its objects, and its scalars are stored
            ' under the current key path without an index of their own.
            If _SChildObject.Type = 2 Then
                For Each b As Object In _SChildObject.value
                    If b.type = 1 Then
                        GetJSONKeyList(Newtonsoft.Json.JsonConvert.SerializeObject(b))
                    Else
                        PayloadList.Add(Join(arrJSONKey, ":"), b.value.ToString.Replace("""", "").Trim)
                    End If
                Next
            ElseIf _SChildObject.Type = 1 Then
                GetJSONKeyList(Newtonsoft.Json.JsonConvert.SerializeObject(_SChildObject))
            ElseIf _SChildObject.Type = 6 Then
                arrJSONKey(iJSONLevel) = iItem.ToString("00")
                PayloadList.Add(Join(arrJSONKey, ":"), _SChildObject.value.ToString.Replace("""", "").Trim)
            ElseIf _SChildObject.Type = 9 Then
                ' Booleans get the same case rule as in GetJSONKeyList. An element has no key, so
                ' the case is read from the element as written in JSON.
                arrJSONKey(iJSONLevel) = iItem.ToString("00")
                Dim sResult As String = Newtonsoft.Json.JsonConvert.SerializeObject(_SChildObject).Trim
                Dim sPayload As String = _SChildObject.value.ToString.Replace("""", "").Trim
                If sResult.StartsWith("true") OrElse sResult.StartsWith("false") Then
                    sPayload = sPayload.ToLower
                Else
                    If sResult.StartsWith("TRUE") OrElse sResult.StartsWith("FALSE") Then
                        sPayload = sPayload.ToUpper
                    End If
                End If
                ' A boolean whose path already exists keeps the earlier value; the other scalar
                ' kinds use Add and throw on a repeated path.
                Dim _checkExisting As String = Join(arrJSONKey, ":")
                If PayloadList.ContainsKey(_checkExisting) Then
                Else
                    PayloadList.Add(_checkExisting, sPayload)
                End If
            ElseIf _SChildObject.Type <> 10 Then
                arrJSONKey(iJSONLevel) = iItem.ToString("00")
                PayloadList.Add(Join(arrJSONKey, ":"), _SChildObject.value.ToString.Replace("""", "").Trim)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Walks one object's properties, writing each scalar under the colon-joined path in arrJSONKey
    ''' and recursing into arrays and objects. Each descent raises iJSONLevel and resizes
    ''' arrJSONKey, and undoes both on return. Example: '{"a":{"b":1},"c":[true,null]}' gives
    ''' 'a:b'='1' and 'c:00'='True'. A parse failure is logged only when bRetry is set.
    ''' </summary>
    Private Sub GetJSONKeyList(sValue As String, Optional bRetry As Boolean = False)
        Dim sDebug As String = ""
        Dim _sSource As String = ""
        Try
            Dim _SChildObject As JObject = Newtonsoft.Json.Linq.JObject.Parse(sValue)
            For Each _SObject As Object In _SChildObject
                arrJSONKey(iJSONLevel) = _SObject.key
                If _SObject.value.Type = 2 Then  ' JArray
                    Dim iArrayItem As Integer = 0
                    iJSONLevel += 1
                    ReDim Preserve arrJSONKey(iJSONLevel)
                    For Each b As Object In _SObject.value
                        arrJSONKey(iJSONLevel) = iArrayItem.ToString("00")
                        ' Objects inside an array are flattened one level deeper, so
                        ' '{"l":[{"v":1}]}' gives 'l:00:v'='1'.
                        If b.type = 1 Then
                            'Array of object, then it splits into two elements for the same array value. Probably not very useful
                            iJSONLevel += 1
                            ReDim Preserve arrJSONKey(iJSONLevel)
                            GetJSONObjectKeyList(b)
                            iJSONLevel -= 1
                            ReDim Preserve arrJSONKey(iJSONLevel)
                        Else
                            If b.type <> 10 Then
                                Dim _Source As String = Join(arrJSONKey, ":")
                                If PayloadList.ContainsKey(_Source) Then
                                Else
                                    If b.type = 1 Then
                                        'Array of object, then it splits into two elements for the same array value. Probably not very useful
                                        iJSONLevel += 1
                                        ReDim Preserve arrJSONKey(iJSONLevel)
                                        GetJSONObjectKeyList(b)
                                        iJSONLevel -= 1
                                        ReDim Preserve arrJSONKey(iJSONLevel)
                                    ElseIf b.Type = 2 Then
                                        'Nested arrays....no good. [[0,1,2,3],[4,5,6,7],[8,9]] reduced to "00:*" cant have a key for the array and one for the first item in the array
                                        'Instead reparse the item with JSONArrayReader
                                        iJSONLevel += 1
                                        ReDim Preserve arrJSONKey(iJSONLevel)
                                        ' Example: '{"m":[[1,2],[3]]}' gives 'm:00:00'='1',
                                        ' 'm:00:01'='2' and 'm:01:00'='3', because
                                        ' GetJSONArrayKeyList writes its indexes at the deeper
                                        ' level.
                                        GetJSONArrayKeyList(b.ToString.Replace(vbLf, "").Replace(vbCr, ""))
                                        iJSONLevel -= 1
                                        ReDim Preserve arrJSONKey(iJSONLevel)

                                    Else
                                        PayloadList.Add(_Source, b.value.ToString.Replace("""", "").Trim)
                                    End If
                                End If
                            End If
                        End If
                        iArrayItem += 1
                    Next
                    iJSONLevel -= 1
                    ReDim Preserve arrJSONKey(iJSONLevel)
                ElseIf _SObject.value.Type = 1 Then 'JOBject
                    iJSONLevel += 1
                    ReDim Preserve arrJSONKey(iJSONLevel)
                    GetJSONObjectKeyList(_SObject.Value)
                    iJSONLevel -= 1
                    ReDim Preserve arrJSONKey(iJSONLevel)
                ElseIf _SObject.value.Type = 9 Then
                    ' The case is taken from what GetJSONItem returns for the key in the root
                    ' object's JSON text. A result starting with lower-case true or false lowers
                    ' the stored text, and one starting with TRUE or FALSE raises it; otherwise
                    ' the value's ToString text is kept.
                    Dim sElement As String = _SChildObject.Item(_SObject.key).Root.ToString
                    Dim sResult As String = hsCommon.GetJSONItem(_SObject.key, sElement).Trim
                    Dim sPayload As String = _SObject.value.ToString.Replace("""", "").Trim
                    If sResult.StartsWith("true") OrElse sResult.StartsWith("false") Then
                        sPayload = sPayload.ToLower
                    Else
                        If sResult.StartsWith("TRUE") OrElse sResult.StartsWith("FALSE") Then
                            sPayload = sPayload.ToUpper
                        End If
                    End If
                    Dim _checkExisting As String = Join(arrJSONKey, ":")
                    If PayloadList.ContainsKey(_checkExisting) Then
                    Else
                        PayloadList.Add(_checkExisting, sPayload)
                    End If
                Else
                    Dim sPayload As String
                    ' Null properties are stored as an empty string; other scalars lose all double
                    ' quotes and surrounding spaces.
                    If _SObject.value.Type <> 10 Then
                        sPayload = _SObject.value.ToString
                    Else
                        sPayload = ""
                    End If
                    If sValue <> "" Then
                        sPayload = sPayload.Replace("""", "")
                        If sPayload <> "" Then
                            sPayload = sPayload.Trim
                        End If
                    End If
                    Dim _Source As String = Join(arrJSONKey, ":")
                    If PayloadList.ContainsKey(_Source) Then
                    Else
                        PayloadList.Add(_Source, sPayload)
                    End If
                End If
            Next
        Catch ex As Exception
            ' Only a retry logs the failure. A first attempt ends silently, keeping whatever
            ' entries were added before the error.
            If bRetry Then
                hsCommon.hsWritelogEx(PLUGIN_NAME, "JSON Payload not in proper format: " & ex.Message & "...[" & sDebug & "," & _sSource & "," & iJSONLevel.ToString & "] " & sValue, ex)
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Rewrites JSON whose string values contain quoted objects, replacing the double quotes inside
    ''' each '"{ ... }"' span with single quotes, then runs GetJSONKeyList again with logging
    ''' enabled. Example: '{"a":"{"b":1}"}' becomes '{"a":"{'b':1}"}'. Nothing is parsed when no
    ''' such span is found.
    ''' </summary>
    Private Sub FixEmeddedQuotes(sValue As String)
        'Used when a JSON item is embedded with quotes
        Try
            Dim i As Integer = 0
            Dim j As Integer = 0
            Dim s As String = sValue
            Dim bContinue As Boolean = True
            Dim bSuccess As Boolean = False
            Do While bContinue
                bContinue = False
                i = InStr(j + 1, sValue, """{")
                If i > 0 Then
                    j = InStr(i + 1, sValue, "}""")
                    If j > 0 Then
                        ' InStr positions are 1-based: s1 keeps everything through the opening
                        ' quote, s2 runs from '{' to just before '}', and s3 starts at '}'.
                        ' Replacing quotes keeps the length unchanged, so positions found in
                        ' sValue stay valid in the rewritten s.
                        Dim s1 As String = s.Substring(0, i)
                        Dim s3 As String = s.Substring(j - 1)
                        Dim s2 As String = s.Substring(i, j - i - 1)
                        s2 = s2.Replace("""", "'")
                        Dim st As New StringBuilder
                        st.Append(s1)
                        st.Append(s2)
                        st.Append(s3)
                        s = st.ToString

                        bContinue = True
                        bSuccess = True
                        st = Nothing
                    End If
                End If
            Loop
            If bSuccess Then
                GetJSONKeyList(s, True)
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "FixEmbeddedQuotes " & sValue, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same walk as GetJSONKeyList, for an object that is already parsed. Here an array directly
    ''' inside an array is stored as one bracketed string, so a property 'm' holding [[1,2]] gives
    ''' '&lt;path&gt;:m:00'='[1,2]'. Parse errors are not caught here. Null properties become '',
    ''' while null array items are skipped.
    ''' </summary>
    Private Sub GetJSONObjectKeyList(jsonObject As JObject)
        For Each _SObject As Object In jsonObject
            arrJSONKey(iJSONLevel) = _SObject.key
            If _SObject.value.Type = 2 Then
                Dim iArrayItem As Integer = 0
                iJSONLevel += 1
                ReDim Preserve arrJSONKey(iJSONLevel)
                For Each b As Object In _SObject.value
                    arrJSONKey(iJSONLevel) = iArrayItem.ToString("00")
                    If b.type = 1 Then
                        'Array of object, then it splits into two elements for the same array value. Probably not very useful
                        iJSONLevel += 1
                        ReDim Preserve arrJSONKey(iJSONLevel)
                        GetJSONObjectKeyList(b)
                        iJSONLevel -= 1
                        ReDim Preserve arrJSONKey(iJSONLevel)
                    ElseIf b.Type = 2 Then
                        Dim _source As String = Join(arrJSONKey, ":")
                        If PayloadList.ContainsKey(_source) Then
                        Else
                            Dim bValues(b.count - 1) As String
                            Dim iCounter As Integer = 0
                            For Each i As Object In b
                                bValues(iCounter) = i.ToString
                                iCounter += 1
                            Next
                            PayloadList.Add(_source, "[" & Join(bValues, ",") & "]")
                        End If

                    Else
                        If b.type <> 10 Then
                            Dim _Source As String = Join(arrJSONKey, ":")
                            If PayloadList.ContainsKey(_Source) Then
                            Else
                                PayloadList.Add(_Source, b.value.ToString.Replace("""", "").Trim)
                            End If
                        End If
                    End If
                    iArrayItem += 1
                Next
                iJSONLevel -= 1
                ReDim Preserve arrJSONKey(iJSONLevel)
            ElseIf _SObject.value.Type = 1 Then 'JObject
                iJSONLevel += 1
                ReDim Preserve arrJSONKey(iJSONLevel)
                GetJSONObjectKeyList(_SObject.Value)
                iJSONLevel -= 1
                ReDim Preserve arrJSONKey(iJSONLevel)
            ElseIf _SObject.value.Type = 9 Then
                Dim sElement As String = jsonObject.Item(_SObject.key).Root.ToString
                Dim sResult As String = hsCommon.GetJSONItem(_SObject.key, sElement).Trim
                Dim sPayload As String = _SObject.value.ToString.Replace("""", "").Trim
                If sResult.StartsWith("true") OrElse sResult.StartsWith("false") Then
                    sPayload = sPayload.ToLower
                Else
                    If sResult.StartsWith("TRUE") OrElse sResult.StartsWith("FALSE") Then
                        sPayload = sPayload.ToUpper
                    End If
                End If
                Dim _checkExisting As String = Join(arrJSONKey, ":")
                If PayloadList.ContainsKey(_checkExisting) Then
                Else
                    PayloadList.Add(_checkExisting, sPayload)
                End If
            Else
                ' Null properties are stored as ''; an existing path keeps its first value.
                Dim _checkExisting As String = Join(arrJSONKey, ":")
                If PayloadList.ContainsKey(_checkExisting) Then
                Else
                    If _SObject.value.Type <> 10 Then
                        PayloadList.Add(_checkExisting, _SObject.value.ToString.Replace("""", "").Trim)
                    Else
                        PayloadList.Add(_checkExisting, "")
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Called for an empty payload. Finds the first send entry with StorePayload 2 whose Topic or
    ''' Source is the topic and whose ref exists. It reads the feature's current value, or its
    ''' string property when ChangeType has the STRINGCHANGE bit, and queues that ref and value as a
    ''' HomeSeer event. Returning True makes the constructor drop the message.
    ''' </summary>
    Private Function CheckStorePayload(sTopic As String) As Boolean
        gSendProtected.Push(-13)
        MQTTSendDictionaryLock.Reset()
        Try
            For Each oReport As MqttReport In MQTTSendDictionary.Values
                If oReport.StorePayload = 2 AndAlso
                        (oReport.Topic = sTopic OrElse oReport.Source = sTopic) AndAlso
                        hs.DoesRefExist(oReport.Ref) Then
                    Dim sPayload As String
                    If oReport.ChangeType And STRINGCHANGE Then
                        sPayload = hs.GetPropertyByRef(oReport.Ref, CType(45, EProperty)).ToString
                    Else
                        sPayload = hs.GetPropertyByRef(oReport.Ref, EProperty.Value).ToString
                    End If

                    ' A value is queued even when empty if the match was on Source rather than
                    ' Topic. An empty value matched on Topic is not queued, and the scan stops
                    ' with False.
                    If sPayload <> "" OrElse Not oReport.Topic = sTopic Then
                        Dim oHSEvent As New KeyValuePair(Of Integer, String)(oReport.Ref, sPayload)
                        ' The event is enqueued under the collection's SyncRoot and the waiting
                        ' event is signalled. The lock and protection marker are released before
                        ' the early return, as they are on the normal exit below.
                        SyncLock oHSEventCollection.SyncRoot
                            oHSEventCollection.Enqueue(oHSEvent)
                            oEventQueueWaiting.Set()
                        End SyncLock
                        If gSendProtected.Count > 0 Then gSendProtected.Pop()
                        MQTTSendDictionaryLock.Set()
                        Return True
                    End If
                    Exit For
                End If
            Next
        Catch
            'Dictionary changed by another function
        End Try
        If gSendProtected.Count > 0 Then gSendProtected.Pop()
        MQTTSendDictionaryLock.Set()
        Return False
    End Function

    ''' <summary>
    ''' Decodes a two-byte float. Bits 3 to 6 of the first byte are the exponent, and the first byte
    ''' masked with &amp;H87 supplies the mantissa's high bits above the second byte. The result is
    ''' 0.01 * mantissa * 2^exponent, rounded to one decimal. Example: &amp;H0C,&amp;H1A gives
    ''' exponent 1 and mantissa 1050, so 21.0.
    ''' </summary>
    Private Function Data_from_2byte_float(ByVal b() As Byte) As Double
        ' convert 2 bytes to float 
        Dim ms As Int32
        Dim exp As Int32
        Dim r As Double
        exp = (b(0) And &H78) >> 3
        ms = (b(0) And &H87) << 8 Or b(1)
        r = 0.01 * ms * (2 ^ exp)
        Return Math.Round(r, 1)

    End Function

    ''' <summary>
    ''' Writes one flattened key and value and returns the parent device of the feature whose value
    ''' was set (-1 when it has none), or 0. A
    ''' known key updates its entry, and the send entry for the same ref replaces it when there is
    ''' one. An unknown key creates an entry unless new devices are disabled.
    ''' </summary>
    Public Function du(sSourceKey As String, sValue As String) As Integer


        ' Image keys go to SaveJPG with the value's UTF-8 bytes, and du returns at once without
        ' touching any entry.
        If JpgList.Contains(sSourceKey) Then
            If SaveJPG(sSourceKey, System.Text.Encoding.UTF8.GetBytes(sValue)) Then Return -1
            Return 0
        End If


        Dim _Ref As Integer = 0
        Dim iGoodRef As Integer = 0
        Dim oMqttReport As New MqttReport
        ' An empty key returns 0 before any lookup.
        If sSourceKey = "" Then Return iGoodRef
        Try
            If MQTTReceiveDictionary.TryGetValue(sSourceKey, oMqttReport) Then
                ' When a send entry shares the ref, both oMqttReport and MQTTReportReceive refer
                ' to that send entry from here on, so every update below lands on it.
                If MQTTSendDictionary.ContainsKey(oMqttReport.Ref) Then oMqttReport = MQTTSendDictionary(oMqttReport.Ref)
                Dim MQTTReportReceive As MqttReport = oMqttReport
                Dim arrRegex As String() = oMqttReport.Regex
                ' The entry's regex list reshapes the value before anything is stored or compared.
                sValue = ApplyRegEx(arrRegex, sValue).Trim
                If gRetainCheckedHistory Then bSaveParentHistory = bSaveParentHistory Or MQTTReportReceive.History
                If gRetainAcceptedSubscribeHistory Then bSaveParentHistory = bSaveParentHistory Or MQTTReportReceive.Accept
                If gRetainSubscribeHistory Then bSaveParentHistory = bSaveParentHistory Or Not MQTTReportReceive.Accept
                MQTTReportReceive.IsDirty = True
                MQTTReportReceive.Broker = iBroker

                ' Values of 1024 characters or more are not stored. A non-numeric value for which
                ' VGPValue gives HSValue -1 is added through AddVGPNew. When that succeeds, the
                ' key is recorded in VSPUpdateList, and accepted list-type entries have their list
                ' rebuilt by ListType.
                If sValue.Length < 1024 Then
                    MQTTReportReceive.Payload = sValue
                    If Not IsNumeric(sValue) Then
                        If MQTTReportReceive.VGPValue(sValue).HSValue = -1 Then
                            If MQTTReportReceive.AddVGPNew(sValue, "", "") Then
                                'New VGP has been trapped and added
                                If Not VSPUpdateList.Contains(sSourceKey) Then VSPUpdateList.Add(sSourceKey)
                                If MQTTReportReceive.Accept AndAlso MQTTReportReceive.StatusType = StatusTypes.List Then
                                    ListType(MQTTReportReceive.Ref, MQTTReportReceive.Topic <> "", MQTTReportReceive.GetVGP, oMqttReport)
                                End If
                            End If
                        End If
                    End If
                End If

                If MQTTReportReceive.Accept Then
                    'Accepted Reports
                    _Ref = MQTTReportReceive.Ref
                    ' On this path iGoodRef is set only when SetDeviceValueString reports success;
                    ' it becomes the device ref that owns the feature.
                    If SetDeviceValueString(oMqttReport) Then iGoodRef = GetDeviceRefWithFeature(oMqttReport.Ref)
                    ' A RefList spreads an array payload over other entries, in order. Example:
                    ' RefList '101,102' with value '[20,21]' sets the entries for refs 101 and 102
                    ' to '20' and '21' and queues them for refresh; a count mismatch such as
                    ' '[1,2,3]' changes nothing. Each ref's first listed topic receives its value.
                    If Not MQTTReportReceive.RefList = "" Then
                        'This topic is used as parent to a number of devices; update each listed device directly in the order of the payload array
                        Try
                            Dim _RefList() As String = Split(MQTTReportReceive.RefList, ",")
                            Dim _DeviceList(0) As String
                            Dim _PayloadArray() As String = sValue.Replace("[", "").Replace("]", "").Split(",")
                            If _RefList.Length = _PayloadArray.Length Then
                                For iCtr As Integer = 0 To _PayloadArray.Length - 1
                                    If MQTTReceiveRefDictionary.TryGetValue(_RefList(iCtr), _DeviceList) Then
                                        Dim sDeviceTopic As String = _DeviceList(0)
                                        Dim _ReceiveReport As MqttReport = MQTTReceiveDictionary(sDeviceTopic)
                                        With _ReceiveReport
                                            .Payload = _PayloadArray(iCtr)
                                            .LastDate = Now
                                            .IsDirty = True
                                            .Broker = iBroker
                                        End With
                                        AddToReceiveRefreshQueue(_ReceiveReport)
                                    End If
                                Next
                            End If
                        Catch ex As Exception
                            hsCommon.hsWritelogEx("branelorMQTT Debug", "ProcessMessage RefList for " & MQTTReportReceive.Source & " " & MQTTReportReceive.RefList, ex)
                        End Try

                    End If
                ElseIf Not MQTTReportReceive.Reject AndAlso TasmotaDictionary.ContainsKey(sSourceKey) Then
                    'Create a Device in the same way as NewDiscovery (sourceKey includes "tasmota:" and device in upper case)
                    SetupHomeAssistantDevice(oMqttReport, sSourceKey, 2, PayloadList)
                Else
                    ' For unaccepted keys starting with 'ShellyBLU', a payload version that
                    ' differs from the module constant registers the device id (the second topic
                    ' segment) for a script update, using the ip from the payload, and runs
                    ' ManageScript.
                    If sSourceKey.StartsWith("ShellyBLU") Then
                        If PayloadList.ContainsKey("version") Then
                            Dim sVersion As String = PayloadList("version")
                            If sVersion <> ShellyModule.SHELLYBLU_VERSION Then
                                Dim arrValue As String() = sSourceKey.Split("/")
                                ShellyModule.ShellyScriptDictionary.Add(arrValue(1), New ShellyModule.BLUScript With {.DeviceId = arrValue(1), .Update = True, .Ip = PayloadList("ip")})
                                Dim ob As Object = New Shelly(arrValue(1), iBroker)
                                ob.ManageScript()
                            End If
                        End If
                    ElseIf sSourceKey.StartsWith("URL/api.emporiaenergy.com.GET") Then
                        ' An unaccepted usage key for this URL is promoted once its sibling 'name'
                        ' and 'deviceGid' keys are known. The entry is accepted, a device is added
                        ' and named '<deviceGid>-<name> usage', and a transform multiplies the
                        ' payload by the scale taken from the last matching HTTP URL, or '1' if
                        ' none matches. Example: deviceGid 123 and name 'Main' give '123-Main
                        ' usage'.
                        If sSourceKey.EndsWith("usage") Then
                            If Not oMqttReport.Accept Then
                                Dim sNameTopic As String = sSourceKey.Replace("usage", "name")
                                Dim sDeviceGiTopic As String = sSourceKey.Replace("usage", "deviceGid")
                                If MQTTReceiveDictionary.ContainsKey(sNameTopic) AndAlso MQTTReceiveDictionary.ContainsKey(sDeviceGiTopic) Then
                                    'Accept and create is appropiate - means that have the same refid as the prent and that the parent is an Array
                                    'And anyone who subscribes to this get RW - both parent and child
                                    oMqttReport.Accept = True
                                    Dim sHSName As String = MQTTReceiveDictionary(sDeviceGiTopic).Payload & "-" & MQTTReceiveDictionary(sNameTopic).Payload
                                    Dim iGoodReftmp As Integer = hsCommon.AddAssociatedDevice(oMqttReport, sSourceKey)
                                    oMqttReport.Misc = DEFAULTMISC Or EnumMisc.ShowValues
                                    Dim sScale As String = "1"
                                    For Each HttpEnvironment As HttpURL In HttpURLDictionary.Values
                                        If InStr(HttpEnvironment.HttpLastURL, "emporiaenergy.com/AppAPI", CompareMethod.Text) > 0 Then
                                            sScale = HttpEnvironment.EmporiaScale(HttpEnvironment.HttpLastURL)
                                        End If
                                    Next

                                    Dim mqttTransform As New Transform
                                    mqttTransform.Expression = "$$PAYLOAD:*" & sScale
                                    mqttTransform.FilterSensitivity = 1
                                    mqttTransform.RateDevice = -1
                                    mqttTransform.AccumDevice = -1
                                    oMqttReport.Transform = mqttTransform
                                    Database.SaveReceive(oMqttReport)
                                    Database.SaveTransform(sSourceKey, mqttTransform)
                                    hsCommon.UpdateDeviceProperties(oMqttReport, False)
                                    hs.UpdatePropertyByRef(iGoodReftmp, EProperty.Name, sHSName & " usage")
                                    ' The status graphic covers the whole Int32 range with three
                                    ' decimals and a ' W' suffix, shown through the feature's
                                    ' additional data.
                                    Dim oValueRange As New HomeSeer.PluginSdk.Devices.ValueRange(Int32.MinValue, Int32.MaxValue)
                                    oValueRange.Prefix = ""
                                    oValueRange.DecimalPlaces = 3
                                    oValueRange.Suffix = " W"
                                    Dim sg As New HomeSeer.PluginSdk.Devices.StatusGraphic("/images/HomeSeer/status/electricity.gif", oValueRange) With {.IsRange = True, .Label = ""}
                                    sg.TargetRange.DecimalPlaces = 3
                                    sg.TargetRange.Suffix = HomeSeer.PluginSdk.Devices.HsFeature.GetAdditionalDataToken(0)
                                    sg.HasAdditionalData = True
                                    hs.AddStatusGraphicToFeature(iGoodReftmp, sg)
                                    hs.UpdatePropertyByRef(iGoodReftmp, EProperty.AdditionalStatusData, New List(Of String)({" W"}))

                                End If


                            End If
                        End If
                    End If
                End If
                ' Every known key, accepted or not, has its date stamped and is queued for
                ' refresh.
                MQTTReportReceive.LastDate = Now
                MQTTReportReceive = Nothing
                AddToReceiveRefreshQueue(oMqttReport)
            Else
                If Not gDisableNewDevices Then
                    '  NOT-KNOWN Topic
                    Dim sDeviceTopic As String = sSourceKey

                    ' A new entry starts as an unaccepted plugin child with Ref -1; a value under
                    ' 1024 characters seeds its payload and a first VGP.
                    oMqttReport = New MqttReport
                    With oMqttReport
                        .Init()
                        .Source = sSourceKey
                        .PluginDevice = 1
                        .Ref = -1
                        If sValue.Length < 1024 Then
                            .Payload = sValue
                            .AddVGPNew(sValue, "", "")
                        End If
                        .Broker = iBroker
                        .Express = gExpressModeDefault
                        .IsDirty = True
                        ' For 'dev:temp' the device topic is 'dev'. The new entry copies that
                        ' device's Express setting, and a knx 'value' key gets '<device>/write' as
                        ' its publish topic.
                        Dim iPos As Integer = InStr(sSourceKey, ":")
                        If iPos > 0 Then
                            sDeviceTopic = sSourceKey.Substring(0, iPos - 1)
                            Dim _MqttReportDevice As New MqttReport
                            If MqttAppModule.MQTTReceiveDictionary.TryGetValue(sDeviceTopic, _MqttReportDevice) Then .Express = _MqttReportDevice.Express
                            If sDeviceTopic.Length > 2 AndAlso sDeviceTopic.StartsWith("knx") AndAlso sSourceKey.Substring(iPos) = "value" Then .Topic = sDeviceTopic & "/write"
                        End If
                        If gEnableAutoDeviceCreation OrElse gEnableTasmotaDeviceCreation Then
                            ' With a wildcard template, a key listed in gWildcardTopicList whose
                            ' ref has a send entry is bound to that existing ref. It gets the
                            ' default topic, QOS, retain and payload templates, is accepted, is
                            ' set on the device, and replaces the send entry for that ref.
                            If gWildcardTemplate <> "" Then
                                'Wildcard topic has encountered a new device. Create it using the template defn (which should be moved to the plugin configuration and stored in SendDictionary)
                                'Is this Plugin topic a new value in the same physical device
                                Dim iTopicRef As Integer
                                If gWildcardTopicList.TryGetValue(sSourceKey, iTopicRef) Then
                                    If MQTTSendDictionary.ContainsKey(iTopicRef) Then
                                        .Ref = iTopicRef
                                        .PluginDevice = 0 'Switch off plugin sensor status. This will be controlled through the Options page legalValues
                                        .Topic = gDefaultTopicTemplate
                                        .StatusType = StatusTypes.StatusOnly
                                        .QOS = gDefaultQOS
                                        .Retain = gDefaultRetain
                                        .Template = gDefaultPayloadTemplate
                                        .Accept = True
                                        gValueCallback = True 'Must set the device value so that the plugin sensor is set and UPnP is called
                                        If SetDeviceValueString(oMqttReport) Then iGoodRef = GetDeviceRefWithFeature(oMqttReport.Ref)
                                        MQTTSendDictionaryRemove(iTopicRef)
                                        MQTTSendDictionaryAdd(iTopicRef, oMqttReport)
                                    End If
                                End If
                            Else

                                ' Keys known from Tasmota discovery become devices through
                                ' SetupHomeAssistantDevice.
                                If TasmotaDictionary.ContainsKey(sSourceKey) Then
                                    'Create a Device in the same way as NewDiscovery (sourceKey includes "tasmota:" and device in upper case)
                                    SetupHomeAssistantDevice(oMqttReport, sSourceKey, 1, PayloadList)
                                Else
                                    'New Discovery
                                    If Not gAutoAssociateTemplate(iBroker)(0) = "" Then
                                        ' Auto-association compares the key, with colons turned
                                        ' into slashes, against each template for the broker,
                                        ' segment by segment over the shorter of the two: '+'
                                        ' matches any segment and '#' accepts the rest. Example:
                                        ' template 'home/+/temp' accepts
                                        ' 'home/kitchen/temp:value'. Because only the shorter
                                        ' length is compared, a template longer than the key can
                                        ' also accept it. The first accepting template wins.
                                        Dim _arrTopic() As String = Split(Replace(sSourceKey, ":", "/"), "/")
                                        For Each sProxyTemplate As String In gAutoAssociateTemplate(iBroker)
                                            Dim _arrTemplate() As String = Split(Replace(sProxyTemplate, ":", "/"), "/")
                                            Dim iLen As Integer
                                            If _arrTemplate.Length > _arrTopic.Length Then
                                                iLen = _arrTopic.Length
                                            Else
                                                iLen = _arrTemplate.Length
                                            End If
                                            Dim bAccepted As Boolean = True
                                            For iProxy As Integer = 0 To iLen - 1
                                                If _arrTemplate(iProxy) = "#" Then
                                                    Exit For
                                                ElseIf _arrTemplate(iProxy) = "+" OrElse _arrTemplate(iProxy) = _arrTopic(iProxy) Then
                                                Else
                                                    bAccepted = False
                                                    Exit For
                                                End If
                                            Next iProxy
                                            ' An accepted key is registered, gets a HomeSeer
                                            ' device and the default publish settings, and its
                                            ' publish topic joins the publish topic list.
                                            If bAccepted Then
                                                '    Topic "" means Don't change
                                                .Topic = gDefaultTopicTemplate
                                                .StatusType = StatusTypes.StatusOnly
                                                .QOS = gDefaultQOS
                                                .Retain = gDefaultRetain
                                                .Template = gDefaultPayloadTemplate
                                                .Accept = True
                                                If Not IsNumeric(sValue) Then
                                                    If sValue.Length < 1024 Then
                                                        .AddVGPNew(sValue, "", "")
                                                    End If
                                                End If
                                                MQTTReceiveDictionaryAdd(sSourceKey, oMqttReport)
                                                _Ref = hsCommon.AddAssociatedDevice(oMqttReport, sSourceKey)
                                                .Ref = _Ref
                                                AddToMQTTSendTopicList(.Topic)
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        End If
                        .LastDate = Now
                    End With
                    ' Keys not already registered above are stored and saved, whether accepted or
                    ' not.
                    If Not MQTTReceiveDictionary.ContainsKey(sSourceKey) Then
                        MQTTReceiveDictionaryAdd(sSourceKey, oMqttReport)
                        Database.SaveReceive(oMqttReport)
                    End If
                    ' Keys that start with an entry of gGW1000Topic followed by ':' pass the rest
                    ' of the key to the matching oGW1000 object.
                    If oGW1000 IsNot Nothing Then
                        For GW1000idx As Integer = 0 To oGW1000.Length - 1
                            If oGW1000(GW1000idx) IsNot Nothing AndAlso sSourceKey.StartsWith(gGW1000Topic(GW1000idx) & ":") Then oGW1000(GW1000idx).SetupGW1000Device(sSourceKey.Substring(gGW1000Topic(GW1000idx).Length + 1))
                        Next
                    End If
                End If
            End If
            Return iGoodRef
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "ProcessMessage " & sSourceKey & "=" & sValue & ", Ref=" & _Ref.ToString, ex)
            Return iGoodRef
        End Try
    End Function
    ''' <summary>
    ''' Each channel is written as two upper-case hex digits, zero-padded, so (255, 16, 0) gives
    ''' 'FF1000'. Right keeps only the last two digits, so values above 255 wrap: 300 gives '2C'.
    ''' </summary>
    Private Function RGB_RGB(r As Integer, g As Integer, b As Integer) As String
        Return Right("0" & Hex(r), 2) & Right("0" & Hex(g), 2) & Right("0" & Hex(b), 2)
    End Function
    ''' <summary>
    ''' Converts CIE xy chromaticity plus a brightness used as Y into a six-hex-digit sRGB string. X
    ''' and Z are rebuilt from x, y and Y and scaled by 0.01 like Y, then multiplied by the standard
    ''' XYZ-to-linear-sRGB matrix, gamma-encoded and clamped. Example: x 0.3127, y 0.329 and
    ''' brightness 100 give about 1.0 per channel, so 'FFFFFF'.
    ''' </summary>
    Private Function XY_RGB(x As Double, y As Double, nBrightness As Double) As String
        Dim dGamma As Double = 1 / 2.4

        Dim red As String
        Dim green As String
        Dim blue As String
        Dim g As Double
        Dim b As Double
        Dim bri As Double
        Dim cx As Double
        Dim cy As Double
        Dim _z As Double 'strange QT program variable

        _z = 1 - x - y
        bri = nBrightness 'Convert to 100 range from "How bright the light can be"
        cx = bri / y * x
        cy = bri / y * (1 - x - y)
        cx = cx * 0.01 'Convert to 100 range
        bri = bri * 0.01 'Convert to 100 range
        cy = cy * 0.01 'Convert to 100 range

        Dim r = cx * 3.2404542 - bri * 1.5371385 - cy * 0.4985314
        g = -cx * 0.969266 + bri * 1.8760108 + cy * 0.041556
        b = cx * 0.0556434 - bri * 0.2040259 + cy * 1.0572252

        ' sRGB transfer function: linear below 0.0031308, otherwise 1.055 * v^(1/2.4) - 0.055.
        If (r > 0.0031308) Then
            r = 1.055 * (r ^ (dGamma)) - 0.055
        Else
            r = 12.92 * r
        End If

        If (g > 0.0031308) Then
            g = 1.055 * (g ^ (dGamma)) - 0.055
        Else
            g = 12.92 * g
        End If
        If (b > 0.0031308) Then
            b = 1.055 * (b ^ (dGamma)) - 0.055
        Else
            b = 12.92 * b
        End If

        ' Channels at or above 1 clamp to 'FF' and at or below 0 to '00'; in between, CInt rounds
        ' v * 255 to an integer before it is written as hex.
        If r >= 1.0 Then
            red = "FF"
        ElseIf r <= 0 Then
            red = "00"
        Else
            red = Right("0" & Hex(CInt(r * 255)), 2)
        End If
        If g >= 1.0 Then
            green = "FF"
        ElseIf g <= 0 Then
            green = "00"
        Else
            green = Right("0" & Hex(CInt(g * 255)), 2)
        End If
        If b >= 1.0 Then
            blue = "FF"
        ElseIf b <= 0 Then
            blue = "00"
        Else
            blue = Right("0" & Hex(CInt(b * 255)), 2)
        End If

        Return red & green & blue
    End Function

    ''' <summary>
    ''' Builds a parent and six child features the first time a topic's status parent is seen. The
    ''' last two topic segments are dropped and '/status' appended, so 'ratgdo/garage/status/door'
    ''' gives the parent 'ratgdo/garage/status', named 'garage'. Once the parent exists, only motion
    ''' topics are acted on: they are added to ratdgoMotionList, and RatdgoTimer is restarted.
    ''' </summary>
    Private Sub Ratdgo(sSource As String)
        Try
            Dim arrTopic As String() = Split(sSource, "/")
            ' ReDim Preserve to Length - 3 keeps all but the last two segments.
            ReDim Preserve arrTopic(arrTopic.Length - 3)
            Dim sParentTopic As String = Join(arrTopic, "/") & "/status"
            Dim iParent As Integer = -1
            If Not ParentDictionary.TryGetValue(sParentTopic, iParent) Then
                iParent = hsCommon.NewParent(sParentTopic)
                hs.UpdatePropertyByRef(iParent, EProperty.Location, "ratgdo")
                hs.UpdatePropertyByRef(iParent, EProperty.Location2, "ratgdo")
                hs.UpdatePropertyByRef(iParent, EProperty.Name, arrTopic(arrTopic.Length - 1))
            Else
                If sSource.EndsWith("motion") Then

                    hsCommon.hsWritelog("branelorMQTT Debug", "Ratdgo Motion " & sSource & " ,Exists " & ratdgoMotionList.Contains(sSource).ToString)
                    If Not ratdgoMotionList.Contains(sSource) Then ratdgoMotionList.Add(sSource)
                    RatdgoTimer.Stop()
                    RatdgoTimer.Start()
                End If
                Exit Sub
            End If
            Dim arrSensor() As String = {"Availability", "Door", "Light", "Lock", "Motion", "Obstruction"}
            Dim arrCommandable As Boolean() = {False, True, True, False, False, False}
            Dim sGraphic As String = "/images/HomeSeer/status/"
            ' The children are 'availability', 'door', 'light', 'lock', 'motion' and 'obstruction'
            ' under the parent. Only door and light can be commanded, with a publish topic made by
            ' replacing 'status' with 'command'. Existing child topics are not recreated.
            For i As Integer = 0 To arrSensor.Length - 1
                Dim sTopic As String = sParentTopic & "/" & arrSensor(i).ToLower
                If Not MQTTReceiveDictionary.ContainsKey(sTopic) Then

                    Dim _MqttReport As New MqttReport
                    With _MqttReport
                        .Init()
                        .StatusType = StatusTypes.Button
                        .Source = sTopic
                        If arrCommandable(i) Then
                            .Topic = .Source.Replace("status", "command")
                            .Misc = EnumMisc.ShowValues
                        Else
                            .Topic = ""
                            .Misc = 16
                        End If
                        Dim arrStatus() As String
                        ' Each child maps payload words to values 0 to n-1 in order, and arrStatus
                        ' lists one image per value in that same order.
                        If i = 0 Then
                            .VgpMax = 2
                            .AddVGP(New VGPItem With {.MQTTKey = "offline", .HSValue = 0, .HSControl = "", .HSStatus = "Offline"})
                            .AddVGP(New VGPItem With {.MQTTKey = "online", .HSValue = 1, .HSControl = "", .HSStatus = "Online"})
                            arrStatus = {"alarm.png", "alarmtest.png"}
                        ElseIf i = 1 Then
                            .VgpMax = 5
                            .AddVGP(New VGPItem With {.MQTTKey = "opening", .HSValue = 0, .HSControl = "", .HSStatus = "Opening"})
                            .AddVGP(New VGPItem With {.MQTTKey = "open", .HSValue = 1, .HSControl = "open", .HSStatus = "Open"})
                            .AddVGP(New VGPItem With {.MQTTKey = "closing", .HSValue = 2, .HSControl = "", .HSStatus = "Closing"})
                            .AddVGP(New VGPItem With {.MQTTKey = "closed", .HSValue = 3, .HSControl = "close", .HSStatus = "Closed"})
                            .AddVGP(New VGPItem With {.MQTTKey = "stopped", .HSValue = 4, .HSControl = "stop", .HSStatus = "Stopped"})
                            arrStatus = {"Garage-Opening.png", "Garage-Open.png", "Garage-Closing.png", "Garage-Closed.png", "Garage-Stopped.png"}
                        ElseIf i = 2 Then
                            .VgpMax = 2
                            .AddVGP(New VGPItem With {.MQTTKey = "off", .HSValue = 0, .HSControl = "off", .HSStatus = "Off"})
                            .AddVGP(New VGPItem With {.MQTTKey = "on", .HSValue = 1, .HSControl = "on", .HSStatus = "On"})
                            arrStatus = {"off.gif", "on.gif"}
                        ElseIf i = 3 Then
                            .VgpMax = 2
                            .AddVGP(New VGPItem With {.MQTTKey = "unlocked", .HSValue = 0, .HSControl = "", .HSStatus = "Unlocked"})
                            .AddVGP(New VGPItem With {.MQTTKey = "locked", .HSValue = 1, .HSControl = "", .HSStatus = "Locked"})
                            arrStatus = {"unlocked.gif", "locked.gif"}
                        ElseIf i = 4 Then
                            .VgpMax = 2
                            .AddVGP(New VGPItem With {.MQTTKey = "nomotion", .HSValue = 0, .HSControl = "", .HSStatus = "NoMotion"})
                            .AddVGP(New VGPItem With {.MQTTKey = "detected", .HSValue = 1, .HSControl = "", .HSStatus = "Motion"})
                            arrStatus = {"nomotion.gif", "motion.gif"}
                        Else
                            .VgpMax = 2
                            .AddVGP(New VGPItem With {.MQTTKey = "clear", .HSValue = 0, .HSControl = "", .HSStatus = "Clear"})
                            .AddVGP(New VGPItem With {.MQTTKey = "obstructed", .HSValue = 1, .HSControl = "", .HSStatus = "Obstructed"})
                            arrStatus = {"alarm.png", "alarmtest.png"}
                        End If
                        .Template = "$$CONTROL:"
                        .Accept = True
                        .PluginDevice = 1
                        .Accept = True
                        ' The ref comes from UseNextVirtualDevice under the parent. The entry is
                        ' registered by topic and by ref before its properties and database record
                        ' are written.
                        .Ref = hsCommon.UseNextVirtualDevice(.Source, sParentTopic, 1, iParent, False)
                        MQTTReceiveDictionaryAdd(.Source, _MqttReport)
                        AddToMQTTRefDictionary(.Ref, .Source)
                        hsCommon.UpdateDeviceProperties(MQTTReceiveDictionary(.Source), True)
                        Database.SaveReceive(_MqttReport)
                        ' Status graphics are attached by value: image zzz goes to the VGP whose
                        ' HSValue is zzz and is labelled with its status text.
                        For zzz As Integer = 0 To arrStatus.Length - 1
                            Dim _VGPList As Dictionary(Of String, VGPItem) = .GetVGP
                            For Each _oVGP As VGPItem In _VGPList.Values
                                If _oVGP.HSValue = zzz Then
                                    hs.AddStatusGraphicToFeature(_MqttReport.Ref, New StatusGraphic(sGraphic & arrStatus(zzz), zzz, _oVGP.HSStatus))
                                    Exit For
                                End If
                            Next
                        Next
                        ' The door keeps controls only for open, close and stop; values 0
                        ' (opening) and 2 (closing) lose their controls.
                        If i = 1 Then
                            hs.DeleteStatusControlByValue(.Ref, 0)
                            hs.DeleteStatusControlByValue(.Ref, 2)
                        End If
                        hs.UpdatePropertyByRef(.Ref, EProperty.Location, "ratgdo")
                        hs.UpdatePropertyByRef(.Ref, EProperty.Location2, "ratgdo")
                        ' Child names are '<device>-<sensor>', for example 'garage-Door'.
                        hs.UpdatePropertyByRef(.Ref, EProperty.Name, arrTopic(arrTopic.Length - 1) & "-" & arrSensor(i))
                        Dim apiT As New HomeSeer.PluginSdk.Devices.Identification.TypeInfo
                        apiT.ApiType = CType(513, HomeSeer.PluginSdk.Devices.Identification.EApiType)
                        hs.UpdatePropertyByRef(_MqttReport.Ref, EProperty.DeviceType, apiT)

                    End With
                End If
            Next
        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "Ratdgo", ex)
        End Try
    End Sub
End Class
