' Turns parsed Shelly MQTT payloads into HomeSeer features and turns feature commands back into
' Shelly JSON commands. Incoming values are read from PayloadList, which maps payload keys to
' strings. Features are created once per topic and registered in MQTTReceiveDictionary (topic to
' report) and MQTTReceiveRefDictionary (feature ref to topics), so later messages and commands can
' find them. Light commands are built from the shared iBulbStatus array, whose slot meanings
' differ per template, so it must be filled for the right device kind before a Send…Command or
' template call. Several methods read or overwrite the shared fields sTopic, sPayload and
' sEndNode, so call order matters.
Imports System.Web
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports HomeSeer.Jui.Types
Imports HomeSeer.Jui.Views
Imports HomeSeer.PluginSdk.Devices.Identification
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls

Partial Public Class Shelly

    ''' <summary>
    ''' Stores the "ison" value on the report. When the ref maps to exactly two topics (a switch
    ''' plus a dimmer) and the report is accepted, the sibling ":brightness" report gets the numeric
    ''' brightness. The dimmer feature shows the state while the light is on, and the switch feature
    ''' shows it otherwise.
    ''' </summary>
    Private Sub IsOnKey(oMQTT As MqttReport)
        Dim sKeys() As String
        sKeys = MQTTReceiveRefDictionary(oMQTT.Ref)

        Dim sStatus As String = GetPayloadList("ison")
        oMQTT.Payload = sStatus

        If (sKeys.Length = 2 AndAlso oMQTT.Accept = True) Then
            Dim oMQTTDim As New MqttReport
            Dim sDimTopic As String = sTopic & ":brightness"
            If (MQTTReceiveDictionary.TryGetValue(sDimTopic, oMQTTDim)) Then
                ' CDbl then CStr normalises the number, for example "050" becomes "50". The
                ' payload is expected to carry a numeric brightness whenever the brightness topic
                ' is registered.
                Dim sDim As String = CStr(CDbl(GetPayloadList("brightness")))
                oMQTTDim.Payload = sDim
                oMQTTDim.IsDirty = True
            End If
            If (sStatus = "true") Then
                SetDeviceValueString(oMQTTDim)
            Else
                SetDeviceValueString(oMQTT)
            End If
        Else
            SetDeviceValueString(oMQTT)
        End If
    End Sub

    ''' <summary>
    ''' Maps the MQTT strings to HomeSeer values: "false" becomes -2 with the label "off", and
    ''' "true" becomes -3 with the label "on".
    ''' </summary>
    Private Sub OffOnVGP(oMQTT As MqttReport)
        Dim oVGP As New VGPItem
        With oVGP
            .HSControl = "off"
            .HSStatus = "off"
            .HSValue = -2
            .MQTTKey = "false"
        End With
        oMQTT.AddVGP(oVGP)

        Dim oVGP01 As New VGPItem
        With oVGP01
            .HSControl = "on"
            .HSStatus = "on"
            .HSValue = -3
            .MQTTKey = "true"
        End With
        oMQTT.AddVGP(oVGP01)
    End Sub

    ''' <summary>
    ''' Registers the same false/off and true/on pairs through AddVGPNew, which assigns the values
    ''' itself.
    ''' </summary>
    Private Sub OffOnVGP01(oMQTT As MqttReport)
        With oMQTT
            .AddVGPNew("false", "off", "off")
            .AddVGPNew("true", "on", "on")
        End With
    End Sub

    ''' <summary>
    ''' Creates the ADC voltage feature under the given parent the first time the topic is seen. A
    ''' later call for the same room does nothing.
    ''' </summary>
    Private Sub AddADC(sRoomName As String, ByVal iParentRef As Integer)
        Dim oMQTT As New MqttReport
        Dim sEndNode As String = "adc"

        ' Overwrites the shared sTopic field, so any caller that relies on sTopic sees the ADC
        ' topic afterwards.
        sTopic = sRoomName & "/" & sEndNode & "/0"
        With oMQTT
            .Init()
            .Source = sTopic
            If (MQTTReceiveDictionary.ContainsKey(.Source) = False) Then
                Dim iMisc As Integer
                iMisc = 0
                .Accept = True
                .Payload = ""
                .PluginDevice = 1
                .Topic = ""
                .Template = ""
                .StatusType = StatusTypes.Number

                ' UseNextVirtualDevice supplies the feature ref. Registering it in both
                ' dictionaries lets inbound messages (looked up by topic) and commands (looked up
                ' by ref) reach this report.
                Dim iRef As Integer = UseNextVirtualDevice(sRoomName & "-" & sEndNode, sTopic, sEndNode, iParentRef, False)
                .Ref = iRef

                MQTTReceiveDictionaryAdd(.Source, oMQTT)
                AddToMQTTRefDictionary(iRef, .Source)
                .Misc = DEFAULTMISC Or EnumMisc.ShowValues

                SaveReceive(oMQTT)
                UpdateDeviceProperties(oMQTT, False)
                ShellyModule.AddGraphic(iRef, ENERGYICON, {})

                ' Rebuilds every status graphic with two decimals and the additional-data token as
                ' suffix. Clearing first keeps the re-added graphics from doubling up.
                Dim lGraphics As List(Of StatusGraphic) = hs.GetPropertyByRef(iRef, EProperty.StatusGraphics)
                hs.ClearStatusGraphicsByRef(iRef)
                For Each sg As StatusGraphic In lGraphics
                    sg.TargetRange.DecimalPlaces = 2
                    sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                    sg.HasAdditionalData = True
                    hs.AddStatusGraphicToFeature(iRef, sg)
                Next
                ' Entry 0 of the additional status data replaces token 0, so a reading of 3.14159
                ' displays as "3.14 V".
                hs.UpdatePropertyByRef(iRef, EProperty.AdditionalStatusData, New List(Of String)(New String() {" V"}))

                SetDeviceValueString(oMQTT)
            End If
        End With
    End Sub


    ''' <summary>
    ''' Creates all seven external sensor features at once. The parallel arrays are indexed
    ''' together: index i gives the end node, graphic type, decimals and unit. Only the feature
    ''' whose end node equals the current message's end node receives sValue and a device value. The
    ''' others are created empty.
    ''' </summary>
    Private Sub AddExternalSensor(sRoomName As String, iParentRef As Integer, sValue As String)
        Dim sEndNode As String

        ' Temperature entries use graphic type 1 with one decimal. Humidity (index 6) uses type 12
        ' with no decimals.
        Dim iSPType() As Integer = {1, 1, 1, 1, 1, 1, 12}
        Dim iDP() As Integer = {1, 1, 1, 1, 1, 1, 0}
        Dim sEndNodes() As String = {"ext_temperature/0", "ext_temperature/1", "ext_temperature/2", "ext_temperature_f/0", "ext_temperature_f/1", _
                                     "ext_temperature_f/2", "ext_humidity/0"}
        Dim sSuffix() As String = {" " & Chr(176) & "C", " " & Chr(176) & "C", " " & Chr(176) & "C", " " & Chr(176) & "F", " " & Chr(176) & "F", " " & Chr(176) & "F", " %"}
        Dim iEndNodes As Integer = sEndNodes.Length - 1
        Dim i As Integer
        For i = 0 To iEndNodes
            Dim oMQTT As New MqttReport
            sEndNode = sEndNodes(i)

            With oMQTT
                .Init()
                .Source = sRoomName & "/" & sEndNode
                If (MQTTReceiveDictionary.ContainsKey(.Source) = False) Then
                    .Accept = True
                    .Topic = ""
                    .StatusType = StatusTypes.Number

                    ' Me.sEndNode (the end node of the message being handled) is needed because
                    ' the local sEndNode shadows the field. For example, "ext_temperature/1"
                    ' selects index 1, shown as one decimal with " °C".
                    If (Me.sEndNode = sEndNode) Then
                        .Payload = sValue
                    End If

                    .PluginDevice = 1
                    .Template = ""
                    ' The name is the room joined directly to the end node with "/" replaced by
                    ' "-", for example "kitchen" gives "kitchenext_temperature-1".
                    Dim iRef As Integer = UseNextVirtualDevice(sRoomName & Replace(sEndNode, "/", "-"), .Source, sEndNode, iParentRef, False)
                    .Ref = iRef

                    MQTTReceiveDictionaryAdd(.Source, oMQTT)
                    AddToMQTTRefDictionary(iRef, .Source)
                    .Misc = DEFAULTMISC Or EnumMisc.ShowValues

                    SaveReceive(oMQTT)
                    UpdateDeviceProperties(oMQTT, False)
                    ShellyModule.AddGraphic(iRef, iSPType(i), {})

                    Dim lGraphics As List(Of StatusGraphic) = hs.GetPropertyByRef(iRef, EProperty.StatusGraphics)
                    hs.ClearStatusGraphicsByRef(iRef)
                    For Each sg As StatusGraphic In lGraphics
                        sg.TargetRange.DecimalPlaces = iDP(i)
                        sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                        sg.HasAdditionalData = True
                        hs.AddStatusGraphicToFeature(iRef, sg)
                    Next
                    hs.UpdatePropertyByRef(iRef, EProperty.AdditionalStatusData, New List(Of String)(New String() {sSuffix(i)}))

                    If (Me.sEndNode = sEndNode) Then
                        SetDeviceValueString(oMQTT)
                    End If
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Adds three buttons to a roller feature: close sends 0, open sends 1 and stop sends 2. Stop
    ''' is tagged with the same Off control use as close.
    ''' </summary>
    Private Sub RollerButtons(iChildRef As Integer)
        Dim sc As New StatusControl(EControlType.Button) With {
                    .ControlUse = EControlUse.Off,
                    .IsRange = False,
                    .TargetValue = 0,
                    .Label = "close"
                    }
        hs.AddStatusControlToFeature(iChildRef, sc)

        sc = New StatusControl(EControlType.Button) With {
                    .ControlUse = EControlUse.On,
                    .IsRange = False,
                    .TargetValue = 1,
                    .Label = "open"
                    }
        hs.AddStatusControlToFeature(iChildRef, sc)

        sc = New StatusControl(EControlType.Button) With {
                    .ControlUse = EControlUse.Off,
                    .IsRange = False,
                    .TargetValue = 2,
                    .Label = "stop"
                    }
        hs.AddStatusControlToFeature(iChildRef, sc)
    End Sub

    ''' <summary>
    ''' Returns the raw string for the key, or "" when the key is absent.
    ''' </summary>
    Private Function GetPayloadList(sKey As String) As String
        Dim sPayload As String = ""
        If (PayloadList.TryGetValue(sKey, sPayload) = True) Then
            Return sPayload
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Converts a key to 1 only for the exact, case-sensitive strings "on", "true" or "1". Any
    ''' other value, or a missing key, gives 0.
    ''' </summary>
    Private Function GetPayloadListValue(sKey As String) As Integer
        Dim sPayload As String = ""
        If (PayloadList.TryGetValue(sKey, sPayload) = True) Then
            If (sPayload = "on" OrElse sPayload = "true" OrElse sPayload = "1") Then
                Return 1
            End If
        End If

        Return 0
    End Function

    Private Function GetPayloadListNumber(sKey As String) As Integer
        Dim sPayload As String = ""
        If (PayloadList.TryGetValue(sKey, sPayload) = True) Then
            If IsNumeric(sPayload) Then
                ' CInt rounds half to even, so "2.5" gives 2 and "3.5" gives 4.
                Return CInt(sPayload)
            End If
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Uses only the last six characters, so a leading "#" is ignored. "#FF8000" gives
    ''' 255&lt;&lt;16 + 128&lt;&lt;8 + 0 = 16744448. Input shorter than six characters gives 0.
    ''' Those six characters must be hex digits, or Convert.ToInt32 throws.
    ''' </summary>
    Private Function RGBtoInteger(sRGB As String) As Integer
        Dim iNoRGB As Integer = sRGB.Length
        If (sRGB.Length >= 6) Then
            Dim rr As Integer = Convert.ToInt32(sRGB.Substring(iNoRGB - 6, 2), 16)
            Dim gg As Integer = Convert.ToInt32(sRGB.Substring(iNoRGB - 4, 2), 16)
            Dim bb As Integer = Convert.ToInt32(sRGB.Substring(iNoRGB - 2, 2), 16)

            Return (rr << 16) + (gg << 8) + bb
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Sends a full bulb command to the first topic registered for the ref, which therefore must be
    ''' registered. The template's #1 placeholder is filled with iBulbStatus(4) (gain) and #2 with
    ''' iBulbStatus(6) (brightness).
    ''' </summary>
    Private Sub SendBulbCommand(iRef As Integer)
        Dim sTemplate As String = BulbTemplate()
        Dim oMQTT As New MqttReport

        If (MQTTReceiveDictionary.TryGetValue(MQTTReceiveRefDictionary(iRef)(0), oMQTT)) Then
            CommandControllableDevice(oMQTT, sTemplate.Replace("#1", iBulbStatus(4).ToString).Replace("#2", iBulbStatus(6).ToString), 0)
        End If
    End Sub

    ''' <summary>
    ''' Slot layout: iBulbStatus 0 is on/off, 1 is the mode (0 for colour, otherwise white), 2 is
    ''' packed RGB, 3 is white percent, 4 is gain, 5 is temp, 6 is brightness, 7 is effect and 8 is
    ''' transition. The JSON parts are joined in array order, so "turn" appears near the end.
    ''' </summary>
    Private Function BulbTemplate() As String
        ' Parts 0 to 8 are filled, one for each of the nine entries of iBulbStatus.
        Dim sBulbTemplate(iBulbStatus.Length - 1) As String
        If (iBulbStatus(0) = 0) Then
            sBulbTemplate(7) = "off"
        Else
            sBulbTemplate(7) = "on"
        End If
        sBulbTemplate(7) = """turn"":""" & sBulbTemplate(7) & """"
        If (iBulbStatus(1) = 0) Then
            sBulbTemplate(0) = "color"
        Else
            sBulbTemplate(0) = "white"
        End If
        sBulbTemplate(0) = """mode"":""" & sBulbTemplate(0) & """"

        ' Unpacks the integer that RGBtoInteger builds: 16744448 yields red 255, green 128 and
        ' blue 0.
        Dim iBlue As Integer = iBulbStatus(2) And &HFF
        Dim iGreen As Integer = (iBulbStatus(2) >> 8) And &HFF
        Dim iRed As Integer = (iBulbStatus(2) >> 16)
        sBulbTemplate(1) = """red"":" & iRed.ToString & ",""green"":" & iGreen.ToString & ",""blue"":" & iBlue.ToString

        ' Scales a 0–100 percent to 0–255. The "/" operator gives a Double, and Math.Round rounds
        ' half to even, so 50 becomes 127.5 and then 128.
        sBulbTemplate(2) = """white"":" & Math.Round((iBulbStatus(3) * 255) / 100, 0).ToString

        ' Gain and brightness stay as placeholders, filled in later by the caller.
        sBulbTemplate(3) = """gain"":#1"

        sBulbTemplate(4) = """temp"":" & iBulbStatus(5).ToString

        sBulbTemplate(5) = """brightness"":#2"

        sBulbTemplate(6) = """effect"":" & iBulbStatus(7).ToString

        sBulbTemplate(8) = """transition"":" & iBulbStatus(8).ToString

        '{"mode":"color","red":254,"green":254,"blue":254,"white":50,"gain":#1,"temp":50,"brightness":#2,"effect":0,"turn":"on","transition":5}
        Return "{" & Join(sBulbTemplate, ",") & "}"
    End Function

    ''' <summary>
    ''' Duo layout: iBulbStatus 0 is on/off, 1 is brightness (filled into #1 by SendDuoCommand), 2
    ''' is white and 3 is temp.
    ''' </summary>
    Private Function DuoTemplate() As String
        Dim sTemplate(3) As String
        If (iBulbStatus(0) = 0) Then
            sTemplate(0) = "off"
        Else
            sTemplate(0) = "on"
        End If
        sTemplate(0) = """turn"":""" & sTemplate(0) & """"

        sTemplate(1) = """brightness"":#1"

        sTemplate(2) = """white"":" & iBulbStatus(2).ToString

        sTemplate(3) = """temp"":" & iBulbStatus(3).ToString

        '{"turn":"on","white":100,"temp":0,"brightness":100}
        Return "{" & Join(sTemplate, ",") & "}"
    End Function

    ''' <summary>
    ''' Fills #1 with iBulbStatus(1) and sends the command to the ref's first registered topic.
    ''' </summary>
    Private Sub SendDuoCommand(iRef As Integer)
        Dim sTemplate As String = DuoTemplate()
        Dim oMQTT As New MqttReport

        If (MQTTReceiveDictionary.TryGetValue(MQTTReceiveRefDictionary(iRef)(0), oMQTT)) Then
            CommandControllableDevice(oMQTT, sTemplate.Replace("#1", iBulbStatus(1).ToString), 0)
        End If
    End Sub

    ''' <summary>
    ''' Fills #1 with the brightness in iBulbStatus(1), which WhiteControl sets before calling.
    ''' </summary>
    Private Sub SendWhiteCommand(iRef As Integer)
        Dim sTemplate As String = WhiteTemplate()
        Dim oMQTT As New MqttReport

        If (MQTTReceiveDictionary.TryGetValue(MQTTReceiveRefDictionary(iRef)(0), oMQTT)) Then
            CommandControllableDevice(oMQTT, sTemplate.Replace("#1", iBulbStatus(1).ToString), 0)
        End If
    End Sub

    ''' <summary>
    ''' Builds only the turn and brightness parts from iBulbStatus. The #1 placeholder is left in
    ''' place so either SendWhiteCommand or a RampTimer can fill it.
    ''' </summary>
    Private Function WhiteTemplate() As String
        Dim sTemplate(iWhiteStatus.Length - 2) As String
        If (iBulbStatus(0) = 0) Then
            sTemplate(0) = "off"
        Else
            sTemplate(0) = "on"
        End If
        sTemplate(0) = """turn"":""" & sTemplate(0) & """"

        sTemplate(1) = """brightness"":#1"

        '{"turn":"on","brightness":100}
        Return "{" & Join(sTemplate, ",") & "}"
    End Function

    ''' <summary>
    ''' Fills the gain placeholder with iBulbStatus(3).
    ''' </summary>
    Private Sub SendRGBW2Command(iRef As Integer)
        Dim sTemplate As String = RGBW2Template()
        Dim oMQTT As New MqttReport

        If (MQTTReceiveDictionary.TryGetValue(MQTTReceiveRefDictionary(iRef)(0), oMQTT)) Then
            CommandControllableDevice(oMQTT, sTemplate.Replace("#1", iBulbStatus(3).ToString), 0)
        End If
    End Sub

    ''' <summary>
    ''' RGBW2 layout: iBulbStatus 0 is on/off, 1 is packed RGB, 2 is white percent, 3 is gain (#1)
    ''' and 4 is effect.
    ''' </summary>
    Private Function RGBW2Template() As String
        'ison true
        'turn on
        'mode color
        'red 0
        'green 51
        'blue 204
        'white 0
        'gain 18
        'effect int Color transition effect: 0 = Off(Default); 1 = Meteor Shower; 2 = Gradual Change; 3 = Flash.


        Dim sTemplate(iRGBW2Status.Length - 2) As String
        If (iBulbStatus(0) = 0) Then
            sTemplate(0) = "off"
        Else
            sTemplate(0) = "on"
        End If
        sTemplate(0) = """turn"":""" & sTemplate(0) & """"

        ' Uses the same unpacking as BulbTemplate, here reading slot 1.
        Dim iBlue As Integer = iBulbStatus(1) And &HFF
        Dim iGreen As Integer = (iBulbStatus(1) >> 8) And &HFF
        Dim iRed As Integer = (iBulbStatus(1) >> 16)
        sTemplate(1) = """red"":" & iRed.ToString & ",""green"":" & iGreen.ToString & ",""blue"":" & iBlue.ToString

        ' Slot 2 is a white percent scaled to 0–255. For example, 100 gives 255.
        sTemplate(2) = """white"":" & Math.Round((iBulbStatus(2) * 255) / 100, 0).ToString

        sTemplate(3) = """gain"":#1"

        sTemplate(4) = """effect"":" & iBulbStatus(4).ToString

        '{"turn":"on","red":254,"green":254,"blue":254,"white":50,"gain":100,"effect":0}
        Return "{" & Join(sTemplate, ",") & "}"
    End Function


    ''' <summary>
    ''' Processes an announce payload that contains an "id". Every non-id key is stored under the
    ''' topic "sTopic/id:key", and an accepted existing feature is updated. Ids that mark offline
    ''' devices, or ids starting with "shellyht", are then turned into an online/offline message and
    ''' passed to HandleLWT. The raw id is returned only when other keys were present, and ""
    ''' otherwise.
    ''' </summary>
    Private Function UpdateAnnounce() As String
        Dim sLWT As String = ""
        Dim sId As String = GetPayloadList("id")
        If (sId = "") Then
            Return sLWT
        End If

        Dim bHasLWT As Boolean
        Dim sLWTSuffix As String = "-Offline"
        Dim sLWTValue As String = ""
        Dim iLWTSuffix As Integer = sLWTSuffix.Length
        ' An id such as "dev1-Offline" is reduced to "dev1" and gives the value "false". The id
        ' must be longer than the eight-character suffix.
        If (sId.Length > iLWTSuffix AndAlso sId.Substring(sId.Length - iLWTSuffix, iLWTSuffix) = sLWTSuffix) Then
            bHasLWT = True
            sLWTValue = "false"
            sId = sId.Substring(0, sId.Length - iLWTSuffix)
        Else
            If (sId.Length > 7 AndAlso sId.StartsWith("shellyht")) Then
                bHasLWT = True
                sLWTValue = "true"
            Else
                bHasLWT = False
            End If
        End If

        ' A payload holding only "id" skips key storage and history handling entirely.
        If (PayloadList.Count > 1) Then
            ' This local sTopic shadows the field, so Me.sTopic is used to build it.
            Dim sTopic As String = Me.sTopic & "/" & sId
            If (MQTTReceiveDictionary.ContainsKey(sTopic) = False) Then
                Dim oMQTT As New MqttReport
                With oMQTT
                    .Init()
                    .PluginDevice = 2
                    .Source = sTopic
                    .Broker = iBroker
                End With
                MQTTReceiveDictionaryAdd(sTopic, oMQTT)
                SaveReceive(oMQTT)
            End If

            ' bDirty records whether any accepted feature was updated. It decides whether the
            ' message is kept when only accepted history is retained.
            Dim bDirty As Boolean = False
            For Each kvKey As KeyValuePair(Of String, String) In PayloadList
                If ("id" <> kvKey.Key) Then
                    Dim sStatusTopic As String = sTopic & ":" & kvKey.Key
                    Dim oMQTTStatus As New MqttReport
                    If (MQTTReceiveDictionary.TryGetValue(sStatusTopic, oMQTTStatus)) Then
                        oMQTTStatus.Payload = kvKey.Value
                        If (oMQTTStatus.Accept = True) Then
                            SetDeviceValueString(oMQTTStatus)
                            bDirty = True
                        End If
                    Else
                        ' Unknown keys are recorded with their payload as non-accepted entries,
                        ' without setting any device value.
                        oMQTTStatus = New MqttReport
                        With oMQTTStatus
                            .Init()
                            .Payload = kvKey.Value
                            .PluginDevice = 1
                            .Source = sStatusTopic
                            MQTTReceiveDictionaryAdd(.Source, oMQTTStatus)
                            SaveReceive(oMQTTStatus)
                        End With
                    End If
                Else
                    ' Keeps the original id value, including any "-Offline" suffix, as the return
                    ' value.
                    sLWT = kvKey.Value
                End If
            Next
            ' Receives the local id topic but the field sPayload, which is still the original
            ' message body.
            ManageNewMessage(sTopic, sPayload, bDirty, gRetainSubscribeHistory OrElse (gRetainAcceptedSubscribeHistory AndAlso bDirty))
        End If

        ' Rewrites the shared message fields so HandleLWT sees what looks like a
        ' "shellies/<id>/online" message. PayloadList is cleared here, so this must run after the
        ' loop above.
        If (bHasLWT = True) Then
            Me.sTopic = "shellies/" & sId & "/online"
            Me.sPayload = sLWTValue
            sSubtopic = sId
            PayloadList.Clear()
            PayloadList.Add("notJSON", sLWTValue)
            HandleLWT()
        End If
        Return sLWT
    End Function

    ''' <summary>
    ''' Makes sure the common "shellies/shellies-Online" parent exists, then shows Online or Offline
    ''' on the feature for sLWTTopic. A feature whose HomeSeer device was deleted is dropped and
    ''' created again. A non-empty argument overrides sPayload, and only "true" counts as Online.
    ''' </summary>
    Public Sub HandleLWT(Optional sLWTstatus As String = "")

        Dim sParentTopic As String = "shellies/shellies-Online"
        Dim iParentRef As Integer
        Dim oMQTT As New MqttReport

        If (ParentDictionary.TryGetValue(sParentTopic, iParentRef) = False) Then
            iParentRef = NewParent(sParentTopic)
        Else
            ' A ref can still be in ParentDictionary after its device was removed in HomeSeer, so
            ' the parent is rebuilt.
            If (hs.DoesRefExist(iParentRef) = False) Then
                ParentDictionary.Remove(sParentTopic)
                iParentRef = NewParent(sParentTopic)
            End If
        End If

        If (sLWTstatus <> "") Then
            sPayload = sLWTstatus
        End If

        Dim sStatus As String
        If (sPayload = "true") Then
            sStatus = "Online"
        Else
            sStatus = "Offline"
        End If

        Dim bCreateNew As Boolean = True

        If (MQTTReceiveDictionary.TryGetValue(sLWTTopic, oMQTT) = True) Then
            oMQTT.Payload = sStatus
            Dim iRef As Integer = oMQTT.Ref
            If (hs.DoesRefExist(iRef)) Then
                bCreateNew = False
                SetDeviceValueString(oMQTT)
            Else
                ' Removes the stale ref and topic entries so that the recreated feature can
                ' register under the same topic.
                If (MQTTReceiveRefDictionary.ContainsKey(iRef) = True) Then
                    MQTTReceiveRefDictionary.Remove(iRef)
                End If
                MQTTReceiveDictionaryRemove(sLWTTopic)
            End If
        End If

        If (bCreateNew = True) Then

            oMQTT = New MqttReport
            With oMQTT
                .Init()
                .Accept = True
                .Payload = sStatus
                .PluginDevice = 1
                .Source = sLWTTopic
                .Topic = ""
                .Template = ""
                .StatusType = StatusTypes.Button
                ' The two status strings become the feature's values, so the Payload "Online" or
                ' "Offline" selects one of them.
                .AddVGPNew("Offline", "", "")
                .AddVGPNew("Online", "", "")
                .Misc = DEFAULTMISC Or EnumMisc.ShowValues

                ' The name comes from the LWT topic: "shellies/dev1/online" becomes
                ' "shellies/dev1-Online".
                Dim iRef As Integer = UseNextVirtualDevice(sLWTTopic.Replace("/online", "-Online"), .Source, "shellies-Online", iParentRef, False)
                .Ref = iRef

                MQTTReceiveDictionaryAdd(.Source, oMQTT)
                AddToMQTTRefDictionary(iRef, .Source)
                SaveReceive(oMQTT)
                UpdateDeviceProperties(oMQTT, False)
                SetDeviceValueString(oMQTT)
                ' Removed before Add because Dictionary.Add throws on an existing key. The stored
                ' time marks when this status feature was created.
                If (ShellyLWTDictionary.ContainsKey(sLWTTopic)) Then
                    ShellyLWTDictionary.Remove(sLWTTopic)
                End If
                ShellyLWTDictionary.Add(sLWTTopic, Now)
            End With
        End If
    End Sub


    ''' <summary>
    ''' Handles on/off and brightness commands for refs that map to exactly two topics, publishing
    ''' one combined turn-and-level JSON command. Returns True after the first publish. Returns
    ''' False when the ref is unknown, no matching key exists or the broker has no client.
    ''' </summary>
    Private Function BrightnessOnOff(iRef As Integer, sValue As String, sBrightnessKey As String) As Boolean
        If Not (MQTTReceiveRefDictionary.ContainsKey(iRef)) Then
            Return False
        End If
        Dim sKeys() As String = MQTTReceiveRefDictionary(iRef)

        For Each sKey As String In sKeys
            Dim iColon As Integer = InStr(sKey, ":")
            Dim sTopic As String = sKey.Substring(0, iColon)
            Dim sControlType As String() = Me.sEndNode.Split(":"c)
            Dim iValue As Integer = 0
            Dim bIsNumeric As Boolean = False
            If (IsNumeric(sValue)) Then
                iValue = CInt(sValue)
            End If
            Dim bFirstKey As Boolean = True

            Dim oMQTT As New MqttReport
            If (MQTTReceiveDictionary.TryGetValue(sKey, oMQTT)) Then
                Dim sControlKeys() As String = {"ison", sBrightnessKey, "ramprate"}

                If (sKeys.Length = 2) Then
                    If (sKey.EndsWith(sBrightnessKey) OrElse sKey.EndsWith("ison")) Then
                        Dim sKeyTopic As String
                        Dim sStatus As String
                        ' Treated as off: "off" or "false" in any case, the literal "(value)%", or
                        ' a negative number. Anything else, including non-numeric "on", counts as
                        ' on.
                        If (sValue.ToLower = "off" OrElse sValue.ToLower = "false" OrElse sValue = "(value)%" OrElse iValue < 0 _
                            ) Then
                            sStatus = "off"
                        Else
                            sStatus = "on"
                        End If
                        ' Whichever key is hit, the brightness report is used, because it holds
                        ' the topic to publish to.
                        If (sKey.EndsWith("ison")) Then
                            sKeyTopic = Replace(sKey, "ison", sBrightnessKey)
                        Else
                            sKeyTopic = sKey
                        End If

                        Dim oMQTTBrightness As New MqttReport
                        If (MQTTReceiveDictionary.TryGetValue(sKeyTopic, oMQTTBrightness)) Then
                            Dim sTemplate As String
                            Dim sPercent As String
                            ' Non-numeric or negative input keeps the stored level. For example,
                            ' "off" with a stored "75" gives {"turn":"off","brightness":75}, while
                            ' "40" gives {"turn":"on","brightness":40}.
                            If (IsNumeric(sValue) = False OrElse iValue < 0) Then
                                sPercent = oMQTTBrightness.Payload
                            Else
                                sPercent = sValue
                            End If

                            If (sBrightnessKey = "gain") Then
                                sTemplate = Replace(RGBW2Template(), "#1", sPercent)
                            Else
                                ' For the gain key the full RGBW2 command is built from the
                                ' current iBulbStatus, with the level in #1.
                                sTemplate = "{""turn"":""" & sStatus & """,""" & sBrightnessKey & """:" & sPercent & "}"
                            End If

                            If (oMQTTClient(oMQTTBrightness.Broker) Is Nothing) Then
                                Return False
                            End If

                            ' The topic and broker come from the brightness report, while history,
                            ' QoS and retain come from the report of the key being iterated.
                            StatPublish(oMQTTBrightness.Topic, sTemplate, oMQTT.History)
                            oMQTTClient(oMQTTBrightness.Broker).Publish(oMQTTBrightness.Topic, sTemplate, oMQTT.QOS, oMQTT.Retain)
                            Return True
                        End If
                    End If
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Handles a command for one feature of a white dimmer. The shared fields sTopic and sEndNode
    ''' identify which feature ("ison", "brightness" or "ramprate") is addressed. Ramps are kept per
    ''' parent device in RampDictionary, and any running ramp is stopped and removed before a new
    ''' one is added, since Dictionary.Add rejects duplicates. Returns False only for an unknown
    ''' feature kind.
    ''' </summary>
    Private Function WhiteControl(iRef As Integer, sValue As String) As Boolean
        Const RAMPRATE As Integer = 2
        Const ISON As Integer = 0
        Const BRIGHTNESS As Integer = 1

        Dim sControlKeys() As String = {"ison", "brightness", "ramprate"}
        Dim iKeyRefs(sControlKeys.Length - 1) As Integer
        Dim iBrightnessRef As Integer
        Dim iStatusRef As Integer = -1
        ' InStr is 1-based, so the substring keeps the colon: "shellies/dev1/white/0:brightness"
        ' gives "shellies/dev1/white/0:".
        Dim iColon As Integer = InStr(sTopic, ":")
        Dim sTopicStart As String = sTopic.Substring(0, iColon)
        ' sEndNode must contain a colon, because element 1 selects the case below.
        Dim sControlType As String() = sEndNode.Split(":"c)
        Dim iValue As Integer = 0
        Dim bIsNumeric As Boolean = False
        If (IsNumeric(sValue)) Then
            iValue = CInt(sValue)
        End If
        Dim bSendCommand As Boolean = True

        Dim oMQTT As New MqttReport
        MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT)

        ' Reads the on state (its value), the brightness and the ramp rate (their dim settings) into
        ' iBulbStatus(0 to 2).
        For iIdx As Integer = 0 To 2
            Dim oMQTTKey As New MqttReport
            ' A missing sibling leaves its iBulbStatus slot holding whatever value it had before.
            If (MQTTReceiveDictionary.TryGetValue(sTopicStart & sControlKeys(iIdx), oMQTTKey)) Then
                Dim iChildRef As Integer = oMQTTKey.Ref
                If (iIdx = BRIGHTNESS) Then
                    iBrightnessRef = iChildRef
                Else
                    If (iIdx = ISON) Then
                        iStatusRef = iChildRef
                    End If
                End If

                iBulbStatus(iIdx) = CInt(hs.GetPropertyByRef(iChildRef, If(iIdx = ISON, EProperty.Value, EProperty.DimSetting)))
            End If
        Next

        Select Case sControlType(1)
            Case "ison"
                Dim iParentRef As Integer = GetDeviceRefWithFeature(iRef)
                If (sValue.ToLower = "off" OrElse sValue.ToLower = "false") Then
                    If (RampDictionary.ContainsKey(iParentRef)) Then
                        RampDictionary(iParentRef).Stop()
                        RampDictionary.Remove(iParentRef)
                    End If
                    CommandControllableDevice(oMQTT, sValue, 0)
                Else
                    If (RampDictionary.ContainsKey(iParentRef)) Then
                        RampDictionary(iParentRef).Stop()
                        RampDictionary.Remove(iParentRef)
                    End If
                    ' Slot 2 is the ramp rate, and a value above 0 enables ramping.
                    If (iBulbStatus(sControlKeys.Length - 1) > 0) Then
                        ' ramp up to the current brightness
                        Dim iCurrentBrightness As Integer = iBulbStatus(1)
                        Dim oRampTimer As New RampTimer(iBrightnessRef, WhiteTemplate().Replace("""turn"":""off""", """turn"":""on"""))

                        ' The timer is registered even when the brightness is 0 and it is never
                        ' started, so the next command stops and removes it.
                        RampDictionary.Add(iParentRef, oRampTimer)
                        If (iCurrentBrightness > 0) Then
                            oRampTimer.Start(1, iCurrentBrightness, iBulbStatus(sControlKeys.Length - 1), -1)
                        End If
                        CommandControllableDevice(oMQTT, sValue, 0)
                    Else
                        CommandControllableDevice(oMQTT, sValue, 0)
                    End If
                End If
            Case "brightness"
                Dim iParentRef As Integer = GetDeviceRefWithFeature(iRef)
                If (RampDictionary.ContainsKey(iParentRef)) Then
                    RampDictionary(iParentRef).Stop()
                    RampDictionary.Remove(iParentRef)
                End If
                ' While the light is off with ramping enabled, the new level is only stored for
                ' the next "on", so nothing is sent.
                If (iBulbStatus(ISON) = 0 AndAlso iBulbStatus(sControlKeys.Length - 1) > 0) Then
                    ' store the brightness, no ramp, no send
                    hs.UpdatePropertyByRef(iRef, EProperty.DimSetting, CDbl(iValue))
                    bSendCommand = False
                Else
                    If (iBulbStatus(sControlKeys.Length - 1) > 0) Then
                        ' ramp up or down to the new brightness, no send
                        Dim oRampTimer As New RampTimer(iRef, WhiteTemplate())
                        RampDictionary.Add(iParentRef, oRampTimer)
                        ' Ramps from the current brightness in slot 1 toward the requested value,
                        ' using the ramp rate, on this feature.
                        oRampTimer.Start(iBulbStatus(BRIGHTNESS), iValue, iBulbStatus(sControlKeys.Length - 1), -1)
                        bSendCommand = False
                    Else
                        'No Ramp
                        iBulbStatus(BRIGHTNESS) = iValue
                    End If
                End If
                ' Without ramping the level is sent at once. With ramp rate 0 and value 60 while
                ' on, the command is {"turn":"on","brightness":60}.
                If (bSendCommand = True) Then
                    SendWhiteCommand(iRef)
                End If
            Case "ramprate"
                ' The new rate is stored as the dim setting of the ramprate feature, where the
                ' loop above reads it on the next command.
                If (MQTTReceiveDictionary.ContainsKey(sTopicStart & sControlType(1))) Then
                    hs.UpdatePropertyByRef(MQTTReceiveDictionary(sTopicStart & sControlType(1)).Ref, EProperty.DimSetting, CDbl(iValue))
                End If
            Case Else
                ' Any other feature kind is not handled here, and the caller receives False.
                Return False
        End Select
        Return True
    End Function

End Class
