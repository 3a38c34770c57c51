' Turns device discovery data received over MQTT into HomeAssistantDefinition entries in the
' global TasmotaDictionary, keyed by the topic each entry subscribes to. TasmotaConfig reads a
' device's config JSON and registers the config itself, an availability (LWT) button, and a switch
' or light group for each relay code in its "rl" array. TasmotaSensor turns each flattened "sn:"
' key of a sensor payload into a number, slider or button entry. Both methods replace any entry
' already stored under the same key. When gEnableTasmotaDeviceCreation is set, both call
' SetupHomeAssistantDevice for topics that MQTTReceiveDictionary holds but has not yet accepted.
' The JSON helpers search the sPayload field as text, so TasmotaConfig must set it before
' OnOffDevice or GetJSON run.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.ServiceProcess
Imports Newtonsoft.Json.Serialization

Public Class TasmotaDiscovery
    ''' <summary>
    ''' Value that GetJSONTopic puts in place of each "~" in a topic read from the payload.
    ''' </summary>
    Dim sBaseTopic As String
    Dim vsp As New List(Of String)
    ''' <summary>
    ''' Availability payloads, offline first and then online. Because this is a field, it keeps
    ''' whatever earlier TasmotaConfig calls on the same instance added.
    ''' </summary>
    Dim vspLWT As New List(Of String)
    ''' <summary>
    ''' Scratch key (POWER, POWER2, Dimmer, Color) that TasmotaConfig reuses while it builds relay
    ''' and light entries.
    ''' </summary>
    Dim jsonKey As String = ""
    ''' <summary>
    ''' Unescaped config JSON set by TasmotaConfig. GetJSON and every helper built on it search only
    ''' this text, so they find nothing until TasmotaConfig has stored a payload.
    ''' </summary>
    Dim sPayload As String
    Dim sLWTTopic As String
    ''' <summary>
    ''' Created in the constructor. TasmotaConfig sets its Parent and copies that parent into every
    ''' relay and light entry. TasmotaSensor replaces it with each new sensor definition.
    ''' </summary>
    Dim Tasmota As HomeAssistantDefinition
    ''' <summary>
    ''' Never filled here; it is passed as the payload list to SetupHomeAssistantDevice.
    ''' </summary>
    Dim emptyPayloadList As New Dictionary(Of String, String)
    ''' <summary>
    ''' Topic given to the constructor of every HomeAssistantDefinition this class creates.
    ''' </summary>
    Dim sDefiningTopic As String = ""
    ''' <summary>
    ''' Stores the defining topic for later definitions and creates Tasmota, so TasmotaConfig can
    ''' set its Parent before any sensor has been seen.
    ''' </summary>
    Public Sub New(ByVal sTopic As String)
        sDefiningTopic = sTopic
        Tasmota = New HomeAssistantDefinition(sTopic)
    End Sub
    ''' <summary>
    ''' Builds one definition for each key of a flattened sensor payload that starts with "sn:"
    ''' (keys starting with "sn:Time" are skipped) and registers it under its subscribe topic. For
    ''' example, key "sn:Sensor1:Temperature" on topic "tele/kitchen/SENSOR" gives sName
    ''' "Sensor1:Temperature", parent "kitchen" and key "tele/kitchen/SENSOR:Sensor1:Temperature".
    ''' Returns True once the loop ends; exceptions are not caught.
    ''' </summary>
    Public Function TasmotaSensor(ByVal sTopic As String, ByVal PayloadList As Dictionary(Of String, String)) As Boolean
        Dim sName As String
        Dim sLabel As String
        Dim sParent As String
        Dim ssTopic As String
        Dim vssTopic() As String
        Dim sStatePrefix As String
        Dim bPrefix As Boolean
        ' When the topic starts with "tele/", the device name is the segment after that prefix.
        ' Otherwise it is the topic's first segment: "kitchen/tele/SENSOR" gives "kitchen", and
        ' the built state topic then has no "tele/" part.
        If sTopic.StartsWith("tele/") Then
            vssTopic = sTopic.Substring(5).Split("/"c)
            sStatePrefix = "tele/"
            bPrefix = True
        Else
            vssTopic = sTopic.Split("/"c)
            sStatePrefix = ""
            bPrefix = False
        End If
        For Each sKey As String In PayloadList.Keys
            If sKey.StartsWith("sn:") AndAlso Not sKey.StartsWith("sn:Time") Then
                Dim imf() As String = sKey.Split(":"c)
                sName = sKey.Substring(3)
                ' cs(0) is the first segment of the name, which the shutter branch uses to find
                ' the shutter index.
                Dim cs() As String = sName.Split(":"c)
                ssTopic = sStatePrefix & vssTopic(0) & "/" & "SENSOR:" & sName
                sParent = vssTopic(0)
                ' Defaults for a numeric sensor with a degree-sign suffix; the name checks below
                ' may change the type, suffix, images and state payloads.
                Tasmota = New HomeAssistantDefinition(sDefiningTopic) With {
                          .DeviceType = StatusTypes.Number,
                          .Parent = sParent,
                          .SubTopic = ssTopic,
                          .PubTopic = "",
                          .Name = sName,
                          .Suffix = Chr(176),
                          .MaxTemp = "200",
                          .MinTemp = "-100:",
                          .MaxHumidity = "100",
                          .MinHumidity = "0",
                          .Scale = "",
                          .Offset = "0",
                          .PayloadTemplate = "",
                          .HomeAssistantType = "sensor"
                        }

                ' vpdlist holds image names and VSPlist holds state payloads. For buttons both are
                ' filled in the same order, so the first state goes with the first image and the
                ' second state with the second image.
                Dim vpdlist As New List(Of String)
                Dim VSPlist As New List(Of String)

                ' The first match wins, tested case-insensitively in this order. For example,
                ' "ENERGY:Voltage" matches "energy" before "voltage", so it gets an empty suffix
                ' instead of "V". Only the Shutter tests are case-sensitive prefix and suffix
                ' checks.
                If InStr(sName, "temper", CompareMethod.Text) > 0 Then
                    vpdlist.Add("Thermometer-00.png")
                Else
                    If InStr(sName, "humid", CompareMethod.Text) > 0 Then
                        vpdlist.Add("water.gif")
                        Tasmota.Suffix = "%"
                    Else
                        If InStr(sName, "dewpoint", CompareMethod.Text) > 0 Then
                            vpdlist.Add("Thermometer-00.png")
                        Else
                            If InStr(sName, "battery", CompareMethod.Text) > 0 Then
                                vpdlist.Add("battery_100.png")
                                Tasmota.Suffix = "%"
                            Else
                                ' Counters and pulse totals get an empty suffix in place of the
                                ' default degree sign.
                                If InStr(sName, "count", CompareMethod.Text) > 0 _
                                OrElse InStr(sName, "pulse", CompareMethod.Text) > 0 Then
                                    vpdlist.Add("counters.png")
                                    Tasmota.Suffix = ""
                                Else
                                    ' Motion becomes a two-state button instead of a number.
                                    If InStr(sName, "motion", CompareMethod.Text) > 0 Then
                                        Tasmota.DeviceType = StatusTypes.Button
                                        vpdlist.Add("nomotion.gif")
                                        vpdlist.Add("motion.gif")
                                        VSPlist.Add("OFF")
                                        VSPlist.Add("ON")
                                    Else
                                        If InStr(sName, "energy", CompareMethod.Text) > 0 Then
                                            vpdlist.Add("electricity.gif")
                                            Tasmota.Suffix = ""
                                        Else
                                            If InStr(sName, "voltage", CompareMethod.Text) > 0 Then
                                                vpdlist.Add("electricity.gif")
                                                Tasmota.Suffix = "V"
                                            Else
                                                If InStr(sName, "current", CompareMethod.Text) > 0 Then
                                                    vpdlist.Add("electricity.gif")
                                                    Tasmota.Suffix = "A"
                                                Else
                                                    If InStr(sName, "power", CompareMethod.Text) > 0 Then
                                                        Tasmota.Suffix = "W"
                                                        vpdlist.Add("electricity.gif")
                                                    Else
                                                        If InStr(sName, "pressure", CompareMethod.Text) > 0 Then
                                                            vpdlist.Add("eject.png")
                                                        Else
                                                            If InStr(sName, "uvlevel", CompareMethod.Text) > 0 Then
                                                                vpdlist.Add("ultraviolet.png")
                                                            ElseIf InStr(sName, "FlowRate", CompareMethod.Text) > 0 Then
                                                                vpdlist.Add("valveopen.png")
                                                            ElseIf InStr(sName, "switch", CompareMethod.Text) > 0 Then
                                                                Tasmota.DeviceType = StatusTypes.Button
                                                                vpdlist.Add("off.gif")
                                                                vpdlist.Add("on.gif")
                                                                VSPlist.Add("OFF")
                                                                VSPlist.Add("ON")
                                                            ElseIf sName.StartsWith("Shutter") Then
                                                                Tasmota.HomeAssistantType = "cover"
                                                                If sName.EndsWith("Target") Then

                                                                    ' The last character of the first segment is the
                                                                    ' shutter index. For "Shutter1:Target" on device
                                                                    ' "kitchen", the command goes to
                                                                    ' "cmnd/kitchen/ShutterPosition1" with the prefix or
                                                                    ' to "kitchen/cmnd/ShutterPosition1" without it.
                                                                    Dim shutter As String = "ShutterPosition" & cs(0).Substring(cs(0).Length - 1)
                                                                    Dim shutterparent As String = vssTopic(0)
                                                                    If bPrefix Then
                                                                        Tasmota.PubTopic = "cmnd/" & shutterparent & "/" & shutter
                                                                    Else
                                                                        Tasmota.PubTopic = shutterparent & "/cmnd/" & shutter
                                                                    End If
                                                                    ' The template text is stored as written and is not
                                                                    ' evaluated in this class.
                                                                    Tasmota.PayloadTemplate = "<<If($$VALUE:<0,""$$LABEL:"",""$$VALUE:"")>>"
                                                                    Tasmota.DeviceType = StatusTypes.Slider
                                                                    Tasmota.Suffix = "%"
                                                                ElseIf sName.EndsWith("Position") Then
                                                                    Tasmota.DeviceType = StatusTypes.Slider
                                                                    Tasmota.Suffix = "%"
                                                                Else
                                                                    If sName.EndsWith("Direction") Then
                                                                        ' A new list, so the Down and Up payloads line up
                                                                        ' with the swipe-down and swipe-up images in that
                                                                        ' order.
                                                                        VSPlist = New List(Of String)
                                                                        VSPlist.Add("Down")
                                                                        VSPlist.Add("Up")
                                                                        vpdlist.Add("swipe-down.png")
                                                                        vpdlist.Add("swipe-up.png")
                                                                        Tasmota.DeviceType = StatusTypes.Button
                                                                    End If

                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' The entry replaces any earlier one under the same topic, so a repeated payload
                ' refreshes the entry instead of adding a duplicate.
                Tasmota.VGPlist = vpdlist
                Tasmota.VSPlist = VSPlist
                sLabel = Tasmota.SubTopic
                If TasmotaDictionary.ContainsKey(sLabel) Then
                    TasmotaDictionary.Remove(sLabel)
                End If
                TasmotaDictionary.Add(sLabel, Tasmota)
                ' A device is created only when creation is enabled and this topic has already
                ' been received but not yet accepted.
                If gEnableTasmotaDeviceCreation AndAlso MQTTReceiveDictionary.ContainsKey(sLabel) AndAlso MQTTReceiveDictionary(sLabel).Accept = False Then
                    SetupHomeAssistantDevice(MQTTReceiveDictionary(sLabel), sLabel, 5, emptyPayloadList)
                End If
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Parses one device's config JSON and registers its config entry, an availability button, and
    ''' the relay and light controls, all with the device topic "t" as parent. Returns True once
    ''' every relay code has been processed; exceptions are not caught.
    ''' </summary>
    Public Function TasmotaConfig(ByVal sTopic As String, ByVal sXPayload As String) As Boolean
        Dim sLabel As String
        ' Turns each \" back into a plain quote so the text search in GetJSON can match keys. This
        ' also sets the shared payload that every later helper reads.
        sPayload = Replace(sXPayload, "\""", Chr(34))
        Dim sParent As String = GetJSONTopic("t", "t")
        ' An "ft" value containing "prefix" means topics start with the prefix ("tele/" or
        ' "cmnd/"). Otherwise the device topic comes first, as in "kitchen/cmnd/POWER".
        Dim bPrefix As Boolean = GetJSON("ft", "ft").Contains("prefix")
        Dim sStatePrefix As String
        If bPrefix Then
            sStatePrefix = "tele/"
        Else
            sStatePrefix = ""
        End If
        ' The config entry keeps only the parent and the state prefix, and is stored under the
        ' discovery topic it arrived on.
        Dim ConfigDevice As New HomeAssistantDefinition(sDefiningTopic) With {
                .Parent = sParent,
                .SubTopic = sStatePrefix}
        sLabel = sTopic
        If TasmotaDictionary.ContainsKey(sLabel) Then
            TasmotaDictionary.Remove(sLabel)
        End If
        TasmotaDictionary.Add(sLabel, ConfigDevice)
        Dim sFriendlyName As String = GetJSONTopic("hn", "hn")
        ' For example, "t" = "kitchen" with the prefix gives "tele/kitchen/LWT".
        sLWTTopic = sStatePrefix & sParent & "/" & "LWT"
        Dim sKeyLWT As String
        ' The offline payload is added before the online one so the states line up with red.png
        ' and green.png below. If neither key exists, "Offline" and "Online" are used.
        sKeyLWT = GetJSON("ofln", "ofln")
        If sKeyLWT <> "" Then vspLWT.Add(sKeyLWT)
        sKeyLWT = GetJSON("onln", "onln")
        If sKeyLWT <> "" Then vspLWT.Add(sKeyLWT)
        If vspLWT.Count = 0 Then
            vspLWT.Add("Offline")
            vspLWT.Add("Online")
        End If
        Dim vgp As New List(Of String)
        vgp.Add("red.png")
        vgp.Add("green.png")
        Dim LWTSwitch As New HomeAssistantDefinition(sDefiningTopic) With {
            .SubTopic = sLWTTopic,
            .VSPlist = vspLWT,
                    .Name = sFriendlyName & ":" & "LWT",
                    .DeviceType = StatusTypes.Button,
                    .VGPlist = vgp}
        If TasmotaDictionary.ContainsKey(sLWTTopic) Then
            TasmotaDictionary.Remove(sLWTTopic)
        End If
        ' Availability buttons are grouped under the fixed parent "Availability" instead of the
        ' device.
        LWTSwitch.Parent = "Availability"
        TasmotaDictionary.Add(sLWTTopic, LWTSwitch)
        If gEnableTasmotaDeviceCreation AndAlso MQTTReceiveDictionary.ContainsKey(sLWTTopic) AndAlso MQTTReceiveDictionary(sLWTTopic).Accept = False Then
            SetupHomeAssistantDevice(MQTTReceiveDictionary(sLWTTopic), sLWTTopic, 5, emptyPayloadList)
        End If
        Dim sSensors As String
        ' Relay and light entries copy their parent from Tasmota, so this must be set before the
        ' loop.
        Tasmota.Parent = sParent
        ' "rl" holds one code per relay: "1" makes a switch, "2" makes a light with dimmer and
        ' color controls, and any other value adds nothing and does not advance the numbering.
        sSensors = GetJSON("rl", "rl").Replace("[", "").Replace("]", "")
        Dim vRL() As String = sSensors.Split(","c)
        ' Both counters rise together in both branches, so POWER numbers count only the "1" and
        ' "2" codes. For example, rl [1,0,1] numbers the relays POWER/POWER1 and then POWER2.
        Dim iPowerNum As Integer = 0
        Dim iRelay As Integer = 0

        For Each s As String In vRL
            If s = "1" Then
                iPowerNum += 1
                iRelay += 1
                Dim cnt As Integer
                ' The first relay is registered twice, as POWER and then POWER1, because jsonKey
                ' becomes POWER plus the number after the first pass. For example, rl [1,1] yields
                ' STATE:POWER, STATE:POWER1 and STATE:POWER2.
                If iPowerNum = 1 Then
                    jsonKey = "POWER"
                    cnt = 2
                Else
                    jsonKey = "POWER" & iPowerNum.ToString
                    cnt = 1
                End If
                For i As Integer = 1 To cnt
                    Dim relay As New HomeAssistantDefinition(sDefiningTopic)
                    relay.Parent = Tasmota.Parent
                    relay.HomeAssistantType = "switch"
                    If bPrefix Then
                        relay.PubTopic = "cmnd/" & sParent & "/" & jsonKey
                    Else
                        relay.PubTopic = sParent & "/cmnd/" & jsonKey
                    End If
                    relay.SubTopic = sStatePrefix & sParent & "/" & "STATE:" & jsonKey
                    relay.DeviceType = StatusTypes.Button
                    ' The state payloads come from the config's "state" array through OnOffDevice,
                    ' which needs sPayload to be set already.
                    relay.PayloadTemplate = "$$LABEL:"
                    relay.VSPlist = OnOffDevice()
                    sLabel = relay.SubTopic
                    relay.Name = sFriendlyName & ":" & jsonKey
                    If TasmotaDictionary.ContainsKey(sLabel) Then
                        TasmotaDictionary.Remove(sLabel)
                    End If
                    TasmotaDictionary.Add(sLabel, relay)
                    If gEnableTasmotaDeviceCreation AndAlso MQTTReceiveDictionary.ContainsKey(sLabel) AndAlso MQTTReceiveDictionary(sLabel).Accept = False Then
                        SetupHomeAssistantDevice(MQTTReceiveDictionary(sLabel), sLabel, 5, emptyPayloadList)
                    End If
                    jsonKey = "POWER" & iPowerNum.ToString
                Next
            ElseIf s = "2" Then
                iRelay += 1
                iPowerNum += 1
                Dim cnt As Integer
                ' Lights get the same double registration as relays: the first light has both a
                ' POWER entry and a POWER1 entry.
                If iRelay = 1 Then
                    jsonKey = "POWER"
                    cnt = 2
                Else
                    jsonKey = "POWER" & iRelay.ToString
                    cnt = 1
                End If
                For i As Integer = 1 To cnt
                    Dim dimmer As New HomeAssistantDefinition(sDefiningTopic)
                    dimmer.Parent = Tasmota.Parent
                    If bPrefix Then
                        dimmer.PubTopic = "cmnd/" & sParent & "/" & jsonKey
                    Else
                        dimmer.PubTopic = sParent & "/cmnd/" & jsonKey
                    End If
                    dimmer.SubTopic = sStatePrefix & sParent & "/" & "STATE:" & jsonKey
                    dimmer.DeviceType = StatusTypes.Button
                    dimmer.PayloadTemplate = "$$LABEL:"

                    dimmer.HomeAssistantType = "light"
                    dimmer.VSPlist = OnOffDevice()
                    sLabel = dimmer.SubTopic
                    dimmer.Name = sFriendlyName & ":" & jsonKey
                    If TasmotaDictionary.ContainsKey(sLabel) Then
                        TasmotaDictionary.Remove(sLabel)
                    End If
                    TasmotaDictionary.Add(sLabel, dimmer)
                    If gEnableTasmotaDeviceCreation AndAlso MQTTReceiveDictionary.ContainsKey(sLabel) AndAlso MQTTReceiveDictionary(sLabel).Accept = False Then
                        SetupHomeAssistantDevice(MQTTReceiveDictionary(sLabel), sLabel, 5, emptyPayloadList)
                    End If

                    ' Each pass also adds the Dimmer slider and the Color picker. Their keys do
                    ' not include a light number, so a second pass or a second light replaces
                    ' these entries instead of adding new ones.
                    Dim Brightness As New HomeAssistantDefinition(sDefiningTopic)
                    Brightness.HomeAssistantType = "light"
                    jsonKey = "Dimmer"
                    Brightness.PayloadTemplate = ""
                    jsonKey = ":" & jsonKey
                    If bPrefix Then
                        Brightness.PubTopic = "cmnd/" & sParent & "/Dimmer"
                    Else
                        Brightness.PubTopic = sParent & "/cmnd/Dimmer"
                    End If
                    Brightness.SubTopic = sStatePrefix & sParent & "/" & "STATE:Dimmer"
                    Brightness.Scale = ""
                    Brightness.Suffix = " %"
                    Brightness.DeviceType = StatusTypes.Slider
                    Brightness.Name = sFriendlyName & jsonKey
                    sLabel = Brightness.SubTopic
                    If TasmotaDictionary.ContainsKey(sLabel) Then
                        TasmotaDictionary.Remove(sLabel)
                    End If
                    Brightness.Parent = Tasmota.Parent
                    TasmotaDictionary.Add(sLabel, Brightness)
                    If gEnableTasmotaDeviceCreation AndAlso MQTTReceiveDictionary.ContainsKey(sLabel) AndAlso MQTTReceiveDictionary(sLabel).Accept = False Then
                        SetupHomeAssistantDevice(MQTTReceiveDictionary(sLabel), sLabel, 5, emptyPayloadList)
                    End If

                    Dim ColorPicker As New HomeAssistantDefinition(sDefiningTopic)
                    jsonKey = "Color"
                    ColorPicker.SubTopic = sStatePrefix & sParent & "/" & "STATE:Color"
                    If bPrefix Then
                        ColorPicker.PubTopic = "cmnd/" & sParent & "/Color"
                    Else
                        ColorPicker.PubTopic = sParent & "/cmnd/Color"
                    End If
                    ColorPicker.DeviceType = StatusTypes.ColorPicker
                    ColorPicker.Name = sFriendlyName & jsonKey
                    vgp = New List(Of String)
                    vgp.Add("custom-color.png")
                    ColorPicker.VGPlist = vgp
                    sLabel = ColorPicker.SubTopic
                    If ColorPicker.SubTopic <> "" Then
                        If TasmotaDictionary.ContainsKey(sLabel) Then
                            TasmotaDictionary.Remove(sLabel)
                        End If
                        ColorPicker.Parent = Tasmota.Parent
                        TasmotaDictionary.Add(sLabel, ColorPicker)
                        If gEnableTasmotaDeviceCreation AndAlso MQTTReceiveDictionary.ContainsKey(sLabel) AndAlso MQTTReceiveDictionary(sLabel).Accept = False Then
                            SetupHomeAssistantDevice(MQTTReceiveDictionary(sLabel), sLabel, 5, emptyPayloadList)
                        End If
                    End If

                    ' Restores the power key for the next pass, because the Dimmer and Color steps
                    ' overwrote jsonKey.
                    jsonKey = "POWER" & iRelay.ToString
                Next
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Returns the state payloads from the config's "state" array, with quotes and brackets removed
    ''' and empty items dropped. For example, ["A","B"] gives A and B. Falls back to OFF and ON when
    ''' the key is missing or empty.
    ''' </summary>
    Private Function OnOffDevice() As List(Of String)
        OnOffDevice = New List(Of String)
        Dim sStates As String
        Dim vRL() As String
        sStates = GetJSON("state", "state").Replace("[", "").Replace("]", "").Replace(Chr(34), "")
        vRL = sStates.Split(","c)
        For Each s As String In vRL
            If s <> "" Then OnOffDevice.Add(s)
        Next
        If OnOffDevice.Count = 0 Then
            OnOffDevice.Add("OFF")
            OnOffDevice.Add("ON")
        End If
    End Function

    ''' <summary>
    ''' Extracts the field named after "value_json." up to the next space and returns it with a
    ''' leading colon. For "{{ value_json.Temperature }}", "value_json." starts at 4, so the name
    ''' starts at 15 and the next space is at 26. That gives Substring(14, 11), so the result is
    ''' ":Temperature". Returns an empty string when the key, the marker or the space is missing.
    ''' </summary>
    Private Function JSONTemplate(ByVal sTemplate As String, ByVal sAltTemplate As String) As String
        Dim sTmp As String
        Dim iLoc1 As Integer
        Dim iLoc2 As Integer
        sTmp = GetJSON(sTemplate, sAltTemplate)
        If sTmp <> "" Then
            iLoc1 = InStr(sTmp, "value_json.")
            If iLoc1 > 0 Then
                iLoc1 = iLoc1 + 11
                iLoc2 = InStr(iLoc1, sTmp, " ")
                If iLoc2 > 0 Then
                    Return ":" & sTmp.Substring(iLoc1 - 1, iLoc2 - iLoc1)
                End If
            End If
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Reads a value and replaces each "~" in it with sBaseTopic; an empty result is returned
    ''' unchanged.
    ''' </summary>
    Private Function GetJSONTopic(ByVal sKey As String, ByVal sAltKey As String) As String
        Dim sTopic As String
        sTopic = GetJSON(sKey, sAltKey)
        If sTopic <> "" Then
            sTopic = sTopic.Replace("~", sBaseTopic)
        End If
        Return sTopic
    End Function
    ''' <summary>
    ''' Turns a value_json reference in a template into a colon-separated key path. For "{{
    ''' value_json['A']['B'] }}", the quoted first key gives "A". The text after its "]" is "['B']
    ''' ", which the replacements turn into ":B ". The result is ":A:B". Returns an empty string
    ''' when no closing "}" follows.
    ''' </summary>
    Private Function GetJSONKey(ByVal sKeyIn As String, ByVal sAltKey As String) As String
        Dim JSONKey As String
        Dim iLoc As Integer
        JSONKey = GetJSON(sKeyIn, sAltKey)
        If JSONKey <> "" Then
            Dim sKey As String = ""
            iLoc = InStr(JSONKey, "value_json[")
            If iLoc > 0 Then
                iLoc += 11
                Dim iLoc2 As Integer = InStr(iLoc, JSONKey, "]")
                If iLoc2 > 0 Then
                    sKey = JSONKey.Substring(iLoc, iLoc2 - iLoc - 2)
                    Dim iLoc3 As Integer = InStr(iLoc2, JSONKey, "}")
                    If iLoc3 > 0 Then
                        Return (":" & sKey & JSONKey.Substring(iLoc2, iLoc3 - iLoc2 - 1).Replace(".", ":").Replace("'", "").Replace("]", "").Replace("[", ":")).Trim()
                    End If
                End If
            Else
                ' The dotted form uses the last "value_json." and stops at the earliest "}", "["
                ' or "." after the name. For "{{ value_json.Temp }}" the result is ":Temp".
                iLoc = InStrRev(JSONKey, "value_json.")
                If iLoc > 0 Then
                    iLoc = iLoc + 11
                    Dim iLoc3 As Integer = InStr(iLoc, JSONKey, "}")
                    Dim iLoc4 As Integer = InStr(iLoc, JSONKey, "[")
                    Dim iLoc5 As Integer = InStr(iLoc, JSONKey, ".")
                    If iLoc4 > 0 AndAlso iLoc4 < iLoc3 Then
                        iLoc3 = iLoc4
                    End If
                    If iLoc5 > 0 AndAlso iLoc5 < iLoc3 Then
                        iLoc3 = iLoc5
                    End If

                    If iLoc3 > 0 Then
                        Return (":" & JSONKey.Substring(iLoc - 1, iLoc3 - iLoc)).Trim()
                    End If
                End If
            End If

        End If
        Return ""
    End Function
    ''' <summary>
    ''' Finds "key": in sPayload as plain text (trying sAltKey if key is absent) and returns the raw
    ''' value that follows, or an empty string. The match is not aware of nesting, so the first
    ''' occurrence anywhere in the payload wins. The +3 skips the two quotes and the colon and lands
    ''' on the value's first character.
    ''' </summary>
    Private Function GetJSON(ByVal sKey As String, ByVal sAltKey As String) As String
        Dim iLoc1 As Integer
        Dim iLoc2 As Integer
        iLoc1 = InStr(sPayload, Chr(34) & sKey & Chr(34) & ":")
        If iLoc1 = 0 Then
            iLoc1 = InStr(sPayload, Chr(34) & sAltKey & Chr(34) & ":")
            If iLoc1 = 0 Then Return ""
            iLoc1 = iLoc1 + sAltKey.Length + 3
        Else
            iLoc1 = iLoc1 + sKey.Length + 3
        End If
        Dim sTerm As String
        ' The first character after the colon picks the terminator: a quote ends at the next
        ' quote, "[" ends at the first "]", and anything else ends at the next comma.
        Dim sTmp As String = sPayload.Substring(iLoc1 - 1, 1)
        If sTmp = Chr(34) Then
            sTerm = Chr(34)
        ElseIf sTmp = "[" Then
            sTerm = "]"
        Else
            sTerm = ","
        End If
        iLoc2 = InStr(iLoc1 + 1, sPayload, sTerm)
        ' With no terminator the result is empty, for example a bare value with no comma after it
        ' anywhere in the payload.
        If iLoc2 = 0 Then Return ""
        ' Quoted and bracketed values lose their delimiters: "t":"abc" gives abc and "rl":[1,0]
        ' gives 1,0. A bare value starts one character earlier so its first character is kept:
        ' "x":12, gives 12.
        If sTerm = "," Then
            Return sPayload.Substring(iLoc1 - 1, iLoc2 - iLoc1).Trim()
        Else
            Return sPayload.Substring(iLoc1, iLoc2 - iLoc1 - 1).Trim()
        End If
    End Function
End Class
