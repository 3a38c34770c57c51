Imports HomeSeer.PluginSdk.Devices

Partial Public Class Shelly

    ''' <summary>
    ''' Handles one parsed MQTT message for a device under sShellies. While the device root is
    ''' not in ParentDictionary, it creates every feature the type can report, each keyed by
    ''' Source in MQTTReceiveDictionary, and seeds those that match this message. Afterwards it
    ''' only refreshes existing features for the few types handled in the Else branch.
    ''' </summary>
    Public Function ProcessPayload(PayloadListIn As Dictionary(Of String, String)) As Boolean

        ' bSet starts False on every call. Each case that reads it normally assigns it first, from
        ' a topic comparison or a PayloadList key test. So its value carries over only between
        ' blocks inside one case, never between calls. Where a case reads it without assigning it,
        ' it is still False there.
        Dim bSet As Boolean
        ' sValue holds the text used to seed new features. It is replaced by sPayload just below.
        ' The dimmer case, the dimmer sensors and the plus/pro refresh overwrite it field by field
        ' through GetPayloadList or PayloadList. Within one call it therefore does not always hold
        ' the raw message.
        Dim sValue As String = ""
        ' nhref is reused for every feature ref returned by UseNextVirtualDevice during this call.
        ' nParent holds the parent ref for sParent. Each creation case fills nParent from
        ' ParentDictionary or NewParent before it builds its first feature, so both start at 0
        ' only until that first lookup.
        Dim nhref, nParent As Integer
        ' sNode names the field or sub-path of the feature being built. It is often also the key
        ' passed to GetPayloadList, the value compared with sEndNode, or the type label given to
        ' UseNextVirtualDevice. So each block sets it before those calls, and a block that forgets
        ' to set it inherits the previous block's value.
        Dim sNode As String
        ' bYes marks the announce path. When True it forces the creation branch even though the
        ' parent may already be known. It also lets a message with no end node get past the early
        ' exit further down.
        Dim bYes As Boolean = False

        ' PayloadList is stored before any branch, so every PayloadList lookup later in this
        ' method sees this message's keys.
        PayloadList = PayloadListIn
        ' When the message carries a notJSON entry, its raw text replaces sPayload.
        If PayloadList.ContainsKey("notJSON") = True Then sPayload = PayloadList("notJSON")
        ' sValue takes the message text after any notJSON override. Every case that seeds a
        ' feature from the raw message therefore uses the replacement text whenever a notJSON
        ' entry was present.
        sValue = sPayload
        ' "online" messages go to HandleLWT as availability and return before any type
        ' dispatch, so they never create or refresh features.
        If sEndNode = "online" Then
            HandleLWT("")
            Return True
        End If

        'bypass for button
        If sEndNode = "0" Then
            ' For these two bulb types, any message whose end node is 0 returns here. Their
            ' features are keyed on the .../color/0/status topic plus a field. While the root is
            ' still unknown, going on would make the bulb case build a second set of keys, such as
            ' parent/color/0:ison, from the bare channel topic.
            If sType = "shellybulb" OrElse sType = "shellycolorbulb" Then Return True
            ' In input mode, an shellyrgbw2 drops its end-node-0 messages here, before any feature
            ' work. In any other mode the message continues to the checks and the type dispatch
            ' below.
            If sType = "shellyrgbw2" AndAlso sMode = "input" Then Return True
            ' Dimmer features are fed from parent/light/0/status, so the bare .../light/0
            ' message is dropped here. arrTopic needs at least two segments for this test.
            If (sType = "shellydimmer" OrElse sType = "shellydimmer2" OrElse sType = "ShellyVintage") AndAlso arrTopic(arrTopic.Length - 2) = "light" Then Return True
        End If
        ' Traffic whose sMode reads announce returns True without touching any dictionary. It
        ' therefore never creates or refreshes a feature. The announce subtopic is handled
        ' separately just below, through UpdateAnnounce.
        If sMode = "announce" Then
            '[*shellies/device_id/announce{"mac":"","ip":"","new_fw":false,"fw_ver":"","model":"","gen":""}*]
            Return True
        End If

        ' A message on the announce subtopic is turned into a message for the announced device.
        ' UpdateAnnounce supplies the device subtopic, sTopic is rebuilt as sShellies/subtopic,
        ' and sType is cut from that subtopic. Because sTopic then equals sParent, the bulb and
        ' ShellyBulbDuo cases redirect it to their status topic.
        If sSubtopic = "announce" Then
            'this is an suitable entry to update announce
            sSubtopic = UpdateAnnounce()
            ' An empty result from UpdateAnnounce means there is nothing to build. The method
            ' stops with True before sTopic and sType are changed, so the announce message leaves
            ' no trace.
            If sSubtopic = "" Then Return True
            sTopic = sShellies & "/" & sSubtopic
            ' InStrRev gives the 1-based position of the last dash, and Substring(0, nIndex - 1)
            ' keeps everything before it. For shellyht-ABC the dash is at 9, so sType becomes
            ' shellyht. For shellyplug-s-XYZ the last dash is at 13, giving shellyplug-s. A
            ' subtopic with no dash becomes sType whole.
            Dim nIndex As Integer = InStrRev(sSubtopic, "-")
            If nIndex > 0 Then sType = sSubtopic.Substring(0, nIndex - 1) Else sType = sSubtopic
            bYes = True
        End If

        ' Unless the announce path set bYes, a message with no end node stops here and creates
        ' nothing.
        If sEndNode Is Nothing Then
            ' An ordinary message with a Nothing end node returns True here. The announce path
            ' continues even when its end node is Nothing, because bYes was set above.
            If bYes = False Then
                Return True
            End If
        End If

        ' sParent is the device root, sShellies/subtopic. It is the ParentDictionary key, the
        ' prefix of every Source and device name built below, and the key the plus/pro refresh
        ' uses to fetch the parent ref.
        Dim sParent As String = sShellies & "/" & sSubtopic

        ' Creation runs while sParent is missing from ParentDictionary, or when bYes is set.
        ' Once the parent is known, the Else branch only refreshes features. Inside each case,
        ' the MQTTReceiveDictionary check on Source stops a repeated pass from creating a
        ' second feature for the same key.
        If ParentDictionary.ContainsKey(sParent) = False Or bYes = True Then

            ' Each case builds the full set of features for one device type. Most blocks follow
            ' the same steps: Init, fill fields, UseNextVirtualDevice, register in both
            ' dictionaries, set Misc, SaveReceive, UpdateDeviceProperties, AddGraphic, optionally
            ' rewrite graphics, then seed the value. Misc is set before SaveReceive in every
            ' block, so the stored record includes it.
            Select Case sType
                Case "shellyplug", "shellyplug-s"
                    ' The parent ref already known for this root is reused; otherwise one is
                    ' made. Every feature below is placed under nParent.
                    If ParentDictionary.TryGetValue(sParent, nParent) = False Then
                        ' NewParent creates the parent for sParent and returns its ref. In this
                        ' method ParentDictionary is only read, through TryGetValue here and the
                        ' ContainsKey test that chose this branch. Whether NewParent records the
                        ' new ref there is decided inside NewParent.
                        nParent = hsCommon.NewParent(sParent)
                    End If

                    ' This local hides the outer sTopic for the rest of the shellyplug case,
                    ' so reassigning it at i = 2 does not change the outer value.
                    Dim sTopic As String = sParent & "/relay/0"
                    ' sEndNodes, iHSTypes, sHSTypes and iDecimals are parallel. Index i picks
                    ' all four, so they must keep the same length and order. A value of -1 in
                    ' iDecimals leaves the AddGraphic graphics unchanged.
                    Dim sEndNodes() As String = {"power", "energy", "temperature", "temperature_f", "overtemperature"}
                    Dim iHSTypes() As Integer = {6, 6, 1, 1, 2}
                    Dim sHSTypes() As String = {" Watt", " Watt-min", " " & Chr(176) & " C", " " & Chr(176) & " F", ""}
                    Dim iDecimals() As Integer = {2, 2, 2, 2, -1}

                    ' obj first holds the relay feature and is then replaced by a fresh MqttReport
                    ' for each reading in the loop. Every dictionary entry therefore holds its own
                    ' object, and changing one feature's report never alters another's.
                    Dim obj As New MqttReport
                    ' sNode is relay here. That makes the device name sParent-relay and the type
                    ' label relay. The loop below then overwrites sNode with each reading's name.
                    sNode = "relay"

                    With obj
                        ' Init resets the report before any field is set. Every block starts from
                        ' the same defaults, and the Source assigned next is the key used for the
                        ' existence check.
                        .Init()
                        .Source = sTopic

                        ' The relay is created once, with Source parent/relay/0. Commands go
                        ' to parent/relay/0/command, which is registered for sending.
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True

                            ' Payload is assigned twice. The guarded assignment applies only to
                            ' the relay end node, while the unguarded one after it gives the relay
                            ' this message's text whatever the end node. Only the later
                            ' SetDeviceValueString, which is guarded, decides whether that text
                            ' reaches the device during this pass.
                            If sEndNode = "0" Then 'relay
                                .Payload = sValue
                            End If
                            .PluginDevice = 1
                            .Payload = sValue
                            Dim sTopicTemp = sTopic & "/command"
                            .Topic = sTopicTemp
                            ' The registered send topic and Topic are the same string,
                            ' parent/relay/0/command. Changing one without the other would make
                            ' this feature's command topic differ from the registered one.
                            AddToMQTTSendTopicList(sTopicTemp)
                            ' With the bare $$LABEL: template, the sent text is just the chosen
                            ' state's label with nothing around it. The dimmer has_timer feature,
                            ' by contrast, wraps the label in JSON.
                            .Template = "$$LABEL:"
                            .StatusType = StatusTypes.Button
                            .AddVGPNew("off", "", "")
                            .AddVGPNew("on", "", "")
                            ' UseNextVirtualDevice returns the ref of the feature named
                            ' sParent-relay under nParent, with Source as its key and relay as its
                            ' type label. That ref goes into Ref and is used for both dictionaries
                            ' and for every later graphic call on this feature.
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, .Source, sNode, nParent, False)
                            .Ref = nhref
                            ' The report is registered by Source for incoming messages and by ref
                            ' for the reverse lookup. From here on the ContainsKey test above is
                            ' true for parent/relay/0, so later passes skip this whole block.
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)

                            ' Misc is DEFAULTMISC with 256 added. It is set after registration but
                            ' before SaveReceive and UpdateDeviceProperties, so both the stored
                            ' record and the feature's properties are built with it.
                            .Misc = CInt(DEFAULTMISC Or 256)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            ' The overpower state is added after SaveReceive and
                            ' UpdateDeviceProperties. AddGraphic still gets the three labels
                            ' off, on and overpower.
                            .AddVGPNew("overpower", "", "")
                            AddGraphic(nhref, MONITOR, {"off", "on", "overpower"})
                            ' Only a message on the relay end node seeds the relay's value.
                            ' Otherwise the new feature takes no value from this message.
                            If sEndNode = "0" Then
                                SetDeviceValueString(obj)
                            End If
                        End If

                    End With
                    ' The loop walks the five readings in array order, using index i for all four
                    ' parallel arrays. For shellyplug-s all five are created. A shellyplug is cut
                    ' short at index 2 by the check below, so it gets only power and energy beside
                    ' the relay.
                    For i = 0 To sEndNodes.Length - 1
                        sNode = sEndNodes(i)
                        ' Power and energy sit under the relay, for example
                        ' parent/relay/0/power. From index 2 on, nodes hang off the root
                        ' instead, as in parent/temperature. A plain shellyplug returns here
                        ' with only power and energy created.
                        If i = 2 Then
                            If sType = "shellyplug" OrElse sType = "shellyplugus" Then
                                Return True
                            End If
                            sTopic = sParent
                        End If
                        obj = New MqttReport
                        With obj
                            .Init()
                            ' Source is the relay topic plus the node for indexes 0 and 1, for
                            ' example parent/relay/0/energy. From index 2 it is the root plus the
                            ' node, for example parent/overtemperature, because sTopic was
                            ' switched to sParent.
                            .Source = sTopic & "/" & sNode
                            If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                                .Accept = True
                                ' Only a message whose end node names this reading seeds it. A
                                ' message on parent/relay/0/power seeds power, while energy is
                                ' created without this message's text and waits for its own
                                ' message.
                                If sEndNode = sNode Then
                                    .Payload = sValue
                                End If
                                .PluginDevice = 1
                                .Topic = ""
                                .Template = ""
                                Dim sPairs() As String
                                ' Indexes 0 to 3 are numeric readings. Index 4,
                                ' overtemperature, maps 0 and 1 to false and true.
                                If i < 4 Then
                                    .StatusType = StatusTypes.Number
                                    sPairs = {}
                                Else
                                    .StatusType = StatusTypes.List
                                    .AddVGPNew("0", "false", "")
                                    .AddVGPNew("1", "true", "")
                                    sPairs = {"false", "true"}
                                End If
                                ' The device name is sParent-node, for example
                                ' sParent-temperature_f, and the node also serves as the type
                                ' label.
                                nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, .Source, sNode, nParent, False)
                                .Ref = nhref
                                MQTTReceiveDictionaryAdd(.Source, obj)
                                AddToMQTTRefDictionary(nhref, .Source)
                                .Misc = CInt(DEFAULTMISC Or 256)
                                Database.SaveReceive(obj)
                                hsCommon.UpdateDeviceProperties(obj, False)

                                ' For the numeric readings sPairs is empty, so AddGraphic gets
                                ' only the type from iHSTypes. For overtemperature it also gets
                                ' the labels false and true, matching the two VGP entries.
                                AddGraphic(nhref, iHSTypes(i), sPairs)
                                If iDecimals(i) >= 0 Then
                                    ' This needs the graphics AddGraphic just created. The
                                    ' list is read before ClearStatusGraphicsByRef, then each
                                    ' entry is added back with the decimal count and
                                    ' additional-data token 0 as its range suffix. The unit
                                    ' text goes into the feature's Suffix property after the
                                    ' loop, so a power reading shows 2 decimals followed by "
                                    ' Watt".
                                    Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                                    hs.ClearStatusGraphicsByRef(nhref)
                                    For Each sg As StatusGraphic In sgL
                                        sg.TargetRange.DecimalPlaces = iDecimals(i)
                                        sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                        sg.HasAdditionalData = True
                                        hs.AddStatusGraphicToFeature(nhref, sg)
                                    Next
                                    hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({sHSTypes(i)}))
                                End If
                                ' SetDeviceValueString runs under the same end-node test as the
                                ' Payload assignment above. A reading therefore never gets a value
                                ' from another node's text.
                                If sEndNode = sNode Then
                                    SetDeviceValueString(obj)
                                End If
                            End If
                        End With
                    Next
                    Exit Select
                Case "shellyswitch", "shellyuni"
                    ' shellyswitch and shellyuni share five commands on two channels, ten features
                    ' in all, under one parent ref that is found or created here. Only shellyuni
                    ' adds more after the loops.
                    If ParentDictionary.TryGetValue(sParent, nParent) = False Then
                        nParent = hsCommon.NewParent(sParent)
                    End If
                    ' sHeader is the root itself. Sources therefore look like parent/relay/1 or
                    ' parent/input_event/0:event, with the colon carried over from the command
                    ' name.
                    Dim sHeader As String = sParent

                    ' Each command is built for channels 0 and 1. A name with a colon gets the
                    ' channel inserted before the colon, so input_event:event becomes
                    ' input_event/1:event. Other names get it appended, so relay becomes
                    ' relay/1. iHSTypes is parallel to sCmds.
                    Dim sCmds() As String = {"input_event:event", "input_event:event_cnt", "longpush", "input", "relay"}
                    Dim iHSTypes() As Integer = {26, 24, 26, 0, 5}
                    ' The outer loop picks the command and the inner loop the channel. Both
                    ' channels of a command are built before the next command, so refs are handed
                    ' out in command order: events, counts, longpush, input, relay.
                    For i = 0 To sCmds.Length - 1
                        For j = 0 To 1
                            If InStr(sCmds(i), ":") > 0 Then
                                sNode = Replace(sCmds(i), ":", "/" & j.ToString & ":")
                            Else
                                sNode = sCmds(i) & "/" & j.ToString
                            End If

                            Dim obj As New MqttReport

                            With obj
                                .Init()
                                .Source = sHeader & "/" & sNode
                                If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                                    .Accept = True
                                    ' sEndNode is compared with the whole node string, such as
                                    ' relay/1 or input_event/0:event. Both the Payload and the
                                    ' later seeding therefore depend on an exact match with that
                                    ' compound string.
                                    If sEndNode = sNode Then 'button
                                        .Payload = sValue
                                    End If
                                    .PluginDevice = 1
                                    Dim lPairs() As String
                                    ' The branches depend on position in sCmds. 4 is the relay
                                    ' with a command topic, 3 is input, 2 is longpush, 0 is
                                    ' the event letters S and L, and 1 is the numeric event
                                    ' count.
                                    If i = 4 Then
                                        ' The relay's command topic is its Source plus /command,
                                        ' for example parent/relay/1/command. The relay branch is
                                        ' the only one of the five that sets a Topic.
                                        .Topic = .Source & "/command"
                                        .StatusType = StatusTypes.Button
                                        .AddVGPNew("off", "Off", "")
                                        .AddVGPNew("on", "On", "")

                                        ' AddGraphic receives Off, On and Overpower, one more
                                        ' label than the two VGP entries added above.
                                        lPairs = {"Off", "On", "Overpower"}

                                    ElseIf i = 3 Then

                                        .StatusType = StatusTypes.Button
                                        .AddVGPNew("0", "off", "")
                                        .AddVGPNew("1", "on", "")
                                        lPairs = {"Off", "On"}

                                    ElseIf i = 2 Then
                                        .StatusType = StatusTypes.Button
                                        .AddVGPNew("0", "Short", "")
                                        .AddVGPNew("1", "Long", "")
                                        lPairs = {"Short", "Long"}
                                    ElseIf i = 0 Then
                                        .StatusType = StatusTypes.Button
                                        .AddVGPNew("S", "Short", "")
                                        .AddVGPNew("L", "Long", "")
                                        lPairs = {"Short", "Long"}
                                    Else

                                        ' The event count is a plain number, so it gets no VGP
                                        ' entries and an empty label list. It is also the only
                                        ' branch of the five that sets a Template.
                                        .StatusType = StatusTypes.Number
                                        lPairs = {}

                                        .Template = "$$LABEL:"
                                    End If

                                    ' The device name is sParent followed directly by the node
                                    ' with slashes turned into dashes. So relay/1 gives sParent &
                                    ' "relay-1", and input_event/0:event gives sParent &
                                    ' "input_event-0:event".
                                    nhref = hsCommon.UseNextVirtualDevice(sParent & Replace(sNode, "/", "-"), .Source, sNode, nParent, False)
                                    .Ref = nhref
                                    MQTTReceiveDictionaryAdd(.Source, obj)
                                    AddToMQTTRefDictionary(nhref, .Source)

                                    .Misc = CInt(DEFAULTMISC Or 256)
                                    Database.SaveReceive(obj)
                                    hsCommon.UpdateDeviceProperties(obj, False)
                                    ' iHSTypes(i) picks the type per command, so both channels of
                                    ' a command get the same type and label list.
                                    AddGraphic(nhref, iHSTypes(i), lPairs)
                                    If sEndNode = sNode Then 'button
                                        SetDeviceValueString(obj)
                                    End If
                                End If

                            End With
                        Next

                    Next
                    ' shellyuni gets the shellyswitch inputs and relays plus an external
                    ' sensor and an ADC feature.
                    If sType = "shellyuni" Then
                        ' AddExternalSensor receives sValue, the text of this message, along with
                        ' the root and the parent ref. AddADC gets only the root and the parent
                        ' ref.
                        AddExternalSensor(sParent, nParent, sValue)
                        AddADC(sParent, nParent)
                    End If
                    Exit Select
                Case "ShellyBulbDuo" ' This device handled by shellybulb
                    If ParentDictionary.TryGetValue(sParent, nParent) = False Then
                        nParent = hsCommon.NewParent(sParent)
                    End If

                    ' A message on the device root is redirected to parent/light/0/status.
                    ' sTopic here is not a local of this method, so this rewrite and the power
                    ' and energy rewrites below remain after the call returns.
                    If sTopic = sParent Then
                        sTopic &= "/light/0/status"
                    End If

                    ' Replace swaps every "status" in the topic. parent/light/0/status becomes
                    ' parent/light/0/set here and parent/light/0/command on the next line.
                    Dim sTopicSet As String = sTopic.Replace("status", "set")
                    Dim sTopicCommand As String = sTopic.Replace("status", "command")

                    ' Both derived topics are registered as send topics on every pass through this
                    ' case, before any existence check. A repeated announce pass therefore
                    ' registers them again, even when every feature already exists.
                    AddToMQTTSendTopicList(sTopicSet)
                    AddToMQTTSendTopicList(sTopicCommand)

                    sNode = "state"
                    ' The state report below is filled in but never passed to
                    ' UseNextVirtualDevice, to either dictionary or to SaveReceive. It keeps Ref
                    ' -1 and is dropped when obj is reassigned for ison. This case therefore
                    ' creates no state feature.
                    Dim obj As New MqttReport

                    With obj
                        .Init()
                        .Source = sParent & "/light/0"
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = False
                            ' Payload comes from the state field of the parsed payload, with on
                            ' and off rewritten as true and false. Any other text, including
                            ' whatever GetPayloadList returns for a missing field, stays as it is.
                            .Payload = GetPayloadList(sNode)
                            If .Payload = "on" Then
                                .Payload = "true"
                            ElseIf .Payload = "off" Then
                                .Payload = "false"
                            End If
                            .PluginDevice = 1
                            .Topic = sTopicCommand
                            .Template = "$$LABEL:"
                            .StatusType = StatusTypes.Button
                            OffOnVGP(obj)
                            .Misc = CInt(DEFAULTMISC Or 256 Or 8192)
                            .Ref = -1
                        End If

                    End With

                    sNode = "ison"

                    obj = New MqttReport
                    With obj
                        .Init()
                        ' From here on, features are keyed as the status topic, a colon and the
                        ' field, for example parent/light/0/status:ison. One status message
                        ' therefore carries the values of all of them by field name.
                        .Source = sTopic & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            ' GetPayloadList supplies the initial value from this message's parsed
                            ' ison field. The SetDeviceValueString call at the end of the block
                            ' pushes it even when the field was absent.
                            .Payload = GetPayloadList(sNode)
                            .PluginDevice = 1
                            .Topic = sTopicCommand
                            .Template = "$$LABEL:"
                            .StatusType = StatusTypes.Button
                            OffOnVGP(obj)
                            ' Unlike Source, the second argument here is sTopic, the status topic
                            ' without the field. The device is named sParent-ison.
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, sTopic, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            ' In this case ison, white and brightness carry 8192 in Misc on top of
                            ' DEFAULTMISC Or 256. has_timer, the timer fields, temp, ramprate,
                            ' power and energy use only DEFAULTMISC Or 256.
                            .Misc = CInt(DEFAULTMISC Or 256 Or 8192)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, ISON, {"off", "on", "overpower"})
                            SetDeviceValueString(obj)
                        End If
                    End With

                    obj = New MqttReport
                    sNode = "has_timer"
                    With obj
                        .Init()
                        .Source = sTopic & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            ' has_timer takes the false or true text straight from the payload,
                            ' matched by the two VGP keys added next.
                            .Payload = GetPayloadList(sNode)
                            .PluginDevice = 1
                            .Topic = ""
                            .Template = ""
                            .StatusType = StatusTypes.Button
                            .AddVGPNew("false", "", "")
                            .AddVGPNew("true", "", "")
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, sTopic, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            ' Here the graphics are cleared before AddGraphic, which no other
                            ' block in this case does. has_timer therefore starts from an empty
                            ' graphic list before the COUNTER set is applied.
                            hs.ClearStatusGraphicsByRef(nhref)
                            AddGraphic(nhref, COUNTER, {})
                            SetDeviceValueString(obj)
                        End If

                    End With

                    obj = New MqttReport
                    sNode = "timer_started"
                    With obj
                        .Init()
                        .Source = sTopic & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            .Payload = GetPayloadList(sNode)
                            .PluginDevice = 1
                            .Topic = ""
                            ' timer_started uses the $$VALUE: template and the Number type. It
                            ' shows the reported number with the graphics AddGraphic gives it,
                            ' without the decimals and suffix rewrite that timer_duration and
                            ' timer_remaining get.
                            .Template = "$$VALUE:"
                            .StatusType = StatusTypes.Number
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, sTopic, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)

                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, COUNTER, {})
                            SetDeviceValueString(obj)
                        End If

                    End With
                    obj = New MqttReport
                    sNode = "timer_duration"

                    With obj
                        .Init()
                        .Source = sTopic & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            .Payload = GetPayloadList(sNode)
                            .PluginDevice = 1
                            .Topic = ""
                            .Template = "$$VALUE:"
                            .StatusType = StatusTypes.Number
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, sTopic, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)

                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, COUNTER, {})
                            ' The rewrite reads the graphics just created, clears them, and adds
                            ' each back with 0 decimals and the additional-data token as its
                            ' suffix. The sec unit then goes into the Suffix property, so a
                            ' duration of 30 shows as 30 followed by sec.
                            Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                            hs.ClearStatusGraphicsByRef(nhref)
                            For Each sg As StatusGraphic In sgL
                                sg.TargetRange.DecimalPlaces = 0
                                sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                sg.HasAdditionalData = True
                                hs.AddStatusGraphicToFeature(nhref, sg)
                            Next
                            hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({" sec"}))
                            SetDeviceValueString(obj)
                        End If
                    End With

                    obj = New MqttReport
                    sNode = "timer_remaining"
                    With obj
                        .Init()
                        .Source = sTopic & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            .Payload = GetPayloadList(sNode)
                            .PluginDevice = 1
                            .Topic = ""
                            .Template = "$$VALUE:"
                            .StatusType = StatusTypes.Number
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, sTopic, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)

                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, COUNTER, {})

                            Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                            hs.ClearStatusGraphicsByRef(nhref)
                            For Each sg As StatusGraphic In sgL
                                sg.TargetRange.DecimalPlaces = 0
                                sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                sg.HasAdditionalData = True
                                hs.AddStatusGraphicToFeature(nhref, sg)
                            Next
                            hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({" sec"}))
                            SetDeviceValueString(obj)
                        End If

                    End With

                    obj = New MqttReport
                    sNode = "white"
                    With obj
                        .Init()
                        .Source = sTopic & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            ' GetPayloadListNumber returns the field as a number, which is stored
                            ' in an Integer. The Payload is therefore whole-number text such as
                            ' 80, with no 0 to 255 scaling in this case.
                            Dim Value As Integer = GetPayloadListNumber(sNode)
                            .Accept = True
                            .Payload = Value.ToString
                            .PluginDevice = 1
                            ' white, temp and brightness all send on the derived set topic,
                            ' parent/light/0/set. The slider ones also carry 8192 in Misc.
                            .Topic = sTopicSet

                            .Template = "$$VALUE:"
                            .StatusType = StatusTypes.Slider
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, sTopic, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256 Or 8192)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, COUNTER, {})

                            Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                            hs.ClearStatusGraphicsByRef(nhref)
                            For Each sg As StatusGraphic In sgL
                                sg.TargetRange.DecimalPlaces = 0
                                sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                sg.HasAdditionalData = True
                                hs.AddStatusGraphicToFeature(nhref, sg)
                            Next
                            hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({" %"}))

                            SetDeviceValueString(obj)
                        End If

                    End With
                    obj = New MqttReport
                    sNode = "temp"
                    With obj
                        .Init()
                        .Source = sTopic & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            Dim Value As Integer = GetPayloadListNumber(sNode)
                            .Accept = True
                            .Payload = Value.ToString
                            .PluginDevice = 1
                            .Topic = sTopicSet

                            .Template = "$$VALUE:"
                            .StatusType = StatusTypes.Number
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, sTopic, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, WHITE, {})
                            Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                            hs.ClearStatusGraphicsByRef(nhref)
                            For Each sg As StatusGraphic In sgL
                                sg.TargetRange.DecimalPlaces = 0
                                sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                sg.HasAdditionalData = True
                                hs.AddStatusGraphicToFeature(nhref, sg)
                            Next
                            ' temp gets a bare degree suffix with no C or F. Unlike the features
                            ' around it, this block does not call SetDeviceValueString, so this
                            ' pass leaves temp without a pushed value.
                            hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({" " & Chr(176)}))

                        End If

                    End With

                    obj = New MqttReport
                    sNode = "brightness"
                    With obj
                        .Init()
                        .Source = sTopic & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            Dim Value As Integer = GetPayloadListNumber(sNode)
                            .Accept = True
                            .Payload = Value.ToString
                            .PluginDevice = 1
                            .Topic = sTopicSet

                            .Template = "$$VALUE:"
                            .StatusType = StatusTypes.Slider
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, sTopic, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256 Or 8192)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)

                            AddGraphic(nhref, BRIGHTNESS, {})
                            Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                            hs.ClearStatusGraphicsByRef(nhref)
                            For Each sg As StatusGraphic In sgL
                                sg.TargetRange.DecimalPlaces = 0
                                sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                sg.HasAdditionalData = True
                                hs.AddStatusGraphicToFeature(nhref, sg)
                            Next
                            hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({" %"}))

                            SetDeviceValueString(obj)
                        End If

                    End With

                    obj = New MqttReport
                    sNode = "ramprate"
                    With obj
                        .Init()
                        .Source = sTopic & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            ' ramprate starts with an empty Payload. Its Topic swaps /set for /na,
                            ' so parent/light/0/set becomes parent/light/0/na, a topic this case
                            ' does not register with AddToMQTTSendTopicList.
                            .Payload = ""
                            .PluginDevice = 1
                            .Topic = sTopicSet.Replace("/set", "/na")
                            .Template = ""
                            .StatusType = StatusTypes.Number
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, sTopic, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, RATE, {})
                            Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))

                            hs.ClearStatusGraphicsByRef(nhref)
                            For Each sg As StatusGraphic In sgL
                                sg.TargetRange.DecimalPlaces = 0
                                sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                sg.HasAdditionalData = True
                                hs.AddStatusGraphicToFeature(nhref, sg)
                            Next
                            hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({" sec"}))
                            SetDeviceValueString(obj)
                        End If

                    End With

                    obj = New MqttReport
                    sNode = "power"
                    ' parent/light/0/status becomes parent/light/0/power. The energy block
                    ' below then turns it into parent/light/0/energy.
                    sTopic = sTopic.Replace("status", sNode)
                    With obj
                        .Init()
                        ' Source is the bare rewritten topic with no colon field,
                        ' parent/light/0/power. This feature therefore matches a message on that
                        ' topic rather than a field of the status message.
                        .Source = sTopic
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            .Payload = ""
                            .PluginDevice = 1
                            .Topic = ""
                            .Template = ""
                            .StatusType = StatusTypes.Number
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, sTopic, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, ENERGYICON, {})
                            Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))

                            hs.ClearStatusGraphicsByRef(nhref)
                            For Each sg As StatusGraphic In sgL
                                sg.TargetRange.DecimalPlaces = 0
                                sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                sg.HasAdditionalData = True
                                hs.AddStatusGraphicToFeature(nhref, sg)
                            Next
                            ' In this case power shows whole numbers with a Watts suffix. The
                            ' shellyrgbw2 power feature instead uses 2 decimals and Watt.
                            hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({" Watts"}))
                            SetDeviceValueString(obj)
                        End If

                    End With

                    obj = New MqttReport
                    sNode = "energy"
                    sTopic = sTopic.Replace("power", sNode)
                    With obj
                        .Init()
                        ' By this point sTopic holds no "status", so Source equals sTopic,
                        ' i.e. parent/light/0/energy.
                        .Source = Replace(sTopic, "status", "energy")
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            .Payload = ""
                            .PluginDevice = 1
                            .Topic = ""
                            .Template = ""
                            .StatusType = StatusTypes.Number
                            ' The device is named sParent-energy, and sTopic, which by now holds
                            ' parent/light/0/energy, is passed as the source argument.
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, sTopic, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, ENERGYICON, {})

                            Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                            hs.ClearStatusGraphicsByRef(nhref)
                            For Each sg As StatusGraphic In sgL
                                sg.TargetRange.DecimalPlaces = 0
                                sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                sg.HasAdditionalData = True
                                hs.AddStatusGraphicToFeature(nhref, sg)
                            Next
                            hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({" Watt-minute"}))
                            SetDeviceValueString(obj)
                        End If
                    End With

                ' Bulb features are keyed as the status topic, a colon, and the field, for
                ' example parent/color/0/status:ison. The bulb refresh below builds the same
                ' key from sTopic, so updates match only messages on that status topic.
                Case "shellybulb", "shellycolorbulb"
                    If ParentDictionary.TryGetValue(sParent, nParent) = False Then
                        nParent = hsCommon.NewParent(sParent)
                    End If

                    ' A message on the device root is redirected to parent/color/0/status, so
                    ' the set and command topics can be derived by replacing "status".
                    If sTopic = sParent Then
                        sTopic &= "/color/0/status"
                    End If

                    Dim sTopicSet As String = sTopic.Replace("status", "set") '/color/0/set
                    Dim sTopicCommand As String = sTopic.Replace("status", "command") '/color/0/command

                    ' Both topics are registered on every pass through this case, even when every
                    ' feature below already exists.
                    AddToMQTTSendTopicList(sTopicSet)
                    AddToMQTTSendTopicList(sTopicCommand)

                    sNode = "ison"

                    Dim obj As New MqttReport
                    With obj
                        .Init()
                        .Source = sTopic & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            ' ison starts from the ison field of this message. The refresh branch
                            ' later updates it through IsOnKey rather than a plain payload copy.
                            .Payload = GetPayloadList(sNode)
                            .PluginDevice = 1
                            .Topic = sTopicCommand
                            .Template = "$$LABEL:"
                            .StatusType = StatusTypes.Button
                            ' OffOnVGP fills the off and on entries. The overpower entry is added
                            ' separately below, after the feature has been saved.
                            OffOnVGP(obj)
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, sTopic, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256 Or 8192)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            ' The overpower state is added after the save and the property
                            ' update, with HSValue -4 and MQTT key "overpower". AddGraphic
                            ' still receives off, on and overpower.
                            Dim vgpEntry As New VGPItem
                            vgpEntry.HSControl = "overpower"
                            vgpEntry.HSStatus = "overpower"
                            vgpEntry.HSValue = -4
                            vgpEntry.MQTTKey = "overpower"
                            .AddVGP(vgpEntry)
                            AddGraphic(nhref, ISON, {"off", "on", "overpower"})
                            SetDeviceValueString(obj)
                        End If

                    End With

                    obj = New MqttReport
                    sNode = "mode"
                    With obj
                        .Init()
                        .Source = sTopic & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            ' mode takes color or white from the payload, and changes are sent to
                            ' the set topic with no template.
                            .Payload = GetPayloadList(sNode)
                            .PluginDevice = 1
                            .Topic = sTopicSet
                            .Template = ""
                            .StatusType = StatusTypes.Button
                            .AddVGPNew("color", "", "")
                            .AddVGPNew("white", "", "")
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, sTopic, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            ' The graphic labels are Color and White, while the VGP keys are the
                            ' lower-case color and white.
                            AddGraphic(nhref, COLOR, {"Color", "White"})
                            SetDeviceValueString(obj)
                        End If

                    End With

                    obj = New MqttReport
                    sNode = "RGB"

                    With obj
                        .Init()
                        .Source = sTopic & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            ' Each channel is zero-padded to two hex digits. Red 255, green 8
                            ' and blue 0 give "FF0800". A value above 255 keeps only its last
                            ' two hex digits, so 300 (hex 12C) gives "2C".
                            .Payload = Right("00" & Hex(GetPayloadListNumber("red")), 2) & Right("00" & Hex(GetPayloadListNumber("green")), 2) & Right("00" & Hex(GetPayloadListNumber("blue")), 2)
                            .PluginDevice = 1
                            .Topic = sTopicSet
                            .Template = ""
                            ' The ColorPicker feature gets the six-digit hex Payload built above,
                            ' uses no template, and sends to the set topic.
                            .StatusType = StatusTypes.ColorPicker
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, sTopic, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256 Or 8192)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, RGB, {})
                            SetDeviceValueString(obj)
                        End If

                    End With

                    obj = New MqttReport
                    sNode = "white"
                    With obj
                        .Init()
                        .Source = sTopic & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            ' The raw 0 to 255 white level is scaled to percent. 255 gives
                            ' 100, and 128 gives 50.196, which CInt rounds to 50.
                            Dim Value As Integer = CInt(GetPayloadListNumber(sNode) * 100 / 255)
                            .Accept = True
                            .Payload = Value.ToString
                            .PluginDevice = 1
                            .Topic = sTopicSet
                            .Template = "$$VALUE:"
                            .StatusType = StatusTypes.Slider
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, sTopic, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256 Or 8192)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            ' The white slider uses the BRIGHTNESS graphic set and a % suffix with
                            ' no leading space, matching the percent Payload computed above.
                            AddGraphic(nhref, BRIGHTNESS, {})
                            Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                            hs.ClearStatusGraphicsByRef(nhref)
                            For Each sg As StatusGraphic In sgL
                                sg.TargetRange.DecimalPlaces = 0
                                sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                sg.HasAdditionalData = True
                                hs.AddStatusGraphicToFeature(nhref, sg)
                            Next
                            hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({"%"}))
                            SetDeviceValueString(obj)
                        End If

                    End With
                    obj = New MqttReport
                    sNode = "gain"
                    With obj
                        .Init()
                        .Source = sTopic & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            ' gain is stored as the raw whole number, with no 0 to 255 scaling,
                            ' unlike white.
                            Dim Value As Integer = GetPayloadListNumber(sNode)
                            .Accept = True
                            .Payload = Value.ToString
                            .PluginDevice = 1
                            .Topic = sTopicSet
                            .Template = "$$VALUE:"
                            .StatusType = StatusTypes.Slider
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, sTopic, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256 Or 8192)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, BRIGHTNESS, {})
                            Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                            hs.ClearStatusGraphicsByRef(nhref)
                            For Each sg As StatusGraphic In sgL
                                sg.TargetRange.DecimalPlaces = 0
                                sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                sg.HasAdditionalData = True
                                hs.AddStatusGraphicToFeature(nhref, sg)
                            Next
                            hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({"%"}))
                            SetDeviceValueString(obj)
                        End If

                    End With
                    obj = New MqttReport
                    sNode = "temp"
                    With obj
                        .Init()
                        .Source = sTopic & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            Dim Value As Integer = GetPayloadListNumber(sNode)
                            .Accept = True
                            .Payload = Value.ToString
                            .PluginDevice = 1
                            .Topic = sTopicSet
                            .Template = "$$VALUE:"
                            .StatusType = StatusTypes.Number
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, sTopic, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            ' Here SetDeviceValueString runs before AddGraphic and the graphics
                            ' rewrite, the reverse of the other bulb features. The value is pushed
                            ' while the feature has only the properties set by
                            ' UpdateDeviceProperties.
                            SetDeviceValueString(obj)
                            AddGraphic(nhref, WHITE, {})
                            Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                            hs.ClearStatusGraphicsByRef(nhref)
                            For Each sg As StatusGraphic In sgL
                                sg.TargetRange.DecimalPlaces = 0
                                sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                sg.HasAdditionalData = True
                                hs.AddStatusGraphicToFeature(nhref, sg)
                            Next
                            hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({"%"}))
                        End If

                    End With

                    obj = New MqttReport
                    sNode = "brightness"
                    With obj
                        .Init()
                        .Source = sTopic & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            Dim Value As Integer = GetPayloadListNumber(sNode)
                            .Accept = True
                            .Payload = Value.ToString
                            .PluginDevice = 1
                            .Topic = sTopicSet
                            .Template = "$$VALUE:"
                            .StatusType = StatusTypes.Slider
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, sTopic, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256 Or 8192)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, BRIGHTNESS, {})
                            Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                            hs.ClearStatusGraphicsByRef(nhref)
                            For Each sg As StatusGraphic In sgL
                                sg.TargetRange.DecimalPlaces = 0
                                sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                sg.HasAdditionalData = True
                                hs.AddStatusGraphicToFeature(nhref, sg)
                            Next
                            hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({"%"}))
                            SetDeviceValueString(obj)
                        End If

                    End With
                    obj = New MqttReport
                    sNode = "effect"
                    With obj
                        .Init()
                        .Source = sTopic & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            Dim Value As Integer = GetPayloadListNumber(sNode)
                            .Accept = True
                            .Payload = Value.ToString
                            .PluginDevice = 1
                            .Topic = sTopicSet
                            ' The seven effect names are added in this order. The refresh
                            ' branch maps the reported effect number through each entry's
                            ' HSValue back to its MQTTKey. At creation, Payload is still the
                            ' number as text.
                            .AddVGPNew("Off", "", "")
                            .AddVGPNew("Meteor Shower", "", "")
                            .AddVGPNew("Gradual Change", "", "")
                            .AddVGPNew("Breath", "", "")
                            .AddVGPNew("Flash", "", "")
                            .AddVGPNew("On/Off Gradual", "", "")
                            .AddVGPNew("Red/Green Change", "", "")
                            .Template = "$$VALUE:"
                            .StatusType = StatusTypes.List
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, sTopic, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, EFFECT, {"Off", "Meteor Shower", "Gradual Change", "Breath", "Flash", "On/Off Gradual", "Red/Green Change"})

                            SetDeviceValueString(obj)
                        End If

                    End With

                    obj = New MqttReport
                    sNode = "ramprate"
                    With obj
                        .Init()
                        .Source = sTopic & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            ' ramprate again starts empty, and its /na Topic is derived from the
                            ' set topic. It is not refreshed by the bulb branch in the Else part,
                            ' whose field list has no ramprate.
                            .Payload = ""
                            .PluginDevice = 1
                            .Topic = sTopicSet.Replace("/set", "/na")
                            .Template = ""
                            .StatusType = StatusTypes.Number
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, sTopic, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, RATE, {})
                            Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                            hs.ClearStatusGraphicsByRef(nhref)
                            For Each sg As StatusGraphic In sgL
                                sg.TargetRange.DecimalPlaces = 0
                                sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                sg.HasAdditionalData = True
                                hs.AddStatusGraphicToFeature(nhref, sg)
                            Next
                            hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({" sec"}))
                            SetDeviceValueString(obj)
                        End If

                    End With

                    obj = New MqttReport
                    sNode = "has_timer"
                    With obj
                        .Init()
                        .Source = sTopic & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            ' The timer fields copy their payload text as is. In the refresh
                            ' branch they fall into the plain GetPayloadList copy, because only
                            ' ison, RGB, white and effect have special handling there.
                            .Payload = GetPayloadList(sNode)
                            .PluginDevice = 1
                            .Topic = ""
                            .Template = ""
                            .StatusType = StatusTypes.Button
                            .AddVGPNew("false", "", "")
                            .AddVGPNew("true", "", "")
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, sTopic, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            hs.ClearStatusGraphicsByRef(nhref)
                            AddGraphic(nhref, COUNTER, {})
                            SetDeviceValueString(obj)
                        End If

                    End With

                    obj = New MqttReport
                    sNode = "timer_started"
                    With obj
                        .Init()
                        .Source = sTopic & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            .Payload = GetPayloadList(sNode)
                            .PluginDevice = 1
                            .Topic = ""
                            .Template = "$$VALUE:"
                            .StatusType = StatusTypes.Number
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, sTopic, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)

                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, COUNTER, {})
                            SetDeviceValueString(obj)
                        End If

                    End With
                    obj = New MqttReport
                    sNode = "timer_duration"

                    With obj
                        .Init()
                        .Source = sTopic & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            .Payload = GetPayloadList(sNode)
                            .PluginDevice = 1
                            .Topic = ""
                            .Template = "$$VALUE:"
                            .StatusType = StatusTypes.Number
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, sTopic, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)

                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, COUNTER, {})
                            Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                            hs.ClearStatusGraphicsByRef(nhref)
                            For Each sg As StatusGraphic In sgL
                                sg.TargetRange.DecimalPlaces = 0
                                sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                sg.HasAdditionalData = True
                                hs.AddStatusGraphicToFeature(nhref, sg)
                            Next
                            hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({" sec"}))
                            SetDeviceValueString(obj)
                        End If
                    End With

                    obj = New MqttReport
                    sNode = "timer_remaining"
                    With obj
                        .Init()
                        .Source = sTopic & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            .Payload = GetPayloadList(sNode)
                            .PluginDevice = 1
                            .Topic = ""
                            .Template = "$$VALUE:"
                            .StatusType = StatusTypes.Number
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, sTopic, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, COUNTER, {})
                            Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                            hs.ClearStatusGraphicsByRef(nhref)
                            For Each sg As StatusGraphic In sgL
                                sg.TargetRange.DecimalPlaces = 0
                                sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                sg.HasAdditionalData = True
                                hs.AddStatusGraphicToFeature(nhref, sg)
                            Next
                            hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({" sec"}))
                            SetDeviceValueString(obj)
                        End If

                    End With

                Case "shellyrgbw2"
                    ' Color mode uses parent/color/0/status. White channels use
                    ' parent/white/N/status, with # replaced by 0 to 3. Color features are
                    ' named parent-color-node, and white ones parent-white-N-node.
                    Dim sTopicLight As String = sParent & "/color/0/status"
                    Dim sTopicColor As String = sParent & "/white/#/status"
                    Dim sParentColor As String = sParent & "-color"
                    Dim sParentWhite As String = sParent & "-white"
                    Dim sLightMode As String = "color"
                    If ParentDictionary.TryGetValue(sParent, nParent) = False Then
                        nParent = hsCommon.NewParent(sParent)
                    End If

                    Dim sTopicSet As String = sTopicLight.Replace("status", "set") '/color/0/set
                    Dim sTopicCommand As String = sTopicLight.Replace("status", "command") '/color/0/command

                    ' The color set and command topics are registered on every pass. The white
                    ' channels register their own command topics inside the loop below.
                    AddToMQTTSendTopicList(sTopicSet)
                    AddToMQTTSendTopicList(sTopicCommand)

                    ' Every color-side feature below is keyed on parent/color/0/status plus a
                    ' field, which is the same key form the color-mode refresh builds from the
                    ' message topic.
                    Dim obj As New MqttReport
                    sNode = "ison"
                    With obj
                        .Init()
                        .Source = sTopicLight & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            .Payload = GetPayloadList(sNode)
                            .PluginDevice = 1
                            .Topic = sTopicCommand
                            .Template = "$$LABEL:"
                            .StatusType = StatusTypes.Button
                            OffOnVGP(obj)
                            ' Color features are named sParentColor-node, for example
                            ' sParent-color-ison. They get the status topic rather than the Source
                            ' as the source argument.
                            nhref = hsCommon.UseNextVirtualDevice(sParentColor & "-" & sNode, sTopicLight, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256 Or 8192)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            ' ISON gets only off and on here, with no overpower label, because
                            ' overpower is a separate feature for this type.
                            AddGraphic(nhref, ISON, {"off", "on"})
                            ' Color features are seeded from this message only while the
                            ' device reports color mode. sLightMode is switched to white
                            ' before the channel loop, so each mode seeds only its own
                            ' features.
                            If sMode = sLightMode Then
                                SetDeviceValueString(obj)
                            End If
                        End If

                    End With

                    obj = New MqttReport
                    sNode = "RGB"
                    With obj
                        .Init()
                        .Source = sTopicLight & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            ' RGB uses the same two-hex-digit packing as the bulb case, so red 16,
                            ' green 32 and blue 48 give 102030.
                            .Payload = Right("00" & Hex(GetPayloadListNumber("red")), 2) & Right("00" & Hex(GetPayloadListNumber("green")), 2) & Right("00" & Hex(GetPayloadListNumber("blue")), 2)
                            .PluginDevice = 1
                            .Topic = sTopicSet
                            .Template = ""
                            .StatusType = StatusTypes.ColorPicker
                            nhref = hsCommon.UseNextVirtualDevice(sParentColor & "-" & sNode, sTopicLight, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256 Or 8192)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, RGB, {})
                            If sMode = sLightMode Then
                                SetDeviceValueString(obj)
                            End If
                        End If
                    End With

                    obj = New MqttReport
                    sNode = "white"
                    With obj
                        .Init()
                        .Source = sTopicLight & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            ' As for bulbs, 0 to 255 becomes percent: 255 gives 100 and 128
                            ' gives 50.
                            Dim Value As Integer = CInt(GetPayloadListNumber(sNode) * 100 / 255)
                            .Accept = True
                            .Payload = Value.ToString
                            .PluginDevice = 1
                            .Topic = sTopicSet
                            .Template = "$$VALUE:"
                            .StatusType = StatusTypes.Slider
                            nhref = hsCommon.UseNextVirtualDevice(sParentColor & "-" & sNode, sTopicLight, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256 Or 8192)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, BRIGHTNESS, {})
                            Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                            hs.ClearStatusGraphicsByRef(nhref)
                            For Each sg As StatusGraphic In sgL
                                sg.TargetRange.DecimalPlaces = 0
                                sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                sg.HasAdditionalData = True
                                hs.AddStatusGraphicToFeature(nhref, sg)
                            Next
                            hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({"%"}))
                            If sMode = sLightMode Then
                                SetDeviceValueString(obj)
                            End If
                        End If
                    End With

                    ' gain is stored as the raw whole number and sent to the color set topic. Like
                    ' the other color fields, it is seeded only while sMode is color.
                    obj = New MqttReport
                    sNode = "gain"
                    With obj
                        .Init()
                        .Source = sTopicLight & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            Dim Value As Integer = GetPayloadListNumber(sNode)
                            .Accept = True
                            .Payload = Value.ToString
                            .PluginDevice = 1
                            .Topic = sTopicSet
                            .Template = "$$VALUE:"
                            .StatusType = StatusTypes.Slider
                            nhref = hsCommon.UseNextVirtualDevice(sParentColor & "-" & sNode, sTopicLight, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256 Or 8192)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, BRIGHTNESS, {})
                            Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                            hs.ClearStatusGraphicsByRef(nhref)
                            For Each sg As StatusGraphic In sgL
                                sg.TargetRange.DecimalPlaces = 0
                                sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                sg.HasAdditionalData = True
                                hs.AddStatusGraphicToFeature(nhref, sg)
                            Next
                            hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({"%"}))
                            If sMode = sLightMode Then
                                SetDeviceValueString(obj)
                            End If
                        End If

                    End With

                    ' The seven effect names are added in the same order as for bulbs, so the
                    ' refresh lookup by HSValue maps the same numbers to the same names.
                    obj = New MqttReport
                    sNode = "effect"
                    With obj
                        .Init()
                        .Source = sTopicLight & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            Dim Value As Integer = GetPayloadListNumber(sNode)
                            .Accept = True
                            .Payload = Value.ToString
                            .PluginDevice = 1
                            .Topic = sTopicSet
                            .AddVGPNew("Off", "", "")
                            .AddVGPNew("Meteor Shower", "", "")
                            .AddVGPNew("Gradual Change", "", "")
                            .AddVGPNew("Breath", "", "")
                            .AddVGPNew("Flash", "", "")
                            .AddVGPNew("On/Off Gradual", "", "")
                            .AddVGPNew("Red/Green Change", "", "")
                            .Template = "$$VALUE:"
                            .StatusType = StatusTypes.List
                            nhref = hsCommon.UseNextVirtualDevice(sParentColor & "-" & sNode, sTopicLight, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, EFFECT, {"Off", "Meteor Shower", "Gradual Change", "Breath", "Flash", "On/Off Gradual", "Red/Green Change"})
                            If sMode = sLightMode Then
                                SetDeviceValueString(obj)
                            End If
                        End If
                    End With

                    obj = New MqttReport
                    sNode = "power"
                    With obj
                        .Init()
                        .Source = sTopicLight & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            ' power is read as a number and turned into text. The rewrite below
                            ' shows it with 2 decimals and Watt.
                            .Payload = GetPayloadListNumber(sNode).ToString
                            .PluginDevice = 1
                            .Topic = ""
                            .Template = ""
                            .StatusType = StatusTypes.Number
                            nhref = hsCommon.UseNextVirtualDevice(sParentColor & "-" & sNode, sTopicLight, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, ENERGYICON, {})
                            Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))

                            hs.ClearStatusGraphicsByRef(nhref)
                            For Each sg As StatusGraphic In sgL
                                sg.TargetRange.DecimalPlaces = 2
                                sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                sg.HasAdditionalData = True

                                hs.AddStatusGraphicToFeature(nhref, sg)
                            Next

                            hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({" Watt"}))
                            If sMode = sLightMode Then
                                SetDeviceValueString(obj)
                            End If
                        End If
                    End With

                    obj = New MqttReport
                    sNode = "overpower"
                    With obj
                        .Init()
                        .Source = sTopicLight & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            ' overpower is a separate List feature with false and true keys and
                            ' the HOT graphic set. Like the other color fields, it is seeded only
                            ' in color mode.
                            .Payload = GetPayloadList(sNode).ToString
                            .PluginDevice = 1
                            .StatusType = StatusTypes.List
                            .AddVGPNew("false", "", "")
                            .AddVGPNew("true", "", "")

                            nhref = hsCommon.UseNextVirtualDevice(sParentColor & "-" & sNode, sTopicLight, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, HOT, {"false", "true"})
                            If sMode = sLightMode Then
                                SetDeviceValueString(obj)
                            End If
                        End If
                    End With

                    ' From here on, the white-channel features are seeded only when sMode is
                    ' "white".
                    sLightMode = "white"

                    ' Each of the four white channels gets an ison and a brightness feature, eight
                    ' in all, each keyed on the channel's own status topic.
                    For i = 0 To 3

                        obj = New MqttReport

                        sNode = "ison"
                        ' For example, channel 2 reads parent/white/2/status, sends on/off to
                        ' parent/white/2/command, and sends brightness to parent/white/2/set.
                        Dim sTopicLight1 As String = sTopicColor.Replace("#", i.ToString)
                        With obj
                            .Init()
                            .Source = sTopicLight1 & ":" & sNode
                            If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                                .Accept = True
                                .Payload = GetPayloadList(sNode)
                                .PluginDevice = 1
                                ' Each channel registers its own command topic, for example
                                ' parent/white/1/command, as soon as Topic is set.
                                .Topic = sTopicLight1.Replace("status", "command")
                                AddToMQTTSendTopicList(.Topic)
                                .Template = "$$LABEL:"
                                .StatusType = StatusTypes.Button
                                OffOnVGP(obj)
                                ' Names include the channel, for example sParent-white-3-ison. The
                                ' source argument is the pattern topic that still holds #, not the
                                ' channel's own topic.
                                nhref = hsCommon.UseNextVirtualDevice(sParentWhite & "-" & i.ToString & "-" & sNode, sTopicColor, sNode, nParent, False)
                                .Ref = nhref
                                MQTTReceiveDictionaryAdd(.Source, obj)
                                AddToMQTTRefDictionary(nhref, .Source)
                                .Misc = CInt(DEFAULTMISC Or 256 Or 8192)
                                Database.SaveReceive(obj)
                                hsCommon.UpdateDeviceProperties(obj, False)
                                AddGraphic(nhref, ISON, {"off", "on"})
                                If sMode = sLightMode Then SetDeviceValueString(obj)
                            End If

                        End With

                        obj = New MqttReport
                        sNode = "brightness"
                        With obj
                            .Init()
                            .Source = sTopicLight1 & ":" & sNode
                            If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                                Dim Value As Integer = GetPayloadListNumber(sNode)
                                .Accept = True
                                .Payload = Value.ToString
                                .PluginDevice = 1
                                ' Channel brightness sends to the channel's set topic, for example
                                ' parent/white/0/set. It is stored as the raw whole number, not
                                ' scaled.
                                .Topic = sTopicLight1.Replace("status", "set")
                                .Template = "$$VALUE:"
                                .StatusType = StatusTypes.Slider
                                nhref = hsCommon.UseNextVirtualDevice(sParentWhite & "-" & i.ToString & "-" & sNode, sTopicColor, sNode, nParent, False)
                                .Ref = nhref
                                MQTTReceiveDictionaryAdd(.Source, obj)
                                AddToMQTTRefDictionary(nhref, .Source)
                                .Misc = CInt(DEFAULTMISC Or 256 Or 8192)
                                Database.SaveReceive(obj)
                                hsCommon.UpdateDeviceProperties(obj, False)
                                AddGraphic(nhref, BRIGHTNESS, {})
                                Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                                hs.ClearStatusGraphicsByRef(nhref)
                                For Each sg As StatusGraphic In sgL
                                    sg.TargetRange.DecimalPlaces = 0
                                    sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                    sg.HasAdditionalData = True
                                    hs.AddStatusGraphicToFeature(nhref, sg)
                                Next
                                hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({"%"}))
                                If sMode = sLightMode Then SetDeviceValueString(obj)
                            End If

                        End With
                    Next

                    obj = New MqttReport
                    sNode = "ramprate"
                    With obj
                        .Init()
                        .Source = sTopicLight & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            .Payload = ""
                            .PluginDevice = 1
                            .Topic = sTopicSet.Replace("/set", "/na")
                            .Template = ""
                            .StatusType = StatusTypes.Number
                            ' ramprate is keyed on the color status topic, but it is named
                            ' sParent-ramprate and given sTopic, the message topic, as its source
                            ' argument. It is seeded whatever the mode.
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, sTopic, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, RATE, {})
                            Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                            hs.ClearStatusGraphicsByRef(nhref)
                            For Each sg As StatusGraphic In sgL
                                sg.TargetRange.DecimalPlaces = 0
                                sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                sg.HasAdditionalData = True
                                hs.AddStatusGraphicToFeature(nhref, sg)
                            Next
                            hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({" sec"}))
                            SetDeviceValueString(obj)
                        End If

                    End With

                    ' The three features below use fixed topics of the first input: the event
                    ' letters, the event count and longpush. Their Sources carry no status
                    ' segment.
                    Dim sTopicInputEvent As String = sParent & "/input_event/0:event"
                    Dim iType_InputEvent As Integer = 23
                    Dim sPairs() As String = {"none", "S", "L", "SS", "SSS", "SL", "LS"}

                    obj = New MqttReport

                    sNode = "Event"

                    With obj
                        .Init()
                        .Source = sTopicInputEvent
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            ' The event feature starts at none, the first of the seven letter
                            ' codes. Each code is added as a VGP key in the same order as sPairs,
                            ' which also goes to AddGraphic.
                            .Payload = "none"
                            .PluginDevice = 1
                            .Topic = ""
                            .Template = ""
                            .StatusType = StatusTypes.Button
                            For i = 0 To sPairs.Length - 1
                                .AddVGPNew(sPairs(i), "", "")
                            Next
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, .Source, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, iType_InputEvent, sPairs)
                            ' bSet is not assigned anywhere in this case, so it still holds its
                            ' starting False here. The event, event-count and longpush features
                            ' are therefore created with their fixed starting Payloads only.
                            If bSet Then SetDeviceValueString(obj)
                        End If

                    End With

                    sTopicInputEvent = sParent & "/input_event/0:event_cnt"
                    iType_InputEvent = 24
                    obj = New MqttReport
                    With obj
                        .Init()
                        .Source = sTopicInputEvent
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            .Payload = "0"
                            .PluginDevice = 1
                            .Topic = ""
                            .StatusType = StatusTypes.Number
                            ' The count is named sParent-Event Count. sNode still holds Event from
                            ' the block above and is passed as the type label.
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-Event Count", .Source, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, iType_InputEvent, {})
                            If bSet Then SetDeviceValueString(obj)
                        End If

                    End With

                    sTopicInputEvent = sParent & "/longpush/0"
                    iType_InputEvent = 26
                    obj = New MqttReport
                    With obj
                        .Init()
                        .Source = sTopicInputEvent
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            .Payload = "0"
                            .PluginDevice = 1
                            .Topic = ""
                            .StatusType = StatusTypes.Button
                            .AddVGPNew("0", "Short", "")
                            .AddVGPNew("1", "Long", "")
                            Dim sPairs1() As String = {"Short", "Long"}
                            ' longpush is named sParent-longpush and maps 0 and 1 to Short and
                            ' Long through its VGP entries. sPairs1 passes the same two labels to
                            ' AddGraphic.
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-longpush", .Source, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, iType_InputEvent, sPairs1)
                            If bSet Then SetDeviceValueString(obj)
                        End If

                    End With

                    obj = New MqttReport
                    sNode = "input"
                    With obj
                        .Init()
                        ' input is keyed as parent/color/0/status:input, so it belongs to the
                        ' color status message like the other color fields. It starts at 0 and is
                        ' seeded regardless of mode.
                        .Source = sTopicLight & ":" & sNode
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            .Payload = "0"
                            .PluginDevice = 1
                            .Topic = ""
                            .Template = ""
                            .StatusType = StatusTypes.Button
                            .AddVGPNew("0", "off", "")
                            .AddVGPNew("1", "on", "")
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, sTopic, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, SWITCH, {"off", "on"})
                            SetDeviceValueString(obj)

                            ' PollDictionary holds one timer per feature ref, so a repeated
                            ' pass over an existing ref does not start a second timer. The
                            ' poll topic is sShellies/announce/<sSubtopic>:ip.
                            If Not PollDictionary.ContainsKey(nhref) Then
                                Dim sTopicPoll As String = sShellies & "/" & "announce" & "/" & sSubtopic & ":ip"
                                ' The poll timer gets the input's Source and the announce-based
                                ' poll topic. Start(1) runs before the timer is stored in
                                ' PollDictionary under the feature ref.
                                Dim obj1 As New PollTimer(.Source, sTopicPoll)
                                obj1.Start(1)
                                PollDictionary.Add(nhref, obj1)
                            End If
                        End If

                    End With

                Case "shellydimmer", "shellydimmer2", "ShellyVintage"
                    ' All eight light fields are keyed under parent/light/0/status. The command
                    ' and set topics below derive from this root rather than from the status
                    ' topic.
                    Dim sTopicLight As String = sParent & "/light/0"
                    ' These names run opposite to their contents: sTopicSet holds
                    ' parent/light/0/command and sTopicCommand holds parent/light/0/set.
                    ' Below, ison, has_timer and timer_duration send to /command, and
                    ' brightness sends to /set.
                    Dim sTopicSet As String = sTopicLight & "/command"
                    Dim sTopicCommand As String = sTopicLight & "/set"

                    If ParentDictionary.TryGetValue(sParent, nParent) = False Then
                        nParent = hsCommon.NewParent(sParent)
                    End If
                    ' Both topics are registered before the loop on every pass through this case.
                    AddToMQTTSendTopicList(sTopicSet)
                    AddToMQTTSendTopicList(sTopicCommand)
                    ' sEndNodes, sHSTypes, iDecimals and iTypes are parallel and indexed by i.
                    ' A value of -1 in iDecimals skips the decimals and suffix rewrite.
                    Dim sEndNodes() As String = {"ison", "brightness", "ramprate", "mode", "has_timer", "timer_started", "timer_duration", "timer_remaining"}
                    Dim sHSTypes() As String = {"", " %", " sec", "", "", "", " sec", " sec"}
                    Dim iDecimals() As Integer = {-1, 0, 0, -1, -1, -1, 0, 0}
                    ' iTypes gives the AddGraphic type for each light field, in sEndNodes order.
                    Dim iTypes() As Integer = {32, 7, 18, 9, 19, 19, 19, 19}

                    'pick up first transition and write payloadlist
                    bSet = sTopic = sTopicLight & "/status"

                    ' bSet is true only for a message on parent/light/0/status. Only then are
                    ' payloads copied in and values set for the light features.
                    For i = 0 To sEndNodes.Length - 1
                        sNode = sEndNodes(i)
                        Dim obj As New MqttReport

                        With obj
                            .Init()
                            ' Source is parent/light/0/status:field. That matches the sTopic & ":"
                            ' & item key the dimmer refresh builds when the status message
                            ' arrives.
                            .Source = sTopicLight & "/status:" & sNode
                            If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                                ' Misc defaults to DEFAULTMISC Or 256 and is raised with 8192 only
                                ' for ison and brightness. It is set before SaveReceive below.
                                .Misc = CInt(DEFAULTMISC Or 256)
                                Dim sPairs() As String = {}
                                If i = 0 Then
                                    .Misc = CInt(DEFAULTMISC Or 256 Or 8192)
                                    .StatusType = StatusTypes.Button
                                    ' OffOnVGP01 sets up the on and off entries for ison. The
                                    ' value it later receives is the on or off text made below
                                    ' from the status field.
                                    OffOnVGP01(obj)
                                    .Template = "$$LABEL:"
                                    sPairs = {"off", "on"}
                                    .Topic = sTopicSet

                                ElseIf i = 1 Then
                                    .Misc = CInt(DEFAULTMISC Or 256 Or 8192)
                                    .StatusType = StatusTypes.Slider
                                    ' brightness is a slider with no VGP entries and no template
                                    ' set here. It sends to the variable named sTopicCommand,
                                    ' which holds parent/light/0/set.
                                    .Topic = sTopicCommand
                                ElseIf i = 2 Then
                                    .StatusType = StatusTypes.Number
                                    ' ramprate gets parent/light/0/na as its Topic, a topic this
                                    ' case does not register as a send topic.
                                    .Topic = sTopicLight & "/na"
                                ElseIf i = 3 Then
                                    .StatusType = StatusTypes.Button
                                    .AddVGPNew("color", "", "")
                                    .AddVGPNew("white", "", "")
                                    sPairs = {"color", "white"}
                                    .Topic = ""
                                ElseIf i = 4 Then
                                    ' The label or value is wrapped in JSON. has_timer sends
                                    ' {"has_timer":true}, and a timer_duration of 30 sends
                                    ' {"timer_duration":30}.
                                    .Template = "{""has_timer"":$$LABEL:}"
                                    .Topic = sTopicSet
                                    .StatusType = StatusTypes.Button
                                    .AddVGPNew("false", "", "")
                                    .AddVGPNew("true", "", "")
                                    sPairs = {"false", "true"}

                                ElseIf i = 6 Then
                                    .Template = "{""timer_duration"":$$VALUE:}"
                                    .Topic = sTopicSet
                                    .StatusType = StatusTypes.Number
                                Else
                                    ' timer_started and timer_remaining, indexes 5 and 7, land
                                    ' here as read-only numbers with no Topic.
                                    .StatusType = StatusTypes.Number
                                    .Topic = ""
                                End If
                                If bSet Then
                                    ' Each field is read from the parsed status by its own name,
                                    ' so one status message fills every light field at once. When
                                    ' bSet is False, no Payload is assigned and no value is
                                    ' pushed.
                                    sValue = GetPayloadList(sNode)
                                    If sNode = sEndNodes(0) Then

                                        ' Only the exact text "true" becomes on. Anything
                                        ' else, including a missing field, becomes off.
                                        If sValue = "true" Then
                                            sValue = "on"
                                        Else
                                            sValue = "off"
                                        End If
                                    End If
                                    .Payload = sValue
                                End If
                                .PluginDevice = 1
                                .Accept = True
                                ' Devices are named sParent-field, for example
                                ' sParent-timer_duration, and get the message topic sTopic as the
                                ' source argument.
                                nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, sTopic, sNode, nParent, False)
                                .Ref = nhref
                                AddToMQTTRefDictionary(nhref, .Source)
                                MQTTReceiveDictionaryAdd(.Source, obj)
                                Database.SaveReceive(obj)
                                hsCommon.UpdateDeviceProperties(obj, False)
                                AddGraphic(nhref, iTypes(i), sPairs)
                                ' Only brightness, ramprate, timer_duration and timer_remaining
                                ' have decimals of 0 or more. Only they are rewritten, with 0
                                ' decimals and their % or sec suffixes.
                                If iDecimals(i) >= 0 Then
                                    Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                                    hs.ClearStatusGraphicsByRef(nhref)
                                    For Each sg As StatusGraphic In sgL
                                        sg.TargetRange.DecimalPlaces = iDecimals(i)
                                        sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                        sg.HasAdditionalData = True
                                        hs.AddStatusGraphicToFeature(nhref, sg)
                                    Next
                                    hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({sHSTypes(i)}))
                                End If
                                If bSet Then SetDeviceValueString(obj)
                            End If
                        End With
                    Next
                    'now skip for some parts the next bits

                    If sType <> "ShellyVintage" Then

                        ' Sensors, Uoms, Decimals and iSensorTypes are parallel and indexed by
                        ' i. A Decimals value of -1 leaves the AddGraphic graphics unchanged.
                        Dim Sensors() As String = {"light/0/power", "light/0/energy", "temperature", "temperature_f", "overtemperature", "overload", "loaderror", "input/0", "longpush/0", "input_event/0:event", "input_event/0:event_cnt", "input_event/1:event", "input_event/1:event_cnt"}
                        Dim Uoms() As String = {" Watt", " Watt-min", " " & Chr(176) & "C", " " & Chr(176) & "F", "", "", "", "", "", "", "", "", ""}
                        Dim Decimals() As Integer = {0, 0, 2, 2, 0, 0, 0, 0, 0, -1, 0, -1, 0}
                        Dim iSensorTypes() As Integer = {6, 6, 1, 1, 2, 2, 2, 0, 26, 23, 24, 23, 24}

                        ' ShellyVintage never reaches this loop. The other two dimmer types get
                        ' all thirteen sensors, each keyed on sParent plus the path, for example
                        ' parent/light/0/power.
                        For i = 0 To Sensors.Length - 1
                            ' Device names drop "light/0/" and every "/0". So light/0/power
                            ' becomes parent-power and input_event/0:event becomes
                            ' parent-input_event:event, while input_event/1:event keeps its
                            ' index.
                            sNode = Sensors(i)
                            Dim sPairs() As String = {}
                            Dim obj As New MqttReport

                            With obj
                                .Init()
                                .Source = sParent & "/" & sNode
                                If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                                    ' bSet is recomputed for each sensor, so only the sensor
                                    ' whose Source equals this message's topic is seeded from
                                    ' sValue.
                                    bSet = sTopic = .Source 'flag to setdevicevaluestring
                                    If bSet Then
                                        ' The value is read through GetPayloadList using the
                                        ' sensor path as the key rather than copied from sValue.
                                        ' It also overwrites sValue for the rest of the call.
                                        sValue = GetPayloadList(sNode)
                                        .Payload = sValue

                                    End If
                                    'dress power uoms
                                    .PluginDevice = 1 'overload
                                    ' The branches follow positions in Sensors. Indexes 0 to 3,
                                    ' 10 and 12 are numeric, 9 and 11 are event letters, 8 is
                                    ' longpush, 7 is input, and 4 to 6 map 0 and 1 to false
                                    ' and true. Inserting a sensor shifts every range, and the
                                    ' Uoms, Decimals and iSensorTypes entries must move with
                                    ' it.
                                    If i = 10 Or i = 12 Or i < 4 Then
                                        .StatusType = StatusTypes.Number
                                        sPairs = {}

                                    ElseIf i = 9 OrElse i = 11 Then
                                        'input event
                                        .StatusType = StatusTypes.Button
                                        sPairs = {"none", "S", "L", "SS", "SSS", "SL", "LS"}
                                        For j = 0 To sPairs.Length - 1
                                            .AddVGPNew(sPairs(j), "", "")
                                        Next
                                    ElseIf i = 8 Then
                                        .StatusType = StatusTypes.Button
                                        .AddVGPNew("0", "Short", "")
                                        .AddVGPNew("1", "Long", "")
                                        sPairs = {"Short", "Long"}
                                    ElseIf i = 7 Then
                                        .StatusType = StatusTypes.Button
                                        .AddVGPNew("0", "off", "")
                                        .AddVGPNew("1", "on", "")
                                        sPairs = {"off", "on"}
                                    Else
                                        .AddVGPNew("0", "false", "")
                                        .AddVGPNew("1", "true", "")
                                        sPairs = {"false", "true"}
                                        .StatusType = StatusTypes.List
                                    End If
                                    'strip all the prefixes for power commands

                                    nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode.Replace("light/0/", "").Replace("/0", ""), sTopic, sNode, nParent, False)
                                    .Ref = nhref
                                    .Accept = True
                                    AddToMQTTRefDictionary(nhref, .Source)
                                    MQTTReceiveDictionaryAdd(.Source, obj)
                                    .Misc = CInt(DEFAULTMISC Or 256)
                                    Database.SaveReceive(obj)
                                    hsCommon.UpdateDeviceProperties(obj, False)
                                    AddGraphic(nhref, iSensorTypes(i), sPairs)
                                    ' Only the two event-letter sensors, 9 and 11, have -1 and
                                    ' keep the labels from AddGraphic. The rest are rewritten, the
                                    ' binary ones with 0 decimals and an empty suffix.
                                    If Not Decimals(i) = -1 Then
                                        Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                                        hs.ClearStatusGraphicsByRef(nhref)
                                        For Each sg As StatusGraphic In sgL
                                            sg.TargetRange.DecimalPlaces = Decimals(i)
                                            sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                            sg.HasAdditionalData = True
                                            hs.AddStatusGraphicToFeature(nhref, sg)
                                        Next
                                        hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({Uoms(i)}))
                                    End If

                                    If bSet Then
                                        SetDeviceValueString(obj)
                                    End If
                                End If

                            End With
                        Next
                    End If

                Case "shellyplussmoke"

                    If ParentDictionary.TryGetValue(sParent, nParent) = False Then nParent = hsCommon.NewParent(sParent)
                    ' sHeader ends in a colon, so Sources read sParent:smoke.0:alarm. A node is
                    ' seeded only when the message topic equals that whole string.
                    Dim sHeader As String = sParent & ":" 'generic node type
                    ' Sources are parent, a colon, and the node, for example
                    ' parent:smoke.0:alarm. iTypes, sHSTypes and decimals are parallel to
                    ' sEndNodes.
                    Dim sEndNodes() As String = {"smoke.0:alarm", "smoke.0:mute", "devicepower.0:battery:percent", "wifi:rssi"}
                    Dim iTypes() As String = {35, 38, 8, 36}
                    Dim sHSTypes() As String = {"", "", " %", " db"}
                    Dim decimals() As Integer = {-1, -1, 0, 0}
                    ' All four nodes are built in one pass, and each is seeded only when sTopic
                    ' equals its Source.
                    For i = 0 To sEndNodes.Length - 1
                        sNode = sEndNodes(i)
                        Dim obj As New MqttReport

                        With obj
                            .Init()
                            .Source = sHeader & sNode
                            If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                                .Accept = True
                                ' The first = assigns and the second compares, so bSet is True
                                ' only when this message's topic equals the Source just built. The
                                ' same form recurs in most cases below.
                                bSet = sTopic = .Source 'flag to setdevicevaluestring
                                If bSet Then .Payload = sValue
                                .PluginDevice = 1
                                Dim sPairs() As String
                                ' Alarm and mute map false and true to their own labels and
                                ' cap VgpMax at 2. Battery and rssi are numeric.
                                If i = 0 Then
                                    .StatusType = StatusTypes.Button
                                    .AddVGPNew("false", "", "")
                                    ' Only true carries a status and control text, Smoke. false
                                    ' has empty texts, while AddGraphic labels it Clear.
                                    .AddVGPNew("true", "Smoke", "Smoke")
                                    .VgpMax = 2
                                    sPairs = {"Clear", "Smoke"}
                                ElseIf i = 1 Then
                                    .StatusType = StatusTypes.Button
                                    .AddVGPNew("false", "Sound-Enabled", "Sound-Enabled")
                                    .AddVGPNew("true", "Mute", "Mute")
                                    .VgpMax = 2
                                    sPairs = {"Sound-Enabled", "Mute"}
                                Else

                                    .StatusType = StatusTypes.Number
                                    sPairs = {}
                                End If
                                nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, .Source, sNode, nParent, False)
                                .Ref = nhref
                                MQTTReceiveDictionaryAdd(.Source, obj)
                                AddToMQTTRefDictionary(nhref, .Source)
                                .Misc = CInt(DEFAULTMISC Or 256)
                                Database.SaveReceive(obj)
                                hsCommon.UpdateDeviceProperties(obj, False)
                                AddGraphic(nhref, iTypes(i), sPairs)
                                ' Alarm and mute have -1 and keep their labels. Battery and rssi
                                ' are rewritten with 0 decimals and the % or db suffix.
                                If decimals(i) >= 0 Then
                                    Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                                    hs.ClearStatusGraphicsByRef(nhref)
                                    For Each sg As StatusGraphic In sgL
                                        sg.TargetRange.DecimalPlaces = decimals(i)
                                        sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                        sg.HasAdditionalData = True
                                        hs.AddStatusGraphicToFeature(nhref, sg)
                                    Next
                                    hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({sHSTypes(i)}))
                                End If
                                If bSet Then SetDeviceValueString(obj)
                            End If
                        End With
                    Next

                Case "shellysmoke"

                    If ParentDictionary.TryGetValue(sParent, nParent) = False Then nParent = hsCommon.NewParent(sParent)
                    ' Sources are parent/sensor/temperature, parent/sensor/smoke and
                    ' parent/sensor/battery. Each is seeded only by a message on exactly that
                    ' topic.
                    Dim sHeader As String = sParent & "/sensor/"
                    ' Sources are parent/sensor/node. Only smoke is binary; temperature gets 2
                    ' decimals and battery 0, while smoke keeps the AddGraphic graphics.
                    Dim sEndNodes() As String = {"temperature", "smoke", "battery"}
                    Dim iTypes() As String = {1, 13, 8}
                    Dim sPairs() As String
                    Dim sHSTypes() As String = {"", " %", " %"}
                    Dim decimals() As Integer = {2, -1, 0}
                    For i = 0 To sEndNodes.Length - 1
                        sNode = sEndNodes(i)
                        Dim obj As New MqttReport

                        With obj
                            .Init()
                            .Source = sHeader & sNode
                            If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                                .Accept = True
                                bSet = sTopic = .Source 'flag to setdevicevaluestring
                                If bSet Then .Payload = sValue
                                .PluginDevice = 1
                                ' Only smoke, at index 1, is a false/true List. The other two are
                                ' numbers with empty label lists.
                                If i = 1 Then
                                    .StatusType = StatusTypes.List
                                    .AddVGPNew("false", "", "")
                                    .AddVGPNew("true", "", "")
                                    sPairs = {"false", "true"}
                                Else
                                    .StatusType = StatusTypes.Number
                                    sPairs = {}
                                End If
                                nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, .Source, sNode, nParent, False)
                                .Ref = nhref
                                MQTTReceiveDictionaryAdd(.Source, obj)
                                AddToMQTTRefDictionary(nhref, .Source)
                                .Misc = CInt(DEFAULTMISC Or 256)
                                Database.SaveReceive(obj)
                                hsCommon.UpdateDeviceProperties(obj, False)
                                AddGraphic(nhref, iTypes(i), sPairs)
                                If decimals(i) >= 0 Then
                                    Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                                    hs.ClearStatusGraphicsByRef(nhref)
                                    For Each sg As StatusGraphic In sgL
                                        sg.TargetRange.DecimalPlaces = decimals(i)
                                        sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                        sg.HasAdditionalData = True
                                        hs.AddStatusGraphicToFeature(nhref, sg)
                                    Next
                                    hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({sHSTypes(i)}))

                                End If
                                If bSet Then SetDeviceValueString(obj)
                            End If
                        End With
                    Next

                Case "shellyem" '/emeter/0
                    If ParentDictionary.TryGetValue(sParent, nParent) = False Then nParent = hsCommon.NewParent(sParent)
                    ' This case builds 7 readings on each of 2 channels, 14 features, then one
                    ' relay, all under the same parent ref.
                    Dim sHeader As String = sParent & "/emeter/"
                    Dim sEndNodes() As String = {"power", "energy", "total", "voltage", "reactive_power", "returned_energy", "total_returned"}
                    Dim iTypes() As Integer = {6, 6, 6, 6, 6, 6, 6, 6}
                    Dim sHSTypes() As String = {" Watt", " Watt-min", " Watt-hr", " V", " Watt", " Watt-min", " Watt-hr"}
                    Dim decimals() As Integer = {2, 2, 2, 2, 2, 2, 2}

                    ' Both channels get every node, for example
                    ' parent/emeter/1/total_returned, named parent-1-total_returned.
                    For j = 0 To 1
                        For i = 0 To sEndNodes.Length - 1
                            sNode = sEndNodes(i)
                            Dim obj As New MqttReport

                            With obj
                                .Init()
                                .Source = sHeader & j.ToString & "/" & sNode
                                If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                                    .Accept = True
                                    bSet = sTopic = .Source 'flag to setdevicevaluestring
                                    If bSet Then .Payload = sValue
                                    .PluginDevice = 1
                                    .StatusType = StatusTypes.Number
                                    ' Names include the channel, for example sParent-0-power.
                                    ' Every reading gets 2 decimals and its unit, such as Watt-hr
                                    ' for total.
                                    nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & j.ToString & "-" & sNode, .Source, sNode, nParent, False)
                                    .Ref = nhref
                                    MQTTReceiveDictionaryAdd(.Source, obj)
                                    AddToMQTTRefDictionary(nhref, .Source)
                                    .Misc = CInt(DEFAULTMISC Or 256)
                                    Database.SaveReceive(obj)
                                    hsCommon.UpdateDeviceProperties(obj, False)
                                    AddGraphic(nhref, iTypes(i), {})
                                    Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))

                                    hs.ClearStatusGraphicsByRef(nhref)
                                    For Each sg As StatusGraphic In sgL
                                        sg.TargetRange.DecimalPlaces = decimals(i)
                                        sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                        sg.HasAdditionalData = True
                                        hs.AddStatusGraphicToFeature(nhref, sg)
                                    Next
                                    hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({sHSTypes(i)}))
                                    If bSet Then SetDeviceValueString(obj)
                                End If
                            End With
                        Next
                    Next
                    ' The relay is built outside the channel loops, so it exists once, on channel
                    ' 0, with Source parent/relay/0.
                    sNode = "relay"

                    Dim objRelay As New MqttReport

                    With objRelay
                        .Init()
                        .Source = sParent & "/" & sNode & "/" & "0"
                        ' The relay command topic is registered on every pass, before the
                        ' existence check. The feature itself is created only once.
                        Dim sTopicTemp = .Source & "/command"
                        AddToMQTTSendTopicList(sTopicTemp)
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            bSet = sTopic = .Source 'flag to setdevicevaluestring
                            If bSet Then .Payload = sValue
                            .PluginDevice = 1
                            .Topic = sTopicTemp
                            .Template = "$$LABEL:"
                            .StatusType = StatusTypes.Button
                            .AddVGPNew("off", "", "")
                            .AddVGPNew("on", "", "")
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, .Source, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, objRelay)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)
                            Database.SaveReceive(objRelay)
                            hsCommon.UpdateDeviceProperties(objRelay, False)
                            ' The relay gets no AddGraphic call and no graphics rewrite. It is
                            ' seeded only when the message is on parent/relay/0.
                            If bSet Then SetDeviceValueString(objRelay)
                        End If
                    End With
                Case "shellyem3"
                    If ParentDictionary.TryGetValue(sParent, nParent) = False Then nParent = hsCommon.NewParent(sParent)
                    ' Same pattern as shellyem, but with 8 readings on 3 channels, 24 features,
                    ' plus one relay. current shows an A suffix and pf a single space.
                    Dim sHeader As String = sParent & "/emeter/"
                    Dim sEndNodes() As String = {"power", "energy", "voltage", "current", "pf", "total", "total_returned", "returned_energy"}
                    Dim iTypes() As Integer = {6, 6, 6, 6, 6, 6, 6, 6}
                    Dim sHSTypes() As String = {" Watt", " Watt-min", " V", " A", " ", " Wh", " Wh", " Wh"}
                    Dim decimals() As Integer = {2, 2, 2, 2, 2, 2, 2, 2}

                    ' Same layout as shellyem, with three channels of eight nodes each under
                    ' parent/emeter/N.
                    For j = 0 To 2
                        For i = 0 To sEndNodes.Length - 1
                            sNode = sEndNodes(i)
                            Dim obj As New MqttReport

                            With obj
                                .Init()
                                .Source = sHeader & j.ToString & "/" & sNode
                                If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                                    .Accept = True
                                    bSet = sTopic = .Source 'flag to setdevicevaluestring
                                    If bSet Then .Payload = sValue
                                    .PluginDevice = 1
                                    .StatusType = StatusTypes.Number
                                    nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & j.ToString & "-" & sNode, .Source, sNode, nParent, False)
                                    .Ref = nhref
                                    MQTTReceiveDictionaryAdd(.Source, obj)
                                    AddToMQTTRefDictionary(nhref, .Source)
                                    .Misc = CInt(DEFAULTMISC Or 256)
                                    Database.SaveReceive(obj)
                                    hsCommon.UpdateDeviceProperties(obj, False)
                                    AddGraphic(nhref, iTypes(i), {})
                                    Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))

                                    hs.ClearStatusGraphicsByRef(nhref)
                                    For Each sg As StatusGraphic In sgL
                                        sg.TargetRange.DecimalPlaces = decimals(i)
                                        sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                        sg.HasAdditionalData = True
                                        hs.AddStatusGraphicToFeature(nhref, sg)
                                    Next
                                    hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({sHSTypes(i)}))
                                    If bSet Then SetDeviceValueString(obj)
                                End If
                            End With
                        Next
                    Next
                    ' As for shellyem, one relay on parent/relay/0 follows the meter loops, and
                    ' its command topic is registered on every pass.
                    sNode = "relay"

                    Dim objRelay As New MqttReport

                    With objRelay
                        .Init()
                        .Source = sParent & "/" & sNode & "/" & "0"
                        Dim sTopicTemp = .Source & "/command"
                        AddToMQTTSendTopicList(sTopicTemp)
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            bSet = sTopic = .Source 'flag to setdevicevaluestring
                            If bSet Then .Payload = sValue
                            .PluginDevice = 1
                            .Topic = sTopicTemp
                            .Template = "$$LABEL:"
                            .StatusType = StatusTypes.Button
                            .AddVGPNew("off", "", "")
                            .AddVGPNew("on", "", "")
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, .Source, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, objRelay)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)
                            Database.SaveReceive(objRelay)
                            hsCommon.UpdateDeviceProperties(objRelay, False)
                            If bSet Then SetDeviceValueString(objRelay)
                        End If
                    End With

                Case "shellygas" '/sensor/operation
                    If ParentDictionary.TryGetValue(sParent, nParent) = False Then nParent = hsCommon.NewParent(sParent)
                    ' Sources are parent/sensor/node. operation, gas and self_test are text states
                    ' with their own VGP keys, concentration is a number in ppm, and control sends
                    ' commands.
                    Dim sHeader As String = sParent & "/sensor/"
                    Dim sEndNodes() As String = {"operation", "gas", "self_test", "concentration", "control"}
                    Dim iTypes() As Integer = {21, 22, 21, 24, 25}
                    Dim sHSTypes() As String = {" ", " ", " ", " ppm", " "}
                    ' decimals holds only zeros, so operation, gas, self_test and
                    ' concentration all show whole numbers.
                    Dim decimals(4) As Integer
                    ' Each node is seeded only from a message on its own topic. Only the last node
                    ' sets a Topic and registers send topics.
                    For i = 0 To sEndNodes.Length - 1
                        sNode = sEndNodes(i)
                        Dim obj As New MqttReport

                        With obj
                            .Init()
                            .Source = sHeader & sNode
                            If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                                .Accept = True
                                bSet = sTopic = .Source 'flag to setdevicevaluestring
                                If bSet Then .Payload = sValue
                                .PluginDevice = 1
                                ' Only the last node, control, gets a Topic. It is also the
                                ' only one that registers the self-test, mute and unmute
                                ' topics.
                                If i = sEndNodes.Length - 1 Then
                                    ' control's Topic is the prefix parent/sensor/ itself, while
                                    ' the three registered send topics add start_self_test, mute
                                    ' and unmute to it.
                                    .Topic = sHeader
                                    Dim sTopicTemp As String = sHeader & "start_self_test"
                                    AddToMQTTSendTopicList(sTopicTemp)
                                    sTopicTemp = sHeader & "mute"
                                    AddToMQTTSendTopicList(sTopicTemp)
                                    sTopicTemp = sHeader & "unmute"
                                    AddToMQTTSendTopicList(sTopicTemp)
                                Else
                                    .Topic = ""
                                End If
                                Dim sPairs() As String
                                If i = 0 Then
                                    .StatusType = StatusTypes.Button
                                    ' Each state text is added as a VGP key in sPairs order, and
                                    ' the same list goes to AddGraphic. The gas and self_test
                                    ' branches follow the same pattern.
                                    sPairs = {"unknown", "warmup", "normal", "fault"}

                                    For k = 0 To sPairs.Length - 1
                                        .AddVGPNew(sPairs(k), "", "")
                                    Next
                                ElseIf i = 1 Then
                                    .StatusType = StatusTypes.Button

                                    sPairs = {"unknown", "none", "mild", "heavy", "test"}
                                    For k = 0 To sPairs.Length - 1
                                        .AddVGPNew(sPairs(k), "", "")
                                    Next
                                ElseIf i = 2 Then
                                    .StatusType = StatusTypes.Button
                                    sPairs = {"not_completed", "completed", "running", "pending"}
                                    For k = 0 To sPairs.Length - 1
                                        .AddVGPNew(sPairs(k), "", "")
                                    Next
                                ElseIf i = 3 Then
                                    sPairs = {}
                                    .StatusType = StatusTypes.Number
                                Else
                                    .StatusType = StatusTypes.Button
                                    ' control offers selftest, mute and unmute as both its VGP
                                    ' keys and its graphic labels.
                                    sPairs = {"selftest", "mute", "unmute"}
                                    For k = 0 To sPairs.Length - 1
                                        .AddVGPNew(sPairs(k), "", "")
                                    Next
                                End If
                                nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, .Source, sNode, nParent, False)
                                .Ref = nhref
                                MQTTReceiveDictionaryAdd(.Source, obj)
                                AddToMQTTRefDictionary(nhref, .Source)
                                .Misc = CInt(DEFAULTMISC Or 256)
                                Database.SaveReceive(obj)
                                hsCommon.UpdateDeviceProperties(obj, False)
                                AddGraphic(nhref, iTypes(i), sPairs)
                                ' Control, at index 4, keeps the graphics from AddGraphic
                                ' without the decimals and suffix rewrite.
                                If i < 4 Then
                                    Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                                    hs.ClearStatusGraphicsByRef(nhref)
                                    For Each sg As StatusGraphic In sgL
                                        sg.TargetRange.DecimalPlaces = decimals(i)
                                        sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                        sg.HasAdditionalData = True
                                        hs.AddStatusGraphicToFeature(nhref, sg)
                                    Next
                                    hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({sHSTypes(i)}))
                                End If
                                If bSet Then SetDeviceValueString(obj)
                            End If
                        End With
                    Next

                Case "shellyix3" ' Input 3X
                    If ParentDictionary.TryGetValue(sParent, nParent) = False Then nParent = hsCommon.NewParent(sParent)
                    ' State Sources are parent/input/0 to parent/input/2. The header is then
                    ' switched to input_event for the event and count loops.
                    Dim sHeader As String = sParent & "/input/"
                    ' Each of the three inputs gets a state, an event and an event-count
                    ' feature, named for example parent-2-State, parent-2-Event and
                    ' parent-2-Event Count.
                    Dim sEndNodes() As String = {"0", "1", "2"}
                    Dim iTypes() As Integer = {0, 0, 0}

                    ' Each input's state feature maps 0 and 1, and AddGraphic labels them off and
                    ' on.
                    For i = 0 To sEndNodes.Length - 1
                        sNode = sEndNodes(i)
                        Dim obj As New MqttReport

                        With obj
                            .Init()
                            .Source = sHeader & sNode
                            If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                                .Accept = True
                                bSet = sTopic = .Source 'flag to setdevicevaluestring
                                If bSet Then .Payload = sValue
                                .PluginDevice = 1
                                .Topic = ""
                                .StatusType = StatusTypes.Button
                                .AddVGPNew("0", "", "")
                                .AddVGPNew("1", "", "")
                                nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode & "-State", .Source, sNode, nParent, False)
                                .Ref = nhref
                                MQTTReceiveDictionaryAdd(.Source, obj)
                                AddToMQTTRefDictionary(nhref, .Source)

                                .Misc = CInt(DEFAULTMISC Or 256)
                                ' Here UpdateDeviceProperties runs before SaveReceive, the reverse
                                ' of most blocks in this method.
                                hsCommon.UpdateDeviceProperties(obj, False)
                                Database.SaveReceive(obj)
                                AddGraphic(nhref, iTypes(i), {"off", "on"})
                                If bSet Then SetDeviceValueString(obj)
                            End If
                        End With
                    Next

                    ' sHeader, sEndNodes and iTypes are reused. The next loops build Sources such
                    ' as parent/input_event/1:event and parent/input_event/1:event_cnt.
                    sHeader = sParent & "/input_event/"
                    sEndNodes = {"0", "1", "2"}
                    iTypes = {23, 23, 23}
                    Dim sPairs() As String = {"none", "S", "L", "SS", "SSS", "SL", "LS"}

                    ' Each event feature gets the seven letter codes as VGP keys and is seeded
                    ' only from a message on its own event Source.
                    For i = 0 To sEndNodes.Length - 1
                        sNode = sEndNodes(i)

                        Dim obj As New MqttReport

                        With obj
                            .Init()
                            .Source = sHeader & sNode & ":event"
                            If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                                .Accept = True
                                bSet = sTopic = .Source 'flag to setdevicevaluestring
                                If bSet Then .Payload = sValue
                                .PluginDevice = 1
                                .Topic = ""
                                .Template = ""
                                .StatusType = StatusTypes.Button

                                For j = 0 To sPairs.Length - 1
                                    .AddVGPNew(sPairs(j), "", "")
                                Next
                                nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode & "-Event", .Source, sNode, nParent, False)
                                .Ref = nhref
                                MQTTReceiveDictionaryAdd(.Source, obj)
                                AddToMQTTRefDictionary(nhref, .Source)

                                .Misc = CInt(DEFAULTMISC Or 256)
                                Database.SaveReceive(obj)
                                hsCommon.UpdateDeviceProperties(obj, False)
                                AddGraphic(nhref, iTypes(i), sPairs)
                                If bSet Then SetDeviceValueString(obj)
                            End If
                        End With
                    Next
                    ' All three counts use type 24 and are rewritten with a single-space suffix.
                    ' sHSTypes has four entries, of which indexes 0 to 2 are read.
                    iTypes = {24, 24, 24}
                    Dim sHSTypes() As String = {" ", " ", " ", " "}
                    ' decimals2 holds only zeros, so every event count shows whole numbers.
                    Dim decimals2(3) As Integer
                    For i = 0 To sEndNodes.Length - 1
                        sNode = sEndNodes(i)

                        Dim obj As New MqttReport

                        With obj
                            .Init()
                            .Source = sHeader & sNode & ":event_cnt"
                            If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                                .Accept = True
                                bSet = sTopic = .Source 'flag to setdevicevaluestring
                                .PluginDevice = 1
                                .Topic = ""
                                .StatusType = StatusTypes.Number

                                nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode & "-" & "Event Count", .Source, sNode, nParent, False)
                                .Ref = nhref
                                MQTTReceiveDictionaryAdd(.Source, obj)
                                AddToMQTTRefDictionary(nhref, .Source)
                                .Misc = CInt(DEFAULTMISC Or 256)
                                Database.SaveReceive(obj)
                                hsCommon.UpdateDeviceProperties(obj, False)
                                AddGraphic(nhref, iTypes(i), {})
                                Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                                hs.ClearStatusGraphicsByRef(nhref)
                                For Each sg As StatusGraphic In sgL
                                    sg.TargetRange.DecimalPlaces = decimals2(i)
                                    sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                    sg.HasAdditionalData = True
                                    hs.AddStatusGraphicToFeature(nhref, sg)
                                Next
                                hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({sHSTypes(i)}))
                                If bSet Then SetDeviceValueString(obj)
                            End If
                        End With
                    Next

                Case "shellybutton1"

                    If ParentDictionary.TryGetValue(sParent, nParent) = False Then nParent = hsCommon.NewParent(sParent)
                    ' The button has one input: an event-letter feature, an event count, and a
                    ' battery reading.
                    Dim sTopicInputEvent As String = sParent & "/input_event/0:event"
                    Dim iType_InputEvent As Integer = 23
                    Dim sPairs() As String = {"none", "S", "L", "SS", "SSS", "SL", "LS"}

                    ' The event feature is named sParent-Event and is keyed on
                    ' parent/input_event/0:event.
                    Dim obj As New MqttReport
                    sNode = "Event"

                    With obj
                        .Init()
                        .Source = sTopicInputEvent
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            bSet = sTopic = .Source 'flag to setdevicevaluestring
                            If bSet Then .Payload = sValue
                            .PluginDevice = 1
                            .Topic = ""
                            .Template = ""
                            .StatusType = StatusTypes.Button
                            For i = 0 To sPairs.Length - 1
                                .AddVGPNew(sPairs(i), "", "")
                            Next
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, .Source, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, iType_InputEvent, sPairs)
                            If bSet Then SetDeviceValueString(obj)
                        End If

                    End With

                    ' The count's Source is parent/input_event/0:event_cnt. It is named
                    ' sParent-Event Count, and sNode, still Event, is the type label.
                    sTopicInputEvent = sParent & "/input_event/0:event_cnt"
                    iType_InputEvent = 24
                    obj = New MqttReport
                    With obj
                        .Init()
                        .Source = sTopicInputEvent
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            bSet = sTopic = .Source 'flag to setdevicevaluestring
                            If bSet Then .Payload = sValue
                            .PluginDevice = 1
                            .Topic = ""
                            .StatusType = StatusTypes.Number
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-Event Count", .Source, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, iType_InputEvent, {})
                            Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                            hs.ClearStatusGraphicsByRef(nhref)
                            For Each sg As StatusGraphic In sgL
                                sg.TargetRange.DecimalPlaces = 0
                                sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                sg.HasAdditionalData = True
                                hs.AddStatusGraphicToFeature(nhref, sg)
                            Next
                            hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({" "}))
                            If bSet Then SetDeviceValueString(obj)
                        End If
                    End With

                    ' The battery reading comes from parent/sensor/battery. It is named
                    ' sParent-Battery and shown with 0 decimals and %.
                    sTopicInputEvent = sParent & "/sensor/battery"
                    iType_InputEvent = 8

                    obj = New MqttReport
                    With obj
                        .Init()
                        .Source = sTopicInputEvent
                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            bSet = sTopic = .Source
                            If bSet Then .Payload = sValue
                            .PluginDevice = 1
                            .Topic = ""
                            .StatusType = StatusTypes.Number
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & "Battery", .Source, sNode, nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            AddGraphic(nhref, iType_InputEvent, {})
                            Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                            hs.ClearStatusGraphicsByRef(nhref)
                            For Each sg As StatusGraphic In sgL
                                sg.TargetRange.DecimalPlaces = 0
                                sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                sg.HasAdditionalData = True
                                hs.AddStatusGraphicToFeature(nhref, sg)
                            Next
                            hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({" %"}))
                            If bSet Then SetDeviceValueString(obj)
                        End If
                    End With

                Case "shellyflood" '/sensor/temperature
                    If ParentDictionary.TryGetValue(sParent, nParent) = False Then nParent = hsCommon.NewParent(sParent)
                    ' Sources are parent/sensor/node, and each reading is seeded only from a
                    ' message on its own topic.
                    Dim sHeader As String = sParent & "/sensor/"
                    ' Flood is the only binary node. All three go through the rewrite, with
                    ' flood getting 0 decimals and a " %" suffix.
                    Dim sEndNodes() As String = {"temperature", "flood", "battery"}
                    Dim iTypes() As Integer = {1, 16, 8}
                    Dim sPairs() As String
                    Dim sHSTypes() As String = {" " & Chr(176), " %", " %"}
                    Dim decimals() As Integer = {2, 0, 0}
                    For i = 0 To sEndNodes.Length - 1
                        sNode = sEndNodes(i)
                        Dim obj As New MqttReport

                        With obj
                            .Init()
                            .Source = sHeader & sNode
                            If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                                .Accept = True
                                bSet = sTopic = .Source 'flag to setdevicevaluestring
                                If bSet Then .Payload = sValue
                                .PluginDevice = 1
                                ' The binary feature is chosen by name, not by index. flood stays
                                ' the false/true List even if its position in sEndNodes changes,
                                ' as long as iTypes, sHSTypes and decimals move with it.
                                If sNode = "flood" Then
                                    .StatusType = StatusTypes.List
                                    .AddVGPNew("false", "", "")
                                    .AddVGPNew("true", "", "")
                                    sPairs = {"false", "true"}
                                Else
                                    .StatusType = StatusTypes.Number
                                    sPairs = {}
                                End If
                                nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, .Source, sNode, nParent, False)
                                .Ref = nhref
                                MQTTReceiveDictionaryAdd(.Source, obj)
                                AddToMQTTRefDictionary(nhref, .Source)
                                .Misc = CInt(DEFAULTMISC Or 256)
                                Database.SaveReceive(obj)
                                hsCommon.UpdateDeviceProperties(obj, False)
                                AddGraphic(nhref, iTypes(i), sPairs)
                                Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                                hs.ClearStatusGraphicsByRef(nhref)
                                For Each sg As StatusGraphic In sgL
                                    sg.TargetRange.DecimalPlaces = decimals(i)
                                    sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                    sg.HasAdditionalData = True
                                    hs.AddStatusGraphicToFeature(nhref, sg)
                                Next
                                hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({sHSTypes(i)}))
                                If bSet Then SetDeviceValueString(obj)
                            End If
                        End With
                    Next

                Case "shellydw", "shellydw2"
                    'shellydw2 has extra end nodes than shellydw
                    If ParentDictionary.TryGetValue(sParent, nParent) = False Then nParent = hsCommon.NewParent(sParent)
                    Dim sHeader As String = sParent & "/sensor/"
                    Dim sEndNodes() As String = {"state", "tilt", "vibration", "lux", "battery", "temperature", "illumination"}
                    Dim iTypes() As Integer = {29, 27, 28, 15, 8, 1, 31}
                    Dim sHSTypes() As String = {"", " " & Chr(176), "", " lux", " %", " " & Chr(176) & "F", ""}
                    ' A value of -1 skips the graphics rewrite for state, vibration and
                    ' illumination, which keep their mapped labels.
                    Dim decimals() As Integer = {-1, 0, -1, 0, 0, 2, -1}
                    Dim iCount As Integer
                    ' shellydw2 gets all seven nodes (indexes 0 to 6). shellydw stops at index
                    ' 4, battery, without temperature and illumination.
                    If sType = "shellydw2" Then
                        iCount = sEndNodes.Length - 1
                    Else
                        iCount = sEndNodes.Length - 3
                    End If
                    ' Sources are parent/sensor/node. The loop bound iCount, not the array length,
                    ' decides how many nodes are built.
                    For i = 0 To iCount
                        sNode = sEndNodes(i)
                        Dim obj As New MqttReport

                        With obj
                            .Init()
                            .Source = sHeader & sNode
                            If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                                .Accept = True
                                bSet = sTopic = .Source 'flag to setdevicevaluestring
                                If bSet Then .Payload = sValue
                                .PluginDevice = 1
                                .Topic = ""
                                Dim sPairs() As String
                                If i = 0 Then
                                    .StatusType = StatusTypes.List
                                    ' close and open are the message keys, shown as closed and
                                    ' opened. The same two labels go to AddGraphic.
                                    .AddVGPNew("close", "closed", "")
                                    .AddVGPNew("open", "opened", "")
                                    sPairs = {"closed", "opened"}
                                ElseIf i = 2 Then
                                    .StatusType = StatusTypes.List
                                    .AddVGPNew("0", "normal", "")
                                    .AddVGPNew("1", "vibration", "")
                                    sPairs = {"normal", "vibration"}
                                ElseIf i = 6 Then
                                    .StatusType = StatusTypes.List
                                    ' dark, twilight and bright are each added with a digit as the
                                    ' second argument, while the graphic labels are the words
                                    ' themselves.
                                    .AddVGPNew("dark", "0", "")
                                    .AddVGPNew("twilight", "1", "")
                                    .AddVGPNew("bright", "2", "")
                                    sPairs = {"dark", "twilight", "bright"}
                                Else
                                    .StatusType = StatusTypes.Number
                                    sPairs = {}
                                End If
                                .Misc = CInt(DEFAULTMISC Or 256)
                                nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, .Source, sNode, nParent, False)
                                .Ref = nhref
                                MQTTReceiveDictionaryAdd(.Source, obj)
                                AddToMQTTRefDictionary(nhref, .Source)

                                Database.SaveReceive(obj)
                                hsCommon.UpdateDeviceProperties(obj, False)
                                AddGraphic(nhref, iTypes(i), sPairs)

                                ' Rewritten nodes are tilt with a degree suffix, lux, battery and
                                ' temperature with °F. temperature gets 2 decimals and the rest 0.
                                If Not decimals(i) = -1 Then
                                    Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                                    hs.ClearStatusGraphicsByRef(nhref)
                                    For Each sg As StatusGraphic In sgL

                                        sg.TargetRange.DecimalPlaces = decimals(i)
                                        sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                        sg.HasAdditionalData = True
                                        hs.AddStatusGraphicToFeature(nhref, sg)
                                    Next

                                    hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({sHSTypes(i)}))
                                End If

                                If bSet Then SetDeviceValueString(obj)
                            End If
                        End With
                    Next

                Case "shellymotionsensor"
                    If ParentDictionary.TryGetValue(sParent, nParent) = False Then nParent = hsCommon.NewParent(sParent)
                    ' The motion sensor builds all five nodes, each from parent/sensor/node, and
                    ' seeds only the one whose topic matches the message.
                    Dim sHeader As String = sParent & "/sensor/"
                    Dim sEndNodes() As String = {"motion", "lux", "illumination", "battery", "vibration"}
                    Dim iTypes() As Integer = {14, 15, 31, 8, 28}
                    Dim sHSTypes() As String = {"", " lux", "", " %", ""}
                    ' decimals holds only zeros, so every node, including the binary ones,
                    ' goes through the rewrite with 0 decimals.
                    Dim decimals(4) As Integer
                    Dim iCount As Integer = sEndNodes.Length - 1
                    ' iCount is the last index, 4, so every entry of sEndNodes is built for this
                    ' type.
                    For i = 0 To iCount
                        sNode = sEndNodes(i)
                        Dim obj As New MqttReport

                        With obj
                            .Init()
                            .Source = sHeader & sNode
                            If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                                .Accept = True
                                bSet = sTopic = .Source 'flag to setdevicevaluestring
                                If bSet Then .Payload = sValue
                                .PluginDevice = 1
                                .Topic = ""
                                Dim sPairs() As String
                                If i = 0 Then
                                    .StatusType = StatusTypes.List
                                    .AddVGPNew("false", "", "")
                                    .AddVGPNew("true", "", "")
                                    sPairs = {"false", "true"}
                                ElseIf i = 2 Then
                                    .StatusType = StatusTypes.List
                                    .AddVGPNew("dark", "0", "")
                                    .AddVGPNew("twilight", "1", "")
                                    .AddVGPNew("bright", "2", "")
                                    sPairs = {"dark", "twilight", "bright"}
                                ElseIf i = 4 Then
                                    .StatusType = StatusTypes.List
                                    .AddVGPNew("0", "normal", "")
                                    .AddVGPNew("1", "vibration", "")
                                    sPairs = {"normal", "vibration"}
                                Else
                                    .StatusType = StatusTypes.Number
                                    sPairs = {}

                                End If
                                .Misc = CInt(DEFAULTMISC Or 256)
                                nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, .Source, sNode, nParent, False)
                                .Ref = nhref
                                MQTTReceiveDictionaryAdd(.Source, obj)
                                AddToMQTTRefDictionary(nhref, .Source)

                                Database.SaveReceive(obj)
                                hsCommon.UpdateDeviceProperties(obj, False)
                                AddGraphic(nhref, iTypes(i), sPairs)

                                If Not decimals(i) = -1 Then
                                    Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                                    hs.ClearStatusGraphicsByRef(nhref)
                                    For Each sg As StatusGraphic In sgL

                                        sg.TargetRange.DecimalPlaces = decimals(i)
                                        sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                        sg.HasAdditionalData = True
                                        hs.AddStatusGraphicToFeature(nhref, sg)
                                    Next

                                    hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({sHSTypes(i)}))
                                End If

                                If bSet Then SetDeviceValueString(obj)
                            End If
                        End With
                    Next

                Case "shellysense"
                    If ParentDictionary.TryGetValue(sParent, nParent) = False Then nParent = hsCommon.NewParent(sParent)
                    Dim sHeader As String = sParent & "/sensor/"
                    Dim sEndNodes() As String = {"motion", "charger", "temperature", "humidity", "lux", "battery"}
                    Dim iTypes() As Integer = {14, 0, 1, 12, 15, 8}
                    Dim sHSTypes() As String = {"", "", " " & Chr(176), " %", " Lux", " %"}
                    Dim decimals() As Integer = {0, 0, 2, 0, 0, 0}
                    For i = 0 To sEndNodes.Length - 1
                        sNode = sEndNodes(i)
                        Dim obj As New MqttReport

                        With obj
                            .Init()
                            .Source = sHeader & sNode
                            If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                                .Accept = True
                                bSet = sTopic = .Source 'flag to setdevicevaluestring
                                If bSet Then .Payload = sValue
                                .PluginDevice = 1
                                Dim sPairs() As String
                                ' motion and charger are chosen by name and become false/true
                                ' Lists. The other four are numbers.
                                If sNode = "motion" OrElse sNode = "charger" Then
                                    .StatusType = StatusTypes.List
                                    .AddVGPNew("false", "", "")
                                    .AddVGPNew("true", "", "")
                                    sPairs = {"false", "true"}
                                Else
                                    .StatusType = StatusTypes.Number
                                    sPairs = {}
                                End If
                                nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, .Source, sNode, nParent, False)
                                .Ref = nhref
                                MQTTReceiveDictionaryAdd(.Source, obj)
                                AddToMQTTRefDictionary(nhref, .Source)
                                .Misc = CInt(DEFAULTMISC Or 256)
                                Database.SaveReceive(obj)
                                hsCommon.UpdateDeviceProperties(obj, False)
                                AddGraphic(nhref, iTypes(i), sPairs)
                                ' Motion and charger, at indexes 0 and 1, keep their
                                ' false/true graphics. Only the numeric readings are rewritten
                                ' with decimals and units.
                                If i > 1 Then
                                    Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                                    hs.ClearStatusGraphicsByRef(nhref)
                                    For Each sg As StatusGraphic In sgL
                                        sg.TargetRange.DecimalPlaces = decimals(i)
                                        sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                        sg.HasAdditionalData = True
                                        hs.AddStatusGraphicToFeature(nhref, sg)
                                    Next
                                    hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({sHSTypes(i)}))
                                End If

                                If bSet Then SetDeviceValueString(obj)
                            End If
                        End With
                    Next

                Case "shellypro3em"
                    If ParentDictionary.TryGetValue(sParent, nParent) = False Then nParent = hsCommon.NewParent(sParent)

                    Dim sHeader As String = sParent
                    ' Phases a, b and c each get nodes 0 to 4 under "em.0:", for example
                    ' "em.0:a_act_power". The empty last subnode gets only nodes 5 and 6 under
                    ' "temperature.0:", giving "temperature.0:tC" and "temperature.0:tF".
                    Dim sSubnodes() As String = {"a", "b", "c", ""}
                    Dim sEndNodes() As String = {"_act_power", "_aprt_power", "_current", "_pf", "_voltage", "tC", "tF"}
                    ' sEndNodes1 gives the type label passed to UseNextVirtualDevice for the
                    ' same index in sEndNodes.
                    Dim sEndNodes1() As String = {"energy", "energy", "energy", "energy", "energy", "temperature", "temperature"}
                    Dim iTypes() As Integer = {6, 6, 6, 6, 6, 1, 1}
                    Dim sHSTypes() As String = {" W", " W", " A", "", " V", " " & Chr(176) & " C", " " & Chr(176) & " F"}
                    Dim decimals() As Integer = {1, 1, 3, 2, 1, 2, 2}
                    Dim i1 As Integer
                    Dim i2 As Integer
                    Dim sPrefix As String
                    ' For phases a to c, i1 is 0 and i2 is 4, so nodes 0 to 4 are built. For the
                    ' last, empty subnode, i2 is 6 and i1 is 5, so only tC and tF are built. That
                    ' gives 17 Sources, of which 16 get devices.
                    For i = 0 To sSubnodes.Length - 1
                        If i = sSubnodes.Length - 1 Then
                            i2 = sEndNodes.Length - 1
                            i1 = i2 - 1
                            sPrefix = "temperature.0:"
                        Else
                            i1 = 0
                            i2 = sEndNodes.Length - 3
                            sPrefix = "em.0:"
                        End If

                        For j = i1 To i2
                            ' For example, prefix em.0:, subnode b and end node _current give
                            ' em.0:b_current, and the Source becomes sParent:em.0:b_current.
                            sNode = sPrefix & sSubnodes(i) & sEndNodes(j)
                            Dim obj As New MqttReport

                            With obj
                                .Init()
                                .Source = sHeader & ":" & sNode
                                If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                                    If sEndNodes(j) = "tF" Then
                                        ' Only one of tC and tF gets a device, chosen by
                                        ' gGlobalTempScaleF. The other keeps Ref -1 and is
                                        ' never added to MQTTReceiveDictionary, so it is
                                        ' evaluated again on every pass and appears if the
                                        ' scale setting changes.
                                        If gGlobalTempScaleF Then .Accept = True Else .Accept = False
                                    ElseIf sEndNodes(j) = "tC" Then
                                        If Not gGlobalTempScaleF Then .Accept = True Else .Accept = False
                                    Else
                                        .Accept = True
                                    End If
                                    .Topic = ""
                                    .PluginDevice = 1
                                    .Topic = ""
                                    .Template = ""
                                    .StatusType = StatusTypes.Number

                                    Dim sPairs1() As String = {}

                                    .Misc = CInt(DEFAULTMISC Or 256)
                                    ' A report that is not accepted gets no device and no
                                    ' dictionary entry.
                                    If Not .Accept Then
                                        .Ref = -1
                                    Else
                                        ' The device is named sParent-node and typed by
                                        ' sEndNodes1, so phase readings get energy and the probe
                                        ' gets temperature.
                                        nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, .Source, sEndNodes1(j), nParent, False)
                                        .Ref = nhref
                                        MQTTReceiveDictionaryAdd(.Source, obj)
                                        AddToMQTTRefDictionary(nhref, .Source)
                                        hsCommon.UpdateDeviceProperties(obj, False)
                                        Database.SaveReceive(obj)
                                        AddGraphic(nhref, iTypes(j), sPairs1)
                                        ' decimals holds no negatives, so every accepted reading
                                        ' is rewritten: power and voltage with 1 decimal, current
                                        ' with 3, pf with 2 and both temperatures with 2.
                                        If decimals(j) >= 0 Then
                                            Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                                            hs.ClearStatusGraphicsByRef(nhref)
                                            For Each sg As StatusGraphic In sgL
                                                sg.TargetRange.DecimalPlaces = decimals(j)
                                                sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                                sg.HasAdditionalData = True
                                                hs.AddStatusGraphicToFeature(nhref, sg)
                                            Next
                                            hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({sHSTypes(j)}))
                                        End If
                                    End If
                                End If
                            End With
                        Next
                    Next

                ' These types share one pattern with numbered channels. The ~ in each node name is
                ' replaced by the channel number, and the type tests below decide how many
                ' channels and which nodes get features.
                Case "shellyplus1pm", "shellyplus1", "shellypro4", "shellypro4pm", "shellypro1", "shellypro1pm", "shellypro2", "shellypro2pm", "shellyplusi4", "shellyplugus", "shellyplusplug-s", "shellyplusplugs", "shellyplus2pm", "shellypro3", "shellypro3pm", "shellymini", "shellypmmini", "shelly1mini", "shelly1pmmini", "shellypluspmmini", "shelly1minig3", "shelly1pmminig3", "shellypluspmminig3", "shellyplusuni"

                    ' Under iUseCase 0, the two 2pm types return before any feature is
                    ' created.
                    If iUseCase = 0 Then
                        ' iUseCase is read here and below. With 0, the two 2pm types create
                        ' nothing. With 2, the switch and input nodes become cover nodes.
                        If sType = "shellypro2pm" OrElse sType = "shellyplus2pm" Then Return True

                    End If
                    Dim iNodes As Integer
                    Dim bInput As Boolean
                    ' The order of these tests matters. "mini" is tested first, so names such
                    ' as shelly1minig3 and shellypluspmminig3 get one channel even though they
                    ' contain "3". After that, "4" means channels 0 to 3, "3" or a trailing
                    ' "uni" means 0 to 2, and "2" means 0 and 1, except under iUseCase 2,
                    ' where the type falls through to a single channel.
                    If sType.Contains("mini") Then
                        iNodes = 0
                    ElseIf sType.Contains("4") Then
                        iNodes = 3
                    ElseIf sType.Contains("3") Or sType.EndsWith("uni") Then
                        iNodes = 2
                    ElseIf sType.Contains("2") AndAlso Not iUseCase = 2 Then
                        iNodes = 1
                    Else
                        iNodes = 0
                    End If

                    ' bInput only decides whether the metering nodes are built. It is set for
                    ' types whose names end in pm, us, plug-s, plugs, pmmini or pmminig3.
                    If sType.EndsWith("pm") OrElse sType.EndsWith("us") OrElse sType.EndsWith("plug-s") OrElse sType.EndsWith("plugs") OrElse sType.EndsWith("pmmini") OrElse sType.EndsWith("pmminig3") Then
                        bInput = True
                    End If

                    If ParentDictionary.TryGetValue(sParent, nParent) = False Then nParent = hsCommon.NewParent(sParent)

                    Dim sHeader As String = sParent
                    'NB using leading ~ because relay or cover
                    Dim sEndNodes() As String = {"input.~:state", "switch.~:output", "switch.~:temperature:tC", "switch.~:temperature:tF", "switch.~:voltage", "switch.~:current", "switch.~:apower", "switch.~:aenergy:by_minute:00", "switch.~:aenergy:total", "switch.~:errors"}
                    ' sTypes gives the type label for UseNextVirtualDevice. Together with iTypes,
                    ' sHSTypes and iDecimals it is parallel to sEndNodes, so all five arrays must
                    ' keep the same length and order.
                    Dim sTypes() As String = {"input", "relay", "temperature", "temperature", "energy", "energy", "energy", "energy", "energy", "error"}
                    Dim iTypes() As Integer = {0, 5, 1, 1, 6, 6, 6, 6, 6, 17}
                    Dim sHSTypes() As String = {"", "", " " & Chr(176) & " C", " " & Chr(176) & " F", " V", " A", " Watt", " mWatt-hr", " Watt-hr", ""}
                    Dim iDecimals() As Integer = {-1, -1, 2, 2, 2, 2, 2, 2, 2, -1}

                    ' k runs from 0 to iNodes. A shellypro4pm builds channels 0 to 3,
                    ' shellyplusuni 0 to 2, shellypro2 0 and 1, and shellyplus1pm only channel 0.
                    For k = 0 To iNodes
                        For i = 0 To sEndNodes.Length - 1

                            ' An plusi4 gets only the input node of each channel. The two
                            ' plug-s spellings get no input node.
                            If sType = "shellyplusi4" AndAlso Not i = 0 Then Continue For
                            If i = 0 AndAlso (sType = "shellyplusplugs" OrElse sType = "shellyplusplug-s") Then Continue For
                            ' Without bInput, nodes 4 to 8 (voltage, current, power and the
                            ' two energy readings) are skipped. The errors node, which is
                            ' last, is still created.
                            If i >= 4 AndAlso Not i = sEndNodes.Length - 1 AndAlso Not bInput Then Continue For

                            ' The channel replaces "~", so "switch.~:output" with k = 1
                            ' becomes "switch.1:output". Under iUseCase 2 it becomes
                            ' "cover.1:current_pos", and "input.1:state" becomes
                            ' "cover.1:state".
                            sNode = sEndNodes(i).Replace("~", k.ToString)
                            If iUseCase = 2 Then
                                sNode = Replace(sNode, "switch", "cover")
                                sNode = Replace(sNode, "input", "cover")
                                sNode = Replace(sNode, "output", "current_pos")
                            End If
                            Dim sPairs() As String
                            Dim obj As New MqttReport

                            With obj
                                .Init()
                                ' Sources read sParent:node, for example sParent:switch.0:apower.
                                ' The same node string is the PayloadList key tested below.
                                .Source = sHeader & ":" & sNode
                                If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                                    ' Index 3 is tF and index 2 is tC. Only the one that
                                    ' matches gGlobalTempScaleF is accepted; the other stays
                                    ' unregistered with Ref -1.
                                    If i = 3 Then
                                        If gGlobalTempScaleF Then .Accept = True Else .Accept = False
                                    ElseIf i = 2 Then
                                        If gGlobalTempScaleF = False Then .Accept = True Else .Accept = False
                                    Else
                                        .Accept = True
                                    End If
                                    ' Here seeding depends on whether the parsed payload has a
                                    ' key equal to the node name, not on the message topic, so
                                    ' one JSON status message can seed many features at once.
                                    bSet = PayloadList.ContainsKey(sNode)
                                    If bSet Then
                                        Dim sRaw As String = PayloadList(sNode)
                                        ' A bracketed list keeps only its first element. For
                                        ' example, "[12.5;13.0]" loses the first and last
                                        ' characters and splits on ";" to give "12.5".
                                        If sRaw.StartsWith("[") Then
                                            ' For [] the Substring is empty and Split yields one
                                            ' empty string, so Payload becomes empty text. A
                                            ' bracketed value needs at least two characters for
                                            ' this Substring to apply.
                                            Dim asPayload = sRaw.Substring(1, sRaw.Length - 2).Split(";"c)
                                            sRaw = asPayload(0)
                                        End If
                                        .Payload = sRaw
                                    End If
                                    .Topic = ""
                                    .PluginDevice = 1

                                    If i = 0 Then 'input
                                        .StatusType = StatusTypes.Button
                                        If iUseCase = 2 Then

                                            ' These writes change the local arrays, so later
                                            ' channels in the same call reuse the cover type,
                                            ' the " %" suffix and 0 decimals.
                                            iTypes(i) = 33
                                            ' The RPC topic is sSubtopic plus /rpc, without the
                                            ' sShellies prefix that Sources carry. It is
                                            ' registered as a send topic for each channel's cover
                                            ' feature.
                                            Dim sTopic3 As String = sSubtopic & "/rpc"
                                            AddToMQTTSendTopicList(sTopic3)
                                            .Topic = sTopic3
                                            .Template = ""

                                            ' HSValue 0 to 3 follow the order of the four
                                            ' controllable states. The non-controllable Opening
                                            ' and Closing take 4 and 5 later.
                                            .AddVGP(New VGPItem With {.HSControl = "Close", .HSStatus = "Closed", .HSValue = 0, .MQTTKey = "closed"})
                                            .AddVGP(New VGPItem With {.HSControl = "Stop", .HSStatus = "Stopped", .HSValue = 1, .MQTTKey = "stopped"})
                                            .AddVGP(New VGPItem With {.HSControl = "Open", .HSStatus = "Open", .HSValue = 2, .MQTTKey = "open"})
                                            .AddVGP(New VGPItem With {.HSControl = "Calibrate", .HSStatus = "Calibrating", .HSValue = 3, .MQTTKey = "calibrating"})
                                            sPairs = {"Closed", "Stopped", "Open", "Calibrating", "Opening", "Closing"}

                                            ' The label of the chosen state fills the method.
                                            ' For example, choosing Open on channel 0 sends
                                            ' {"id":1,"src":PLUGIN_NAME,"method":"Cover.Open","params":{"id":0}}
                                            ' to subtopic/rpc.
                                            .Template = "{""id"":1,""src"":""" & PLUGIN_NAME & """,""method"":""Cover.$$LABEL:"",""params"":{""id"":" & k.ToString & "}}"
                                        Else

                                            .Topic = ""
                                            .Template = ""
                                            .AddVGPNew("false", "", "")
                                            .AddVGPNew("true", "", "")
                                            sPairs = {"false", "true"}
                                        End If
                                    ElseIf i = 1 Then 'relay
                                        .StatusType = StatusTypes.Button
                                        ' The relay sends on the same sSubtopic/rpc topic, which
                                        ' is registered again for each channel.
                                        Dim sTopic1 As String = sSubtopic & "/rpc"
                                        AddToMQTTSendTopicList(sTopic1)

                                        .Topic = sTopic1
                                        If iUseCase = 2 Then

                                            iTypes(i) = 34
                                            sHSTypes(i) = " %"
                                            iDecimals(i) = 0
                                            sPairs = {""}
                                            ' A slider value of 40 on channel 1 sends
                                            ' "method":"Cover.GoToPosition" with
                                            ' "params":{"id":1,"pos":40}.
                                            .Template = "{""id"":1,""src"":""" & PLUGIN_NAME & """,""method"":""Cover.GoToPosition"",""params"":{""id"":" & k.ToString & ",""pos"":$$VALUE:}}"
                                            .StatusType = StatusTypes.Slider
                                        Else
                                            ' For a switch, channel 2 gives
                                            ' "params":{"id":2,"on":$$VSP:}, with the on value
                                            ' taken from the $$VSP: token. The false and true keys
                                            ' below carry the labels Off and On.
                                            .Template = "{""id"":1,""src"":""" & PLUGIN_NAME & """,""method"":""Switch.Set"",""params"":{""id"":" & k.ToString & ",""on"":$$VSP:}}"
                                            .AddVGPNew("false", "Off", "Off")
                                            .AddVGPNew("true", "On", "On")
                                            sPairs = {"Off", "On"}
                                        End If
                                    ElseIf i = sEndNodes.Length - 1 Then
                                        ' Errors map an empty value and the overpower and
                                        ' overvoltage texts. It is the only metering-side node
                                        ' kept when bInput is false.
                                        .StatusType = StatusTypes.Button
                                        .AddVGPNew("", "", "")
                                        .AddVGPNew("overpower", "", "")
                                        .AddVGPNew("overvoltage", "", "")

                                        sPairs = {"", "overpower", "overvoltage"}
                                    Else

                                        .StatusType = StatusTypes.Number
                                        sPairs = {}

                                    End If

                                    .Misc = CInt(DEFAULTMISC Or 256)
                                    If Not .Accept Then

                                        .Ref = -1
                                    Else
                                        nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, .Source, sTypes(i), nParent, False)
                                        .Ref = nhref
                                        MQTTReceiveDictionaryAdd(.Source, obj)
                                        AddToMQTTRefDictionary(nhref, .Source)
                                        If .StatusType = StatusTypes.Slider Then
                                            ' Slider features are set up through SliderType
                                            ' instead of UpdateDeviceProperties, so their Misc
                                            ' has to be pushed to the feature separately.
                                            SliderType(.Ref, True, obj, 100, 0)
                                            ' The mask is 2^31 - 1 - 16, so it clears the 16 bit
                                            ' of Misc and keeps the result non-negative for the
                                            ' UInt32 conversion. The cleared value is then
                                            ' written straight to the feature's Misc property.
                                            .Misc = CInt(.Misc And 2147483631L)
                                            Dim ul As UInt32 = CUInt(.Misc)
                                            hs.UpdatePropertyByRef(.Ref, EProperty.Misc, ul)

                                        Else
                                            hsCommon.UpdateDeviceProperties(obj, False)
                                        End If
                                        ' The record is saved after the slider setup or property
                                        ' update, the reverse of the order used in most other
                                        ' cases.
                                        Database.SaveReceive(obj)
                                        ' Opening and Closing have no control text. They are
                                        ' added after the save and the property update, while
                                        ' sPairs already passes all six labels to AddGraphic.
                                        If i = 0 AndAlso iUseCase = 2 Then
                                            .AddVGP(New VGPItem With {.HSControl = "", .HSStatus = "Opening", .HSValue = 4, .MQTTKey = "opening"})
                                            .AddVGP(New VGPItem With {.HSControl = "", .HSStatus = "Closing", .HSValue = 5, .MQTTKey = "closing"})
                                        End If

                                        ' iTypes(i) may have been replaced with a cover type
                                        ' above, and those replacements stay in effect for later
                                        ' channels in this call.
                                        AddGraphic(nhref, iTypes(i), sPairs)
                                        If iDecimals(i) >= 0 Then
                                            Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                                            hs.ClearStatusGraphicsByRef(nhref)
                                            For Each sg As StatusGraphic In sgL
                                                sg.TargetRange.DecimalPlaces = iDecimals(i)
                                                sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                                sg.HasAdditionalData = True
                                                hs.AddStatusGraphicToFeature(nhref, sg)
                                            Next
                                            hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({sHSTypes(i)}))
                                        End If
                                        ' Seeding depends on the PayloadList key test above. A
                                        ' status message that lists switch.0:apower therefore
                                        ' seeds that reading on the same pass it is created.
                                        If bSet Then SetDeviceValueString(obj)
                                    End If
                                End If
                            End With

                        Next
                    Next
                Case "shelly1", "shelly1l", "shelly1pm"
                    If ParentDictionary.TryGetValue(sParent, nParent) = False Then nParent = hsCommon.NewParent(sParent)

                    Dim sHeader As String = sParent
                    Dim sEndNodes() As String = {"relay/0", "input/0", "longpush/0", "input_event/0:event", "input_event/0:event_cnt", "relay/0/power", "relay/0/energy", "temperature", "temperature_f", "overtemperature", "overpower_value"}
                    ' sTypes is the type label for each node. shelly1 builds indexes 0 to 4,
                    ' shelly1pm 0 to 9, and shelly1l all eleven.
                    Dim sTypes() As String = {"relay", "input", "input", "input", "input", "energy", "energy", "temperature", "temperature", "overtemperature", "overpower"}
                    Dim iTypes() As Integer = {17, 0, 26, 23, 24, 6, 6, 1, 1, 2, 30}
                    Dim sHSTypes() As String = {"", "", "", "", "", " Watt", " Watt-min", " " & Chr(176) & " C", " " & Chr(176) & " F", "", " Watt"}
                    Dim iDecimals() As Integer = {-1, -1, -1, -1, 0, 2, 2, 2, 2, -1, 0}
                    ' Every node is keyed as the root, a slash and the node path, for example
                    ' parent/relay/0/power, and seeded only from a message on that topic.
                    For i = 0 To sEndNodes.Length - 1
                        ' The last node, overpower_value, is made only for shelly1l.
                        If i = sEndNodes.Length - 1 AndAlso Not sType = "shelly1l" Then Continue For
                        sNode = sEndNodes(i)
                        Dim sPairs() As String
                        Dim obj As New MqttReport

                        With obj
                            .Init()
                            .Source = sHeader & "/" & sNode
                            If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                                .Accept = True
                                bSet = sTopic = .Source 'flag to setdevicevaluestring
                                If bSet Then .Payload = sValue
                                .Topic = ""
                                .PluginDevice = 1

                                If i = 0 Then
                                    ' Only the relay registers a command topic,
                                    ' parent/relay/0/command, and sends its chosen label there.
                                    Dim sTopicTemp = .Source & "/command"
                                    AddToMQTTSendTopicList(sTopicTemp)
                                    .Topic = sTopicTemp
                                    .Template = "$$LABEL:"
                                    .StatusType = StatusTypes.Button
                                    .AddVGPNew("off", "", "")
                                    .AddVGPNew("on", "", "")
                                    ' AddGraphic gets off, on and overpower for the relay, though
                                    ' only off and on are VGP entries.
                                    sPairs = {"off", "on", "overpower"}
                                ElseIf i = 1 Then
                                    .Template = ""
                                    .StatusType = StatusTypes.Button
                                    .AddVGPNew("0", "", "")
                                    .AddVGPNew("1", "", "")
                                    sPairs = {"off", "on"}
                                ElseIf i = 2 Then
                                    .StatusType = StatusTypes.Button
                                    .AddVGPNew("0", "Short", "")
                                    .AddVGPNew("1", "Long", "")
                                    sPairs = {"Short", "Long"}
                                ElseIf i = 3 Then

                                    sPairs = {"none", "S", "L", "SS", "SSS", "SL", "LS"}
                                    .StatusType = StatusTypes.Button
                                    For j = 0 To sPairs.Length - 1
                                        .AddVGPNew(sPairs(j), "", "")
                                    Next
                                ElseIf i = 9 Then
                                    .Template = ""
                                    .StatusType = StatusTypes.Button
                                    .AddVGPNew("0", "false", "")
                                    .AddVGPNew("1", "true", "")
                                    sPairs = {"false", "true"}
                                Else

                                    .StatusType = StatusTypes.Number
                                    sPairs = {}
                                End If

                                ' Names drop "/0", turn "/" into "-" and strip "input_event:".
                                ' So relay/0/power becomes parent-relay-power and
                                ' input_event/0:event_cnt becomes parent-event_cnt.
                                nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sEndNodes(i).Replace("/0", "").Replace("/", "-").Replace("input_event:", ""), .Source, sTypes(i), nParent, False)
                                .Ref = nhref
                                MQTTReceiveDictionaryAdd(.Source, obj)
                                AddToMQTTRefDictionary(nhref, .Source)

                                .Misc = CInt(DEFAULTMISC Or 256)

                                Database.SaveReceive(obj)
                                hsCommon.UpdateDeviceProperties(obj, False)
                                AddGraphic(nhref, iTypes(i), sPairs)

                                ' Rewritten nodes are the event count and overpower_value with 0
                                ' decimals, and power, energy and both temperatures with 2.
                                If Not iDecimals(i) < 0 Then
                                    Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                                    hs.ClearStatusGraphicsByRef(nhref)
                                    For Each sg As StatusGraphic In sgL
                                        sg.TargetRange.DecimalPlaces = iDecimals(i)
                                        sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                        sg.HasAdditionalData = True
                                        hs.AddStatusGraphicToFeature(nhref, sg)
                                    Next
                                    hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({sHSTypes(i)}))
                                End If
                                If bSet Then SetDeviceValueString(obj)
                            End If
                        End With
                        ' shelly1 stops after the event count, at index 4, and gets no power,
                        ' energy or temperature features.
                        If i = 4 AndAlso sType = "shelly1" Then Exit For
                    Next
                    ' Only shelly1l adds the external sensor.
                    If (sType = "shelly1l") Then
                        ' AddExternalSensor gets this message's text as sValue, as on the
                        ' shellyuni path.
                        AddExternalSensor(sParent, nParent, sValue)
                    End If

                Case "shellyswitch25"

                    If ParentDictionary.TryGetValue(sParent, nParent) = False Then nParent = hsCommon.NewParent(sParent)

                    Dim sHeader As String = sParent
                    Dim sEndNodes() As String = {"input/0", "input/1", "temperature", "overtemperature", "longpush/0", "longpush/1", "input_event/0:event", "input_event/0:event_cnt", "input_event/1:event", "input_event/1:event_cnt", "relay/0", "relay/1", "relay/0/power", "relay/1/power", "relay/0/energy", "relay/1/energy", "roller/0", "roller/0/pos", "roller/0/power", "roller/0/energy"}
                    Dim sTypes() As Integer = {0, 0, 1, 2, 26, 26, 23, 24, 23, 24, 17, 17, 6, 6, 6, 6, 4, 4, 6, 6}
                    Dim sHSTypes() As String = {"", "", " " & Chr(176), "", "", "", "", "", "", "", "", "", " Watt", " Watt", " Watt-min", " Watt-min", "", " %", " Watt", " Watt-min"}
                    Dim iDecimals() As Integer = {-1, -1, 2, -1, -1, -1, -1, -1, -1, 0, -1, -1, 2, 2, 2, 2, -1, 0, 2, 2}
                    ' Twenty nodes are walked in array order. Each Source is the root plus the
                    ' node path, such as parent/roller/0/pos.
                    For i = 0 To sEndNodes.Length - 1
                        sNode = sEndNodes(i)
                        Dim sPairs() As String
                        Dim obj As New MqttReport

                        With obj
                            .Init()
                            .Source = sHeader & "/" & sNode
                            ' sTopic1, the Source plus /command, is computed for every node but
                            ' used only by the two relays, the roller and the roller position.
                            Dim sTopic1 As String = .Source & "/command"
                            If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                                .Accept = True
                                bSet = sTopic = .Source 'flag to setdevicevaluestring
                                If bSet Then .Payload = sValue
                                .Topic = ""
                                .PluginDevice = 1

                                ' The branches follow positions in sEndNodes. 0 and 1 are
                                ' inputs, 2 is temperature, 3 is overtemperature, 4 and 5 are
                                ' longpush, 6 and 8 are event letters, 7 and 9 are counts, 10
                                ' and 11 are relays, 12 to 15 are meter readings, 16 is the
                                ' roller, 17 is its position, and 18 and 19 are roller meters.
                                ' Inserting a node shifts every range, and sTypes, sHSTypes
                                ' and iDecimals must move with it.
                                If i < 2 Then
                                    .Template = ""
                                    .StatusType = StatusTypes.Button
                                    .AddVGPNew("0", "", "")
                                    .AddVGPNew("1", "", "")
                                    sPairs = {"off", "on"}
                                ElseIf i = 2 Then

                                    .StatusType = StatusTypes.Number
                                    sPairs = {}
                                ElseIf i = 3 Then
                                    .Topic = ""
                                    .StatusType = StatusTypes.Button
                                    .AddVGPNew("0", "false", "")
                                    .AddVGPNew("1", "true", "")
                                    sPairs = {"false", "true"}
                                ElseIf i < 6 Then
                                    .Topic = ""
                                    .StatusType = StatusTypes.Button
                                    .AddVGPNew("0", "Short", "")
                                    .AddVGPNew("1", "Long", "")
                                    sPairs = {"Short", "Long"}
                                ElseIf i = 6 OrElse i = 8 Then 'input even type device
                                    sPairs = {"none", "S", "L", "SS", "SSS", "SL", "LS"}
                                    .StatusType = StatusTypes.Button
                                    For j = 0 To sPairs.Length - 1
                                        .AddVGPNew(sPairs(j), "", "")
                                    Next
                                ElseIf i = 7 OrElse i = 9 Then
                                    .StatusType = StatusTypes.Number
                                    sPairs = {}
                                ElseIf i < 12 Then 'relay  or overpower
                                    .StatusType = StatusTypes.Button

                                    ' Each relay registers its own command topic,
                                    ' parent/relay/0/command or parent/relay/1/command.
                                    AddToMQTTSendTopicList(sTopic1)
                                    .Topic = sTopic1
                                    .Template = "$$LABEL:"
                                    .AddVGPNew("off", "", "")
                                    .AddVGPNew("on", "", "")
                                    sPairs = {"off", "on", "overpower"}
                                ElseIf i < 16 Then
                                    .StatusType = StatusTypes.Number
                                    sPairs = {}
                                ElseIf i = 16 Then 'preset and topic needs appendix to set the position
                                    ' The roller sends its close, open or stop label to
                                    ' parent/roller/0/command, and its position feature uses the
                                    ' same topic.
                                    .Topic = sTopic1
                                    .Template = "$$LABEL:"
                                    .StatusType = StatusTypes.Button
                                    .AddVGPNew("close", "closed", "")
                                    .AddVGPNew("open", "opened", "")
                                    .AddVGPNew("stop", "stopped", "")

                                    sPairs = {"closed", "opened", "stopped"}
                                ElseIf i = 17 Then
                                    .Topic = sTopic1
                                    .StatusType = StatusTypes.Number
                                    sPairs = {}
                                Else
                                    .StatusType = StatusTypes.Number
                                    sPairs = {}
                                End If

                                Dim sName As String = sNode.Replace("/", "-")
                                ' The name turns slashes into dashes, so input_event/0:event
                                ' becomes sParent-input_event-0:event. The node path itself is
                                ' passed as the type label.
                                nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sName, .Source, sEndNodes(i), nParent, False)
                                .Ref = nhref
                                MQTTReceiveDictionaryAdd(.Source, obj)
                                AddToMQTTRefDictionary(nhref, .Source)
                                .Misc = CInt(DEFAULTMISC Or 256)
                                Database.SaveReceive(obj)
                                hsCommon.UpdateDeviceProperties(obj, False)
                                AddGraphic(nhref, sTypes(i), sPairs)
                                ' Rewritten nodes are temperature with 2 decimals, the second
                                ' event count with 0, the four relay meters and the two roller
                                ' meters with 2, and the roller position with 0 and %.
                                If iDecimals(i) >= 0 Then
                                    Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                                    hs.ClearStatusGraphicsByRef(nhref)
                                    For Each sg As StatusGraphic In sgL
                                        sg.TargetRange.DecimalPlaces = iDecimals(i)
                                        sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                        sg.HasAdditionalData = True
                                        hs.AddStatusGraphicToFeature(nhref, sg)
                                    Next
                                    hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({sHSTypes(i)}))
                                End If
                                If bSet Then SetDeviceValueString(obj)
                            End If
                        End With
                    Next

                Case "shelly4pro"

                    If ParentDictionary.TryGetValue(sParent, nParent) = False Then nParent = hsCommon.NewParent(sParent)

                    ' sHeader is parent/relay, so #/power with relay 2 gives Source
                    ' parent/relay/2/power and the name sParent-2-power.
                    Dim sHeader As String = sParent & "/relay"
                    Dim sEndNodes() As String = {"#", "#/power", "#/energy"}
                    Dim sTypes() As String = {"relay", "power", "energy"}
                    Dim iTypes() As Integer = {17, 6, 6}
                    Dim sHSTypes() As String = {"", " Watt", " Watt-min"}
                    Dim iDecimals() As Integer = {-1, 2, 2}
                    ' Four relays, each with power and energy, named for example
                    ' parent-2-relay, parent-2-power and parent-2-energy.
                    For j = 0 To 3
                        ' For each relay j, the three patterns give the bare relay, its power and
                        ' its energy, twelve features in all.
                        For i = 0 To sEndNodes.Length - 1
                            Dim sMask As String = sEndNodes(i)
                            sNode = sMask.Replace("#", j.ToString)
                            Dim sPairs() As String
                            Dim obj As New MqttReport

                            With obj
                                .Init()
                                .Source = sHeader & "/" & sNode
                                Dim sTopic1 As String = .Source & "/command"
                                If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                                    .Accept = True
                                    bSet = sTopic = .Source 'flag to setdevicevaluestring
                                    If bSet Then .Payload = sValue
                                    .PluginDevice = 1
                                    ' Only the bare relay index, "0" to "3", is numeric. The
                                    ' power and energy nodes become read-only readings.
                                    If IsNumeric(sNode) Then 'relay
                                        AddToMQTTSendTopicList(sTopic1)
                                        .Topic = sTopic1
                                        .Template = "$$LABEL:"
                                        .StatusType = StatusTypes.Button
                                        .AddVGPNew("off", "", "")
                                        .AddVGPNew("on", "", "")
                                        sPairs = {"off", "on", "overpower"}
                                    Else
                                        .StatusType = StatusTypes.Number
                                        sPairs = {}
                                    End If

                                    nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & j.ToString & "-" & sTypes(i), .Source, sTypes(i), nParent, False)
                                    .Ref = nhref
                                    MQTTReceiveDictionaryAdd(.Source, obj)
                                    AddToMQTTRefDictionary(nhref, .Source)
                                    .Misc = CInt(DEFAULTMISC Or 256)
                                    Database.SaveReceive(obj)
                                    hsCommon.UpdateDeviceProperties(obj, False)
                                    AddGraphic(nhref, iTypes(i), sPairs)
                                    If iDecimals(i) >= 0 Then
                                        Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                                        hs.ClearStatusGraphicsByRef(nhref)
                                        For Each sg As StatusGraphic In sgL
                                            sg.TargetRange.DecimalPlaces = iDecimals(i)
                                            sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                            sg.HasAdditionalData = True
                                            hs.AddStatusGraphicToFeature(nhref, sg)
                                        Next
                                        hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({sHSTypes(i)}))
                                    End If
                                    If bSet Then SetDeviceValueString(obj)
                                End If
                            End With
                        Next
                    Next

                Case "shellyht", "shellyplusht"

                    If ParentDictionary.TryGetValue(sParent, nParent) = False Then nParent = hsCommon.NewParent(sParent)

                    Dim sHeader As String = sParent & "/sensor/"
                    Dim sEndNodes() As String = {"temperature", "humidity", "battery"}
                    Dim iTypes() As Integer = {1, 12, 8}
                    Dim sHSTypes() As String = {" " & Chr(176), " %", " %"}
                    Dim iDecimals() As Integer = {2, 0, 0}
                    ' The plus variant uses colon-separated Sources such as
                    ' parent:temperature.0:tC. It picks tC or tF by gGlobalTempScaleF, adds
                    ' the matching C or F to the suffix, and shows one decimal.
                    If sType = "shellyplusht" Then
                        sHeader = sParent & ":"
                        sEndNodes = {"temperature.0:tF", "humidity.0:rh", "devicepower.0:battery:percent"}
                        If Not gGlobalTempScaleF Then
                            sEndNodes(0) = "temperature.0:tC"
                            ' sHSTypes(0) starts as a space and a degree sign, so appending C
                            ' gives a degree-Celsius suffix. The humidity and battery suffixes
                            ' stay %.
                            sHSTypes(0) &= "C"
                        Else
                            sHSTypes(0) &= "F"
                        End If
                        ' The plus variant shows temperature with 1 decimal instead of 2. Humidity
                        ' and battery keep 0.
                        iDecimals(0) = 1
                    End If
                    For i = 0 To sEndNodes.Length - 1
                        sNode = sEndNodes(i)
                        Dim obj As New MqttReport

                        With obj
                            .Init()
                            .Source = sHeader & sNode
                            If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                                .Accept = True
                                bSet = sTopic = .Source 'flag to setdevicevaluestring
                                If bSet Then .Payload = sValue
                                .PluginDevice = 1
                                .StatusType = StatusTypes.Number
                                nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, .Source, sNode, nParent, False)
                                .Ref = nhref
                                MQTTReceiveDictionaryAdd(.Source, obj)
                                AddToMQTTRefDictionary(nhref, .Source)
                                .Misc = CInt(DEFAULTMISC Or 256)
                                Database.SaveReceive(obj)
                                hsCommon.UpdateDeviceProperties(obj, False)
                                AddGraphic(nhref, iTypes(i), {})

                                Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))
                                ' Every node here goes through the rewrite, so temperature,
                                ' humidity and battery all take their decimals and suffix.
                                hs.ClearStatusGraphicsByRef(nhref)
                                For Each sg As StatusGraphic In sgL

                                    sg.TargetRange.DecimalPlaces = iDecimals(i)
                                    sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                    sg.HasAdditionalData = True

                                    hs.AddStatusGraphicToFeature(nhref, sg)
                                Next
                                hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({sHSTypes(i)}))
                                If bSet Then SetDeviceValueString(obj)
                            End If
                        End With
                    Next

                ' Unknown types get one generic feature per topic, named parent-endnode with
                ' the type label "MQTT", and it is seeded from this message.
                Case Else
                    If ParentDictionary.TryGetValue(sParent, nParent) = False Then nParent = hsCommon.NewParent(sParent)

                    Dim obj As New MqttReport

                    With obj
                        .Init()
                        ' Source is the full message topic, so each distinct topic of an unknown
                        ' type gets its own feature on first sight.
                        .Source = sTopic

                        If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                            .Accept = True
                            .PluginDevice = 1
                            ' The name uses sEndNode. Two topics with the same last segment under
                            ' one root therefore get the same name, though their Sources differ.
                            nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sEndNode, .Source, "MQTT", nParent, False)
                            .Ref = nhref
                            MQTTReceiveDictionaryAdd(.Source, obj)
                            AddToMQTTRefDictionary(nhref, .Source)
                            .Misc = CInt(DEFAULTMISC Or 256)
                            Database.SaveReceive(obj)
                            hsCommon.UpdateDeviceProperties(obj, False)
                            SetDeviceValueString(obj)
                        End If

                    End With

            End Select 'sType

            ' Every creation path ends with True, whether or not any feature was created.
            Return True

        Else

            ' obj is reused as the out target of TryGetValue below, so the instance created
            ' here is replaced on each lookup.
            Dim obj As New MqttReport

            ' Only the listed types are refreshed. Any other type falls through the Select, and
            ' the method returns False.
            Select Case sType

                Case "shellybulb", "shellycolorbulb"
                    Dim sEndNodes() As String = {"ison", "mode", "RGB", "white", "gain", "temp", "brightness", "effect", "has_timer", "timer_started", "timer_duration", "timer_remaining"}
                    ' Every bulb field is looked up under the message topic. On
                    ' parent/color/0/status the twelve keys can match those made by the bulb case.
                    For j = 0 To sEndNodes.Length - 1

                        Dim sKey As String = sTopic & ":" & sEndNodes(j)

                        ' Only keys created by the bulb case match, i.e. the status topic, a
                        ' colon, and the field name.
                        If MQTTReceiveDictionary.TryGetValue(sKey, obj) Then
                            With obj
                                If .Accept = True Then
                                    ' IsDirty, LastDate and Broker are updated before the payload.
                                    ' The report is marked changed, stamped with the current time,
                                    ' and given iBroker as its Broker.
                                    .IsDirty = True
                                    .LastDate = Now
                                    .Broker = iBroker
                                    ' ison goes through IsOnKey instead of a plain payload
                                    ' copy.
                                    If j = 0 Then
                                        IsOnKey(obj)
                                    ElseIf j = 2 Then
                                        .Payload = Right("00" & Hex(GetPayloadListNumber("red")), 2) & Right("00" & Hex(GetPayloadListNumber("green")), 2) & Right("00" & Hex(GetPayloadListNumber("blue")), 2)
                                        SetDeviceValueString(obj)
                                    ElseIf j = 3 Then
                                        ' Unlike creation, no CInt is applied here. 255 still
                                        ' gives 100, but 128 gives the full Double text of 50.196
                                        ' rather than 50.
                                        .Payload = (GetPayloadListNumber("white") * 100 / 255).ToString
                                        SetDeviceValueString(obj)
                                    ElseIf j = 7 Then

                                        ' The reported number is matched against each entry's
                                        ' HSValue. If no entry matches, Payload keeps its
                                        ' previous value before SetDeviceValueString.
                                        Dim iValue As Integer = GetPayloadListNumber(sEndNodes(j))
                                        ' GetVGP returns the report's VGP dictionary, and only its
                                        ' values are searched. The first entry whose HSValue
                                        ' equals the reported number wins.
                                        Dim vgpItems As Dictionary(Of String, MqttAppModule.VGPItem) = .GetVGP
                                        For Each vgpEntry As VGPItem In vgpItems.Values
                                            If vgpEntry.HSValue = iValue Then
                                                .Payload = vgpEntry.MQTTKey

                                                Exit For
                                            End If

                                        Next
                                        SetDeviceValueString(obj)
                                    Else
                                        ' The remaining fields copy the payload field of the same
                                        ' name, such as gain or brightness, as text.
                                        .Payload = GetPayloadList(sEndNodes(j))
                                        SetDeviceValueString(obj)
                                    End If
                                End If
                                ' The report is queued for refresh whether or not Accept is
                                ' set.
                                AddToReceiveRefreshQueue(obj)
                            End With
                        End If

                    Next

                    ' The bulb refresh returns True even when no key matched, for instance on a
                    ' message that is not the status topic.
                    Return True

                Case "shellyrgbw2"

                    ' In color mode every color-side feature is refreshed from this message,
                    ' and the method returns True.
                    If sMode = "color" Then
                        ' power and overpower are refreshed in color mode as well, using the same
                        ' key form as creation, parent/color/0/status:field.
                        Dim sEndNodes() As String = {"ison", "RGB", "white", "gain", "effect", "power", "overpower"}
                        For j = 0 To sEndNodes.Length - 1

                            Dim sKey As String = sTopic & ":" & sEndNodes(j)

                            If MQTTReceiveDictionary.TryGetValue(sKey, obj) Then
                                With obj
                                    If .Accept = True Then
                                        .IsDirty = True
                                        .LastDate = Now
                                        .Broker = iBroker
                                        If j = 0 Then
                                            IsOnKey(obj)
                                        ElseIf j = 1 Then
                                            .Payload = Right("00" & Hex(GetPayloadListNumber("red")), 2) & Right("00" & Hex(GetPayloadListNumber("green")), 2) & Right("00" & Hex(GetPayloadListNumber("blue")), 2)
                                            SetDeviceValueString(obj)
                                        ElseIf j = 2 Then
                                            ' As in the bulb refresh, white is scaled without
                                            ' CInt, so the text can carry decimals.
                                            .Payload = (GetPayloadListNumber("white") * 100 / 255).ToString
                                            SetDeviceValueString(obj)
                                        ElseIf j = 4 Then

                                            ' Same lookup as for bulbs: no matching HSValue
                                            ' leaves the previous Payload in place.
                                            Dim iValue As Integer = GetPayloadListNumber(sEndNodes(j))
                                            Dim vgpItems As Dictionary(Of String, MqttAppModule.VGPItem) = .GetVGP
                                            For Each vgpEntry As VGPItem In vgpItems.Values
                                                If vgpEntry.HSValue = iValue Then
                                                    .Payload = vgpEntry.MQTTKey

                                                    Exit For
                                                End If
                                            Next
                                            SetDeviceValueString(obj)
                                        Else
                                            .Payload = GetPayloadList(sEndNodes(j))
                                            SetDeviceValueString(obj)
                                        End If
                                    End If
                                    AddToReceiveRefreshQueue(obj)
                                End With
                            End If

                        Next
                        Return True
                    End If
                    ' Outside color mode, only a status message is handled, and only its ison
                    ' and brightness fields. Any other end node returns False.
                    If sEndNode = "status" Then
                        ' Only ison and brightness are looked up under the message topic. They
                        ' match the white-channel keys when sTopic is parent/white/N/status.
                        Dim sEndNodes() As String = {"ison", "brightness"}

                        For Each sItem As String In sEndNodes
                            Dim sKey As String = sTopic & ":" & sItem

                            obj = New MqttReport
                            ' When the key is missing, TryGetValue sets obj to Nothing. The
                            ' New on the line above never survives a miss, and the Nothing
                            ' check below relies on that.
                            If MQTTReceiveDictionary.TryGetValue(sKey, obj) Then
                                With obj
                                    .IsDirty = True
                                    .LastDate = Now
                                    .Broker = iBroker
                                    If sItem = "ison" Then
                                        IsOnKey(obj)
                                    Else
                                        .Payload = GetPayloadList(sItem)
                                        SetDeviceValueString(obj)
                                    End If
                                End With
                            End If
                            ' A miss leaves obj as Nothing. Its key is written with Debug.Print
                            ' instead of being queued for refresh.
                            If Not obj Is Nothing Then AddToReceiveRefreshQueue(obj) Else Debug.Print(sKey)

                        Next

                        Return True
                    End If
                    Return False

                Case "shellydimmer", "shellydimmer2", "ShellyVintage"
                    ' Dimmers refresh only from their status message. Other end nodes return
                    ' False.
                    If sEndNode = "status" Then
                        ' ramprate is not in this list, so after creation it is never refreshed
                        ' from the status message.
                        Dim sEndNodes() As String = {"mode", "has_timer", "timer_started", "timer_duration", "timer_remaining", "ison", "brightness"}

                        For Each sItem As String In sEndNodes
                            Dim sKey As String = sTopic & ":" & sItem

                            obj = New MqttReport
                            If MQTTReceiveDictionary.TryGetValue(sKey, obj) Then
                                With obj
                                    .IsDirty = True
                                    .LastDate = Now
                                    .Broker = iBroker
                                    If sItem = "ison" Then
                                        ' ison goes through IsOnKey, while the other six fields
                                        ' copy their payload text and push it with
                                        ' SetDeviceValueString.
                                        IsOnKey(obj)
                                    Else
                                        .Payload = GetPayloadList(sItem)
                                        SetDeviceValueString(obj)
                                    End If
                                End With
                            End If
                            If Not obj Is Nothing Then AddToReceiveRefreshQueue(obj) Else Debug.Print(sKey)

                        Next
                        Return True
                    End If

                    Return False

                Case "shellypro3em"
                    ' For pro3em, an mqtt:connected field is treated as an availability
                    ' message through HandleLWT, just like an "online" end node.
                    If PayloadList.ContainsKey("mqtt:connected") Then
                        ' sPayload is not local to this method, so it keeps the connected field's
                        ' text after HandleLWT returns.
                        sPayload = PayloadList("mqtt:connected")
                        HandleLWT("")
                    End If

                ' On these types, add-on features are created lazily, the first time their key
                ' shows up in a payload. Keys already in MQTTReceiveDictionary are left alone.
                Case "shellyplus1pm", "shellyplus2pm", "shellyplus2", "shellyplus1", "shellypro4", "shellypro4pm", "shellypro1", "shellypro1pm", "shellypro2", "shellypro2pm", "shellyplusi4", "shellypro3", "shellypro3pm"

                    ' sHSTypes here is a single letter, F or C, chosen by gGlobalTempScaleF. It
                    ' builds both the temperature keys and their suffixes.
                    Dim sHSTypes As String
                    If gGlobalTempScaleF Then sHSTypes = "F" Else sHSTypes = "C"
                    ' The temperature keys follow the scale setting. With Celsius the first is
                    ' "temperature.100:tC", so a tF field from the same probe is ignored.
                    Dim sEndNodes() As String = {"temperature.100:t" & sHSTypes, "temperature.101:t" & sHSTypes, "temperature.102:t" & sHSTypes, "temperature.103:t" & sHSTypes, "temperature.104:t" & sHSTypes, "humidity.100:humidity", "input.100:percent", "input.100:state", "input.101:percent", "input.101:state", "voltmeter.100:voltage"}
                    ' Each key is tested against PayloadList first, so only add-on fields present
                    ' in this message are considered, for example voltmeter.100:voltage.
                    For i = 0 To sEndNodes.Length - 1
                        If PayloadList.ContainsKey(sEndNodes(i)) = False Then Continue For

                        ' sKey joins the root and the field with a colon, for example
                        ' sParent:humidity.100:humidity, the same form the creation case uses for
                        ' Sources.
                        Dim sKey As String = sParent & ":" & sEndNodes(i)

                        If Not MQTTReceiveDictionary.ContainsKey(sKey) Then
                            ' The Else branch is reached only when ParentDictionary already
                            ' holds sParent, so this indexer lookup does not miss.
                            nParent = ParentDictionary(sParent)
                            sValue = PayloadList(sEndNodes(i))

                            ' iHSTypes, sHSTypes1 and iDecimals are parallel to sEndNodes.
                            ' Type 5, used for the two input states, maps false and true to
                            ' off and on.
                            Dim iHSTypes() As Integer = {1, 1, 1, 1, 1, 12, 27, 5, 27, 5, 27}
                            Dim sHSTypes1() As String = {" " & Chr(176) & sHSTypes, " " & Chr(176) & sHSTypes, " " & Chr(176) & sHSTypes, " " & Chr(176) & sHSTypes, " " & Chr(176) & sHSTypes, " %", " %", "", " %", "", " V"}
                            Dim iDecimals() As Integer = {2, 2, 2, 2, 2, 0, 2, 0, 2, 0, 2}
                            ' sPairs has two slots. Numeric fields pass two empty labels to
                            ' AddGraphic, and the two input states pass off and on.
                            Dim sPairs(1) As String
                            sNode = sEndNodes(i)

                            Dim obj1 As New MqttReport
                            With obj1
                                .Init()
                                .Source = sKey
                                If MQTTReceiveDictionary.ContainsKey(.Source) = False Then
                                    .Accept = True
                                    .Payload = sValue
                                    .PluginDevice = 1
                                    If iHSTypes(i) = 5 Then
                                        .StatusType = StatusTypes.Button
                                        .AddVGPNew("false", "off", "")
                                        .AddVGPNew("true", "on", "")
                                        sPairs(0) = "off"
                                        sPairs(1) = "on"
                                    Else
                                        .StatusType = StatusTypes.Number
                                        sPairs(0) = ""
                                        sPairs(1) = ""
                                    End If
                                    ' The device is named sParent-field, for example
                                    ' sParent-input.101:percent, and the field is the type label.
                                    nhref = hsCommon.UseNextVirtualDevice(sParent & "-" & sNode, .Source, sNode, nParent, False)
                                    .Ref = nhref
                                    MQTTReceiveDictionaryAdd(.Source, obj1)
                                    AddToMQTTRefDictionary(nhref, .Source)
                                    .Misc = CInt(DEFAULTMISC Or 256)
                                    Database.SaveReceive(obj1)
                                    hsCommon.UpdateDeviceProperties(obj1, False)
                                    AddGraphic(nhref, iHSTypes(i), sPairs)

                                    Dim sgL As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(nhref, EProperty.StatusGraphics), List(Of StatusGraphic))

                                    hs.ClearStatusGraphicsByRef(nhref)
                                    For Each sg As StatusGraphic In sgL
                                        ' Every add-on field is rewritten: temperatures, input
                                        ' percents and voltage with 2 decimals, humidity and input
                                        ' states with 0.
                                        sg.TargetRange.DecimalPlaces = iDecimals(i)
                                        sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                                        sg.HasAdditionalData = True
                                        hs.AddStatusGraphicToFeature(nhref, sg)
                                    Next
                                    hs.UpdatePropertyByRef(nhref, EProperty.Suffix, New List(Of String)({sHSTypes1(i)}))

                                    ' The new feature is seeded from this message straight away,
                                    ' since its key was just found in PayloadList.
                                    SetDeviceValueString(obj1)
                                End If

                            End With
                        End If
                    Next

            End Select
        End If

        ' Refresh cases that do not return earlier end here with False, including pro3em and
        ' the plus/pro types.
        Return False

    End Function

End Class
