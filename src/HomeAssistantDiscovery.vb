''' <summary>
''' Turns one retained discovery config message into device definitions and stores them in the
''' shared TasmotaDictionary; it also builds and publishes such config messages for HomeSeer
''' features. HomeAssistantConfig is the entry point. It cleans the payload, then reads each field
''' through GetJSON, which scans the raw text for a quoted key instead of parsing JSON. GetJSONTopic
''' expands "~" to the base topic, and GetJSONKey or JSONTemplate turns a value template into a
''' ":key:subkey" suffix. That suffix is appended to a state topic to form a dictionary key, so one
''' topic can carry several definitions, and TasmotaDictionaryAdd expands "+/+" wildcard keys. The
''' fields sPayload, sBaseTopic, Tasmota and jsonKey hold per-call state, and sPayload and
''' sBaseTopic must be set before any lookup helper runs.
''' </summary>
Public Class HomeAssistantDiscovery
    ''' <summary>
    ''' Value of the config's "~" key. GetJSONTopic puts it in place of every "~" in a topic value,
    ''' so it must be set before the first GetJSONTopic call.
    ''' </summary>
    Dim sBaseTopic As String
    ''' <summary>
    ''' Value labels for the main definition in the binary_sensor and sensor branches. It lives as
    ''' long as the instance and nothing in this class clears it, so a reused instance keeps entries
    ''' added by earlier calls.
    ''' </summary>
    Dim vsp As New Generic.List(Of String)
    ''' <summary>
    ''' Availability labels, filled not-available first and then available, so they line up by
    ''' position with the red and green images. Like vsp, nothing here clears it.
    ''' </summary>
    Dim vspLWT As New Generic.List(Of String)
    ''' <summary>
    ''' Key suffix such as ":POWER" that is appended to a state topic to make a dictionary key, and
    ''' to the name. Each branch overwrites it in turn, and the value left at the end of the Select
    ''' is used for the main definition's key.
    ''' </summary>
    Dim jsonKey As String = ""
    ''' <summary>
    ''' Config text with escaped quotes already turned into plain quotes; every GetJSON lookup scans
    ''' this string.
    ''' </summary>
    Dim sPayload As String
    Dim sLWTTopic As String
    ''' <summary>
    ''' Definition for the discovered entity itself. The branches fill it, and it is registered
    ''' under its state topic after the Select unless a branch cleared that topic.
    ''' </summary>
    Dim Tasmota As HomeAssistantDefinition

    ''' <summary>
    ''' Parses one config payload for component type sType and registers its definitions. It returns
    ''' True on every path, including the early return for HASS_STATE topics.
    ''' </summary>
    Public Function HomeAssistantConfig(ByVal sTopic As String, ByVal sXPayload As String, ByVal sType As String) As Boolean
        ' The VB literal "\""" is backslash-quote. Replacing it with a bare quote lets GetJSON
        ' find quoted keys and values in payloads whose quotes arrive escaped.
        sPayload = Replace(sXPayload, "\""", """")
        ' sParts(2) is read below, so the topic must have at least three "/"-separated segments.
        Dim sParts = Split(sTopic, "/")
        ' A fresh definition on each call, so fields set for an earlier entity do not carry over
        ' into Tasmota.
        Tasmota = New HomeAssistantDefinition(sTopic)

        ' Must run before any GetJSONTopic call, because those calls substitute this value for
        ' "~".
        sBaseTopic = GetJSON("~", "~")
        ' For example, name "Kitchen" with sType "light" gives "Kitchen light". Sub-definition
        ' names append their key suffix to this.
        Dim sName As String = GetJSONTopic("name", "name") & " " & sType
        ' Falls back from the plain state topic to the mode state topic and then to the
        ' temperature state topic, so climate configs without stat_t still get a topic. If none
        ' exists, only a log line is written and SubTopic stays empty.
        Dim sSubTopic As String = GetJSONTopic("stat_t", "state_topic")
        If sSubTopic = "" Then
            sSubTopic = GetJSONTopic("mode_stat_t", "mode_state_topic")
            If sSubTopic = "" Then
                sSubTopic = GetJSON("temp_stat_t", "temperature_state_topic")
                If sSubTopic = "" Then
                    hsCommon.hsWritelog("zalreVex Debug", "Homeassistant Discovery Config for " & sTopic & " does not have a state topic defined")
                End If
            End If
        End If
        Tasmota.SubTopic = sSubTopic

        ' Splitting an empty topic yields one empty element, so the last-index lookup below stays
        ' valid when no state topic was found.
        Dim sTestParts = Split(Tasmota.SubTopic, "/")
        ' A config whose state topic ends in HASS_STATE is accepted, but nothing is registered for
        ' it.
        If sTestParts(sTestParts.Length - 1) = "HASS_STATE" Then
            Return True
        End If

        ' InStr is 1-based, so i - 1 is the number of characters before the first underscore. For
        ' example, "abc_1" gives i = 4 and module "abc". Without an underscore the whole segment
        ' is used.
        Dim i As Integer = InStr(sParts(2), "_")
        Dim sModule As String
        If i > 0 Then
            sModule = sParts(2).Substring(0, i - 1)
        Else
            sModule = sParts(2)
        End If
        ' Parent groups every definition built from this config. State topic "tele/dev/SENSOR"
        ' with module "abc" gives "tele/abc".
        Tasmota.Parent = sTestParts(0) & "/" & sModule

        ' Read here and used after the Select to register the availability definition.
        sLWTTopic = GetJSONTopic("avty_t", "availability_topic")

        Dim sDictKey As String

        Select Case sType
            Case "switch"
                ' Switch: the command topic plus an OFF/ON button from OnOffDevice, whose return
                ' value is the key suffix taken from the value template.
                Tasmota.PubTopic = GetJSONTopic("cmd_t", "command_topic")

                jsonKey = OnOffDevice()


            Case "binary_sensor"
                ' Key suffix from the value template; for example, "{{ value_json['POWER'] }}"
                ' gives ":POWER".
                jsonKey = GetJSONKey("val_tpl", "value_template")

                Dim sPLOff As String = GetJSON("pl_off", "payload_off")
                Dim sPLOn As String = GetJSON("pl_on", "payload_on")

                ' With no off payload, one entry is derived from the spelling of the on payload
                ' (on gives off, ON gives OFF, True gives False, and so on). Any other value gets
                ' "not " in front, so "open" gives "not open". With an off payload the list is off
                ' then on, or off then "TOGGLE" when no on payload exists.
                If sPLOff = "" Then
                    If sPLOn = "on" Then
                        vsp.Add("off")
                    ElseIf sPLOn = "ON" Then
                        vsp.Add("OFF")
                    ElseIf sPLOn = "On" Then
                        vsp.Add("Off")
                    ElseIf sPLOn = "true" Then
                        vsp.Add("false")
                    ElseIf sPLOn = "TRUE" Then
                        vsp.Add("FALSE")
                    ElseIf sPLOn = "True" Then
                        vsp.Add("False")
                    Else vsp.Add("not " & sPLOn)
                    End If
                Else
                    If sPLOn <> "" Then
                        vsp.Add(sPLOff)
                        vsp.Add(sPLOn)
                    Else
                        vsp.Add(sPLOff)
                        vsp.Add("TOGGLE")
                    End If
                End If

                ' Two images, released then pressed.
                Dim vg = New Generic.List(Of String)({"Scene-Released.png", "Scene-Pressed-1.png"})
                Tasmota.VGPlist = vg

                Tasmota.VSPlist = vsp
                Tasmota.DeviceType = MqttAppModule.StatusTypes.Button

            Case "sensor"
                Dim sArr = Split(Tasmota.SubTopic, "/")
                ' Sensor: a Number definition whose suffix is the trimmed unit, so " °C" becomes
                ' "°C". An on payload, if present, is added as a label.
                jsonKey = GetJSONKey("val_tpl", "value_template")
                Dim sPLOn As String = GetJSON("pl_on", "payload_on")
                If sPLOn <> "" Then vsp.Add(sPLOn)
                Dim sMeas = GetJSON("unit_of_meas", "unit_of_measurement")
                If sMeas <> "" Then
                    sMeas = sMeas.Trim()
                End If
                Tasmota.Suffix = sMeas
                Tasmota.DeviceType = MqttAppModule.StatusTypes.Number

                Dim vg = New Generic.List(Of String)
                ' Picks the icon from the name, ignoring case, and the first matching word wins.
                ' "Battery Temperature" gets the thermometer because "temper" is tested before
                ' "battery". Motion gets two images, and anything unmatched gets the no-status
                ' image.
                If InStr(sName, "temper", CompareMethod.Text) > 0 Then
                    vg.Add("Thermometer-00.png")
                ElseIf InStr(sName, "humid", CompareMethod.Text) > 0 Then
                    vg.Add("water.gif")
                ElseIf InStr(sName, "battery", CompareMethod.Text) > 0 Then
                    vg.Add("battery_100.png")
                ElseIf InStr(sName, "count", CompareMethod.Text) > 0 OrElse InStr(sName, "pulse", CompareMethod.Text) > 0 Then
                    vg.Add("counters.png")
                ElseIf InStr(sName, "motion", CompareMethod.Text) > 0 Then
                    vg.Add("nomotion.gif")
                    vg.Add("motion.gif")
                ElseIf InStr(sName, "energy", CompareMethod.Text) > 0 OrElse InStr(sName, "voltage", CompareMethod.Text) > 0 OrElse InStr(sName, "current", CompareMethod.Text) > 0 OrElse InStr(sName, "power", CompareMethod.Text) > 0 Then
                    vg.Add("electricity.gif")
                Else vg.Add("nostatus.gif")
                End If
                Tasmota.VGPlist = vg

            Case "light"
                ' Light: besides the main on/off definition, each feature gets its own definition.
                ' A feature without its own state topic shares the main state and command topics
                ' and is told apart by a key suffix such as ":brightness".
                Dim hsd As New HomeAssistantDefinition(sTopic)
                Dim bSkip As Boolean = False
                Dim sV As String
                Dim sPubTopic As String = GetJSONTopic("cmd_t", "command_topic")
                Tasmota.PubTopic = sPubTopic

                ' Without a separate brightness state topic, brightness counts only when the
                ' config has "brightness":true. The template scales a percent to 0–255; for
                ' example, 50 becomes 255*50/100 = 127.5 before rounding.
                hsd.SubTopic = GetJSONTopic("bri_stat_t", "brightness_state_topic")
                If hsd.SubTopic = "" Then
                    jsonKey = "brightness"
                    hsd.PayloadTemplate = "{""" & jsonKey & """:<<Round(255*$$VALUE:/100,0)>>}"
                    sV = GetJSON(jsonKey, jsonKey).ToLower
                    ' The ":" is added after the template is built, so the template holds the bare
                    ' key while the name and dictionary key get ":brightness".
                    jsonKey = ":" & jsonKey
                    bSkip = sV <> "true"
                    hsd.SubTopic = Tasmota.SubTopic
                    hsd.PubTopic = sPubTopic
                    hsd.Scale = "255"
                Else
                    ' Separate-topic form: its own command topic, a key suffix from its value
                    ' template, and a scale from bri_scl.
                    hsd.PubTopic = GetJSONTopic("bri_cmd_t", "brightness_command_topic")
                    jsonKey = GetJSONKey("bri_val_tpl", "brightness_value_template")
                    hsd.Scale = GetJSON("bri_scl", "brightness_scale")
                End If
                ' Remove-then-add replaces a definition left from an earlier discovery of the same
                ' entity, because Dictionary.Add throws on a duplicate key. Nothing is stored when
                ' the topic is empty.
                If bSkip = False Then
                    hsd.Suffix = " %"
                    hsd.DeviceType = MqttAppModule.StatusTypes.Slider
                    hsd.Name = sName & jsonKey
                    sDictKey = hsd.SubTopic & jsonKey
                    If hsd.SubTopic <> "" Then
                        If TasmotaDictionary.ContainsKey(sDictKey) Then TasmotaDictionary.Remove(sDictKey)
                        hsd.Parent = Tasmota.Parent
                        TasmotaDictionaryAdd(sDictKey, hsd)
                    End If
                End If

                Dim hsdColorTemperature As New HomeAssistantDefinition(sTopic)
                bSkip = False
                ' Colour temperature follows the same pattern as brightness, using the key
                ' "color_temp".
                hsdColorTemperature.SubTopic = GetJSONTopic("clr_temp_stat_t", "color_temp_state_topic")
                If hsdColorTemperature.SubTopic = "" Then
                    jsonKey = "color_temp"
                    sV = GetJSON(jsonKey, jsonKey).ToLower
                    jsonKey = ":" & jsonKey
                    bSkip = sV <> "true"
                    hsdColorTemperature.SubTopic = Tasmota.SubTopic
                    hsdColorTemperature.PubTopic = sPubTopic
                    hsdColorTemperature.Scale = "1"
                Else
                    hsdColorTemperature.PubTopic = GetJSONTopic("clr_temp_cmd_t", "color_temp_command_topic")
                    jsonKey = GetJSONKey("clr_temp_val_tpl", "color_temp_value_template")
                End If
                ' These lines apply to both branches and map 0–100 onto 153–500: 0 gives 153, and
                ' 100 gives 3.47*100+153 = 500. Scale 347 and Offset 153 describe the same range.
                hsdColorTemperature.PayloadTemplate = "<<Round(3.47*$$VALUE:+153,0)>>"
                hsdColorTemperature.Scale = "347"
                hsdColorTemperature.Offset = "153"
                hsdColorTemperature.DeviceType = MqttAppModule.StatusTypes.Slider
                Dim vgColorTemperature = New Generic.List(Of String)
                vgColorTemperature.Add("white-warm.png")
                vgColorTemperature.Add("white-cool.png")
                hsdColorTemperature.VGPlist = vgColorTemperature
                If bSkip = False Then
                    hsdColorTemperature.Suffix = " %"
                    hsdColorTemperature.Name = sName & jsonKey
                    sDictKey = hsdColorTemperature.SubTopic & jsonKey
                    If hsdColorTemperature.SubTopic <> "" Then
                        If TasmotaDictionary.ContainsKey(sDictKey) Then TasmotaDictionary.Remove(sDictKey)
                        hsdColorTemperature.Parent = Tasmota.Parent
                        TasmotaDictionaryAdd(sDictKey, hsdColorTemperature)
                    End If
                End If

                Dim hsdRGB As New HomeAssistantDefinition(sTopic)
                bSkip = False
                ' RGB: the shared-topic form sends {"color":<label>} and uses the RGBW type, while
                ' a separate rgb state topic gets a ColorPicker instead.
                hsdRGB.SubTopic = GetJSONTopic("rgb_stat_t", "rgb_state_topic")
                If hsdRGB.SubTopic = "" Then
                    jsonKey = "rgb"
                    sV = GetJSON(jsonKey, jsonKey).ToLower
                    jsonKey = ":" & jsonKey
                    bSkip = sV <> "true"

                    hsdRGB.SubTopic = Tasmota.SubTopic
                    hsdRGB.PubTopic = sPubTopic
                    hsdRGB.PayloadTemplate = "{""color"":$$LABEL:}"
                    hsdRGB.DeviceType = MqttAppModule.StatusTypes.RGBW
                Else
                    hsdRGB.PubTopic = GetJSONTopic("rgb_cmd_t", "rgb_command_topic")
                    jsonKey = GetJSONKey("rgb_val_tpl", "rgb_value_template")
                    hsdRGB.DeviceType = MqttAppModule.StatusTypes.ColorPicker
                End If

                vgColorTemperature = New Generic.List(Of String)({"custom-color.png"})
                hsdRGB.VGPlist = vgColorTemperature
                If bSkip = False Then
                    hsdRGB.Name = sName & jsonKey
                    sDictKey = hsdRGB.SubTopic & jsonKey
                    If hsdRGB.SubTopic <> "" Then
                        If TasmotaDictionary.ContainsKey(sDictKey) Then TasmotaDictionary.Remove(sDictKey)
                        hsdRGB.Parent = Tasmota.Parent
                        TasmotaDictionaryAdd(sDictKey, hsdRGB)
                    End If
                End If

                ' XY colour counts when "xy":true is present, or when "xy" appears anywhere in the
                ' lowercased supported_color_modes text.
                jsonKey = "xy"
                sV = GetJSON(jsonKey, jsonKey).ToLower
                bSkip = sV <> "true"
                If bSkip Then
                    Dim sColorModes As String = GetJSON("supported_color_modes", "supported_color_modes").ToLower
                    Dim i2 = InStr(sColorModes, jsonKey)
                    If i2 > 0 Then bSkip = False
                End If
                If bSkip = False Then
                    ' Three definitions share the main state topic and are told apart by
                    ' ":color:rgb", ":color:x" and ":state". Each one sends its label as the
                    ' payload.
                    jsonKey = ":color:rgb"
                    Dim hsdColorRGB = New HomeAssistantDefinition(sTopic)
                    hsdColorRGB.SubTopic = Tasmota.SubTopic
                    hsdColorRGB.PubTopic = sPubTopic
                    hsdColorRGB.PayloadTemplate = "$$LABEL:"
                    hsdColorRGB.DeviceType = MqttAppModule.StatusTypes.ColorXY
                    vgColorTemperature = New Generic.List(Of String)({"custom-color.png"})
                    hsdColorRGB.VGPlist = vgColorTemperature
                    hsdColorRGB.Name = sName & jsonKey
                    sDictKey = hsdColorRGB.SubTopic & jsonKey
                    If hsdColorRGB.SubTopic <> "" Then
                        If TasmotaDictionary.ContainsKey(sDictKey) Then TasmotaDictionary.Remove(sDictKey)
                        hsdColorRGB.Parent = Tasmota.Parent
                        TasmotaDictionaryAdd(sDictKey, hsdColorRGB)
                    End If

                    jsonKey = ":color:x"
                    Dim hsdColorX = New HomeAssistantDefinition(sTopic)
                    hsdColorX.SubTopic = Tasmota.SubTopic
                    hsdColorX.PubTopic = sPubTopic
                    hsdColorX.PayloadTemplate = "$$LABEL:"
                    hsdColorX.DeviceType = MqttAppModule.StatusTypes.ColorXY
                    vgColorTemperature = New Generic.List(Of String)({"custom-color.png"})
                    hsdColorX.VGPlist = vgColorTemperature
                    hsdColorX.Name = sName & jsonKey
                    sDictKey = hsdColorX.SubTopic & jsonKey
                    If hsdColorRGB.SubTopic <> "" Then
                        If TasmotaDictionary.ContainsKey(sDictKey) Then TasmotaDictionary.Remove(sDictKey)
                        hsdColorX.Parent = Tasmota.Parent
                        TasmotaDictionaryAdd(sDictKey, hsdColorX)
                    End If

                    jsonKey = ":state"
                    Dim hsdState = New HomeAssistantDefinition(sTopic)
                    hsdState.SubTopic = Tasmota.SubTopic
                    hsdState.PubTopic = sPubTopic
                    hsdState.PayloadTemplate = "$$LABEL:"
                    hsdState.DeviceType = MqttAppModule.StatusTypes.Button
                    ' Off comes first and on second, so index 0 is off.
                    Dim vs As New Generic.List(Of String)({"off", "on"})
                    hsdState.VSPlist = vs
                    vgColorTemperature = New Generic.List(Of String)({"custom-color.png"})
                    hsdState.VGPlist = vgColorTemperature
                    hsdState.Name = sName & jsonKey
                    sDictKey = hsdState.SubTopic & jsonKey
                    If hsdState.SubTopic <> "" Then
                        If TasmotaDictionary.ContainsKey(sDictKey) Then TasmotaDictionary.Remove(sDictKey)
                        hsdState.Parent = Tasmota.Parent
                        TasmotaDictionaryAdd(sDictKey, hsdState)
                    End If
                End If

                Dim hsdEffect = New HomeAssistantDefinition(sTopic)
                ' Effects are registered only when the config names an effect state topic.
                hsdEffect.PubTopic = GetJSONTopic("fx_cmd_t", "effect_command_topic")
                hsdEffect.SubTopic = GetJSONTopic("fx_stat_t", "effect_state_topic")
                jsonKey = GetJSONKey("fx_val_tpl", "effect_value_template")
                ' GetJSON returns the text between the brackets, so ["Solid","Wake"] gives
                ' "Solid","Wake". Quotes are stripped, the text is split on commas, empty items
                ' are skipped, and each effect is paired with the same image.
                Dim sEffectList = GetJSON("fx_list", "effect_list").Replace("""", "")
                Dim sSPL As String() = sEffectList.Split(New Char() {","c})
                Dim vsEffect As New Generic.List(Of String)
                Dim vgEffect As New Generic.List(Of String)
                For Each sEachOne As String In sSPL
                    sEachOne = sEachOne.Replace("""", "")
                    If sEachOne <> "" Then
                        vsEffect.Add(sEachOne)
                        vgEffect.Add("daytime.png")
                    End If
                Next
                hsdEffect.VSPlist = vsEffect
                hsdEffect.VGPlist = vgEffect
                hsdEffect.DeviceType = MqttAppModule.StatusTypes.List
                hsdEffect.Name = sName & jsonKey
                sDictKey = hsdEffect.SubTopic & jsonKey
                If hsdEffect.SubTopic <> "" Then
                    If TasmotaDictionary.ContainsKey(sDictKey) Then TasmotaDictionary.Remove(sDictKey)
                    hsdEffect.Parent = Tasmota.Parent
                    TasmotaDictionaryAdd(sDictKey, hsdEffect)
                End If

                Dim hsdWhiteValue = New HomeAssistantDefinition(sTopic)
                ' The white channel counts on "white":true or on "white" in supported_color_modes.
                ' It becomes a 0/1 button on the main topics.
                jsonKey = "white"
                sV = GetJSON(jsonKey, jsonKey).ToLower
                bSkip = sV <> "true"
                If bSkip Then
                    Dim sColorModes As String = GetJSON("supported_color_modes", "supported_color_modes").ToLower
                    Dim i2 = InStr(sColorModes, jsonKey)
                    If i2 > 0 Then bSkip = False
                End If
                If bSkip = False Then
                    ' Built from the bare key before ":" is put in front of it below, which gives
                    ' {"white":$$VALUE:}.
                    hsdWhiteValue.PayloadTemplate = "{""" & jsonKey & """:$$VALUE:}"
                    jsonKey = ":" & jsonKey
                    hsdWhiteValue.SubTopic = Tasmota.SubTopic
                    hsdWhiteValue.PubTopic = sPubTopic
                    hsdWhiteValue.DeviceType = MqttAppModule.StatusTypes.Button
                    Dim vs As New Generic.List(Of String)({"0", "1"})
                    hsdWhiteValue.VSPlist = vs
                    vgColorTemperature = New Generic.List(Of String)({"white-warm.png", "white-cool.png"})
                    hsdWhiteValue.VGPlist = vgColorTemperature
                    hsdWhiteValue.Name = sName & jsonKey
                    sDictKey = hsdWhiteValue.SubTopic & jsonKey
                    If hsdWhiteValue.SubTopic <> "" Then
                        If TasmotaDictionary.ContainsKey(sDictKey) Then TasmotaDictionary.Remove(sDictKey)
                        hsdWhiteValue.Parent = Tasmota.Parent
                        TasmotaDictionaryAdd(sDictKey, hsdWhiteValue)
                    End If

                End If

                Dim hsdWhiteValueScale = New HomeAssistantDefinition(sTopic)
                ' White value with separate topics, as a CSV definition; registered only when its
                ' state topic exists.
                hsdWhiteValueScale.SubTopic = GetJSONTopic("whit_val_stat_t", "white_value_state_topic")
                hsdWhiteValueScale.PubTopic = GetJSONTopic("whit_val_cmd_t", "white_value_command_topic")
                jsonKey = GetJSONKey("whit_val_tpl", "white_value_template")
                hsdWhiteValueScale.Scale = GetJSON("whit_val_scl", "white_value_scale")
                hsdWhiteValueScale.DeviceType = MqttAppModule.StatusTypes.CSV
                hsdWhiteValueScale.Name = sName & jsonKey
                vgColorTemperature = New Generic.List(Of String)({"no-status.png"})
                hsdWhiteValueScale.VGPlist = vgColorTemperature
                sDictKey = hsdWhiteValueScale.SubTopic & jsonKey
                If hsdWhiteValueScale.SubTopic <> "" Then
                    If TasmotaDictionary.ContainsKey(sDictKey) Then TasmotaDictionary.Remove(sDictKey)
                    hsdWhiteValueScale.Parent = Tasmota.Parent
                    TasmotaDictionaryAdd(sDictKey, hsdWhiteValueScale)
                End If

                hsdWhiteValueScale = New HomeAssistantDefinition(sTopic)
                ' Shared-topic white value, enabled only by "white_value":true and scaled from
                ' percent to 0–255 the same way as brightness.
                jsonKey = "white_value"
                sV = GetJSON(jsonKey, jsonKey).ToLower
                bSkip = sV <> "true"
                If bSkip = False Then
                    hsdWhiteValueScale.PayloadTemplate = "{""" & jsonKey & """:<<Round(255*$$VALUE:/100,0)>>}"
                    jsonKey = ":" & jsonKey
                    hsdWhiteValueScale.SubTopic = Tasmota.SubTopic
                    hsdWhiteValueScale.PubTopic = sPubTopic
                    hsdWhiteValueScale.DeviceType = MqttAppModule.StatusTypes.Slider
                    hsdWhiteValueScale.Scale = "255"
                    hsdWhiteValueScale.Name = sName & jsonKey
                    sDictKey = hsdWhiteValueScale.SubTopic & jsonKey
                    If hsdWhiteValueScale.SubTopic <> "" Then
                        If TasmotaDictionary.ContainsKey(sDictKey) Then TasmotaDictionary.Remove(sDictKey)
                        hsdWhiteValueScale.Parent = Tasmota.Parent
                        TasmotaDictionaryAdd(sDictKey, hsdWhiteValueScale)
                    End If
                End If
                ' Sets the main definition's on/off labels. With no value template, the key falls
                ' back to ":state" and commands are sent as {"state":"<label>"}, such as
                ' {"state":"ON"}.
                jsonKey = OnOffDevice()
                If jsonKey = "" Then
                    jsonKey = ":state"
                    Tasmota.PayloadTemplate = "{""state"":""$$LABEL:""}"
                    Tasmota.PubTopic = sPubTopic
                End If

            Case "climate", "fan"
                Dim hsdModeState = New HomeAssistantDefinition(sTopic)
                ' Climate and fan: each mode group has its own state and command topics and a key
                ' that JSONTemplate takes from its state template. Each group is registered only
                ' when its state topic exists.
                jsonKey = JSONTemplate("mode_stat_tpl", "mode_state_template")
                hsdModeState.SubTopic = GetJSON("mode_stat_t", "mode_state_topic")
                hsdModeState.PubTopic = GetJSON("mode_cmd_t", "mode_command_topic")
                Dim sModes As String = GetJSON("modes", "modes")
                ' Default mode list used when the config has none; each mode is paired with the
                ' same image.
                If sModes = "" Then
                    sModes = "auto,cool,dry,heat,fan_only,off"
                End If

                Dim SPL As String() = sModes.Split(New Char() {","c})
                Dim vs As New Generic.List(Of String)
                Dim vg As New Generic.List(Of String)
                For Each sEachOne As String In SPL
                    sEachOne = sEachOne.Replace("""", "")
                    If sEachOne <> "" Then
                        vs.Add(sEachOne)
                        vg.Add("Cool.png")
                    End If
                Next
                hsdModeState.VSPlist = vs
                hsdModeState.VGPlist = vg
                hsdModeState.DeviceType = MqttAppModule.StatusTypes.Button
                hsdModeState.Name = sName & jsonKey
                sDictKey = hsdModeState.SubTopic & jsonKey
                If hsdModeState.SubTopic <> "" Then
                    If TasmotaDictionary.ContainsKey(sDictKey) Then TasmotaDictionary.Remove(sDictKey)
                    hsdModeState.Parent = Tasmota.Parent
                    TasmotaDictionaryAdd(sDictKey, hsdModeState)
                End If

                Dim hsdTempState = New HomeAssistantDefinition(sTopic)
                ' Target temperature as a Number, with its minimum and maximum taken from the
                ' config.
                jsonKey = JSONTemplate("temp_stat_tpl", "temperature_state_template")
                hsdTempState.SubTopic = GetJSON("temp_stat_t", "temperature_state_topic")
                hsdTempState.PubTopic = GetJSON("temp_cmd_t", "temperature_command_topic")
                hsdTempState.MaxTemp = GetJSON("max_temp", "max_temp")
                hsdTempState.MinTemp = GetJSON("min_temp", "min_temp")
                vg = New Generic.List(Of String)({"Thermometer-50.png"})
                hsdTempState.VGPlist = vg
                hsdTempState.DeviceType = MqttAppModule.StatusTypes.Number
                hsdTempState.Name = sName & jsonKey
                sDictKey = hsdTempState.SubTopic & jsonKey
                If hsdTempState.SubTopic <> "" Then
                    If TasmotaDictionary.ContainsKey(sDictKey) Then TasmotaDictionary.Remove(sDictKey)
                    hsdTempState.Parent = Tasmota.Parent
                    TasmotaDictionaryAdd(sDictKey, hsdTempState)
                End If

                Dim hsdCurrTempState = New HomeAssistantDefinition(sTopic)
                ' Current temperature has no command topic, so it is read-only.
                jsonKey = JSONTemplate("curr_temp_tpl", "current_temperature_template")
                hsdCurrTempState.SubTopic = GetJSON("curr_temp_t", "current_temperature_topic")
                hsdCurrTempState.PubTopic = ""
                vg = New Generic.List(Of String)({"Thermometer-10.png"})
                hsdCurrTempState.VGPlist = vg
                hsdCurrTempState.DeviceType = MqttAppModule.StatusTypes.Number
                hsdCurrTempState.Name = sName & jsonKey
                sDictKey = hsdCurrTempState.SubTopic & jsonKey
                If hsdCurrTempState.SubTopic <> "" Then
                    If TasmotaDictionary.ContainsKey(sDictKey) Then TasmotaDictionary.Remove(sDictKey)
                    hsdCurrTempState.Parent = Tasmota.Parent
                    TasmotaDictionaryAdd(sDictKey, hsdCurrTempState)
                End If

                Dim hsdFanSpdState = New HomeAssistantDefinition(sTopic)
                jsonKey = JSONTemplate("fanspd_tpl", "fan_speed_template")
                hsdFanSpdState.SubTopic = GetJSON("spd_stat_t", "speed_state_topic")
                hsdFanSpdState.PubTopic = GetJSON("spd_cmd_t", "speed_command_topic")
                ' Default speeds are low, medium and high.
                sModes = GetJSON("spds", "speeds")
                If sModes = "" Then
                    sModes = "low,medium,high"
                End If

                SPL = sModes.Split(New Char() {","c})
                Dim vsFan As New Generic.List(Of String)
                vg = New Generic.List(Of String)
                For Each sEachOne As String In SPL
                    sEachOne = sEachOne.Replace("""", "")
                    If sEachOne <> "" Then
                        vsFan.Add(sEachOne)
                        vg.Add("fan-state-high.png")
                    End If
                Next
                hsdFanSpdState.VSPlist = vsFan
                hsdFanSpdState.VGPlist = vg
                hsdFanSpdState.DeviceType = MqttAppModule.StatusTypes.Button
                hsdFanSpdState.Name = sName & jsonKey
                sDictKey = hsdFanSpdState.SubTopic & jsonKey
                If hsdFanSpdState.SubTopic <> "" Then
                    If TasmotaDictionary.ContainsKey(sDictKey) Then TasmotaDictionary.Remove(sDictKey)
                    hsdFanSpdState.Parent = Tasmota.Parent
                    TasmotaDictionaryAdd(sDictKey, hsdFanSpdState)
                End If

                Dim hsdPwrModeState = New HomeAssistantDefinition(sTopic)
                jsonKey = JSONTemplate("pr_mode_stat_tpl", "power_mode_state_template")
                hsdPwrModeState.SubTopic = GetJSON("pr_mode_stat_t", "power_mode_state_topic")
                hsdPwrModeState.PubTopic = GetJSON("pr_mode_cmd_t", "power_mode_command_topic")
                ' The power mode list is read from power_mode_value_template and defaults to
                ' off,on.
                sModes = GetJSON("pr_mode_val_tpl", "power_mode_value_template")
                If sModes = "" Then
                    sModes = "off,on"
                End If

                SPL = sModes.Split(New Char() {","c})
                Dim vsPwr = New Generic.List(Of String)
                vg = New Generic.List(Of String)
                For Each sEachOne As String In SPL
                    sEachOne = sEachOne.Replace("""", "")
                    If sEachOne <> "" Then
                        vsPwr.Add(sEachOne)
                        vg.Add("green.png")
                    End If
                Next
                hsdPwrModeState.VSPlist = vsPwr
                hsdPwrModeState.VGPlist = vg
                hsdPwrModeState.DeviceType = MqttAppModule.StatusTypes.Button
                hsdPwrModeState.Name = sName & jsonKey
                sDictKey = hsdPwrModeState.SubTopic & jsonKey
                If hsdPwrModeState.SubTopic <> "" Then
                    If TasmotaDictionary.ContainsKey(sDictKey) Then TasmotaDictionary.Remove(sDictKey)
                    hsdPwrModeState.Parent = Tasmota.Parent
                    TasmotaDictionaryAdd(sDictKey, hsdPwrModeState)
                End If

                Dim hsdFanModeState = New HomeAssistantDefinition(sTopic)
                jsonKey = JSONTemplate("fan_mode_stat_tpl", "fan_mode_state_template")
                hsdFanModeState.SubTopic = GetJSON("fan_mode_stat_t", "fan_mode_state_topic")
                hsdFanModeState.PubTopic = GetJSON("fan_mode_cmd_t", "fan_mode_command_topic")
                ' Default fan modes used when the config lists none.
                sModes = GetJSON("fan_modes", "fan_modes")
                If sModes = "" Then
                    sModes = "AUTO,QUIET,1,2,3,4"
                End If

                SPL = sModes.Split(New Char() {","c})
                Dim vsFanMode As New Generic.List(Of String)
                vg = New Generic.List(Of String)
                For Each sEachOne As String In SPL
                    sEachOne = sEachOne.Replace("""", "")
                    If sEachOne <> "" Then
                        vsFanMode.Add(sEachOne)
                        vg.Add("fan-auto.png")
                    End If
                Next
                hsdFanModeState.VSPlist = vsFanMode
                hsdFanModeState.VGPlist = vg
                hsdFanModeState.DeviceType = MqttAppModule.StatusTypes.Button
                hsdFanModeState.Name = sName & jsonKey
                sDictKey = hsdFanModeState.SubTopic & jsonKey
                If hsdFanModeState.SubTopic <> "" Then
                    If TasmotaDictionary.ContainsKey(sDictKey) Then TasmotaDictionary.Remove(sDictKey)
                    hsdFanModeState.Parent = Tasmota.Parent
                    TasmotaDictionaryAdd(sDictKey, hsdFanModeState)
                End If

                Dim hsdSwingModeState = New HomeAssistantDefinition(sTopic)
                jsonKey = JSONTemplate("swing_mode_stat_tpl", "swing_mode_state_template")
                hsdSwingModeState.SubTopic = GetJSON("swing_mode_stat_t", "swing_mode_state_topic")
                hsdSwingModeState.PubTopic = GetJSON("swing_mode_cmd_t", "swing_mode_command_topic")
                ' Default swing modes used when the config lists none.
                sModes = GetJSON("swing_modes", "swing_modes")
                If sModes = "" Then
                    sModes = "AUTO,1,2,3,4,5,SWING"
                End If

                SPL = sModes.Split(New Char() {","c})
                Dim vsSwingMode As New Generic.List(Of String)
                vg = New Generic.List(Of String)
                For Each sEachOne As String In SPL
                    sEachOne = sEachOne.Replace("""", "")
                    If sEachOne <> "" Then
                        vsSwingMode.Add(sEachOne)
                        vg.Add("swipe-cus-1.png")
                    End If
                Next
                hsdSwingModeState.VSPlist = vsSwingMode
                hsdSwingModeState.VGPlist = vg
                hsdSwingModeState.DeviceType = MqttAppModule.StatusTypes.Button
                hsdSwingModeState.Name = sName & jsonKey
                sDictKey = hsdSwingModeState.SubTopic & jsonKey
                If hsdSwingModeState.SubTopic <> "" Then
                    If TasmotaDictionary.ContainsKey(sDictKey) Then TasmotaDictionary.Remove(sDictKey)
                    hsdSwingModeState.Parent = Tasmota.Parent
                    TasmotaDictionaryAdd(sDictKey, hsdSwingModeState)
                End If

                ' The main definition is registered here under its bare state topic, with ":State"
                ' in its name. Clearing SubTopic afterwards stops the generic registration after
                ' the Select from adding it a second time.
                jsonKey = ""
                Tasmota.PubTopic = GetJSON("cmd_t", "command_topic")
                Tasmota.DeviceType = MqttAppModule.StatusTypes.Button
                Tasmota.Name = sName & ":State"
                If Tasmota.SubTopic <> "" Then
                    sDictKey = Tasmota.SubTopic
                    If TasmotaDictionary.ContainsKey(sDictKey) Then TasmotaDictionary.Remove(sDictKey)
                    TasmotaDictionaryAdd(sDictKey, Tasmota)
                End If
                Tasmota.SubTopic = ""

            Case "cover"
                ' Cover: the labels are close then open, with defaults when the payloads are
                ' absent, and the images follow the same order.
                Tasmota.PubTopic = GetJSONTopic("cmd_t", "command_topic")
                Dim vs As New Generic.List(Of String)
                Dim vg As New Generic.List(Of String)
                Dim sCmd As String = GetJSON("pl_cls", "payload_close")
                If sCmd <> "" Then
                    vs.Add(sCmd)
                Else
                    vs.Add("close")
                End If
                vg.Add("closed.png")

                sCmd = GetJSON("pl_open", "payload_open")
                If sCmd <> "" Then
                    vs.Add(sCmd)
                Else
                    vs.Add("open")
                End If
                vg.Add("open.png")

                ' Key suffix from the dotted value template; it is empty when the template has
                ' none.
                jsonKey = JSONTemplate("val_tpl", "value_template")
                Tasmota.VSPlist = vs
                Tasmota.VGPlist = vg
                Tasmota.DeviceType = MqttAppModule.StatusTypes.Button

            Case "alarm_control_panel"
                ' Alarm panel: six labels in a fixed order, each from its payload key or a
                ' default, each paired by position with one image.
                Tasmota.PubTopic = GetJSONTopic("cmd_t", "command_topic")
                Dim vs As New Generic.List(Of String)
                Dim vg As New Generic.List(Of String)
                Dim sCmd As String = GetJSON("pl_disarm", "payload_disarm")
                If sCmd <> "" Then
                    vs.Add(sCmd)
                Else
                    vs.Add("disarmed")
                End If
                vg.Add("away.png")

                sCmd = GetJSON("pl_arm_home", "payload_arm_home")
                If sCmd <> "" Then
                    vs.Add(sCmd)
                Else
                    vs.Add("armed_home")
                End If
                vg.Add("armed-away.png")

                sCmd = GetJSON("pl_arm_away", "payload_arm_away")
                If sCmd <> "" Then
                    vs.Add(sCmd)
                Else
                    vs.Add("armed_away")
                End If
                vg.Add("armed-awaynodelay.png")

                sCmd = GetJSON("pl_arm_night", "payload_arm_night")
                If sCmd <> "" Then
                    vs.Add(sCmd)
                Else
                    vs.Add("armed_night")
                End If
                vg.Add("armed-awaynodelay.png")

                sCmd = GetJSON("pl_pending", "payload_pending")
                If sCmd <> "" Then
                    vs.Add(sCmd)
                Else
                    vs.Add("pending")
                End If
                vg.Add("userclosing.png")

                sCmd = GetJSON("pl_triggered", "payload_triggered")
                If sCmd <> "" Then
                    vs.Add(sCmd)
                Else
                    vs.Add("triggered")
                End If
                vg.Add("partitioninalarm.png")

                jsonKey = ""
                Tasmota.VSPlist = vs
                Tasmota.VGPlist = vg
                Tasmota.DeviceType = MqttAppModule.StatusTypes.Button

            Case "camera"
                ' Camera: a text definition with a placeholder image and no key suffix.
                Tasmota.DeviceType = MqttAppModule.StatusTypes.Text
                Dim vg As New Generic.List(Of String)({"Image-Not-Selected.png"})
                Tasmota.VGPlist = vg
                jsonKey = ""

            Case "hvac"
                ' Handled like a switch: the command topic plus OnOffDevice labels and its key
                ' suffix.
                Tasmota.PubTopic = GetJSONTopic("cmd_t", "command_topic")
                jsonKey = OnOffDevice()

            Case "lock"
                ' Lock: the labels are lock then unlock, with defaults when the payloads are
                ' absent.
                Tasmota.PubTopic = GetJSONTopic("cmd_t", "command_topic")
                Dim vs As New Generic.List(Of String)
                Dim vg As New Generic.List(Of String)
                Dim sCmd As String = GetJSON("pl_lock", "payload_lock")
                If sCmd <> "" Then
                    vs.Add(sCmd)
                Else
                    vs.Add("lock")
                End If
                vg.Add("locked.gif")

                sCmd = GetJSON("pl_unlk", "payload_unlock")
                If sCmd <> "" Then
                    vs.Add(sCmd)
                Else
                    vs.Add("unlock")
                End If
                vg.Add("open.png")

                jsonKey = ""
                Tasmota.VSPlist = vs
                Tasmota.VGPlist = vg
                Tasmota.DeviceType = MqttAppModule.StatusTypes.Button

            Case "vacuum"
                ' Vacuum: only an effect-list definition is built, and clearing the main SubTopic
                ' at the end keeps the main definition out of the dictionary.
                Dim hsd As HomeAssistantDefinition = New HomeAssistantDefinition(sTopic)

                hsd.PubTopic = GetJSONTopic("fx_cmd_t", "effect_command_topic")
                hsd.SubTopic = GetJSONTopic("fx_stat_t", "_effectstate_topic")
                jsonKey = GetJSONKey("fx_val_tpl", "effect_value_template")
                Dim sStatLst As String = GetJSON("fx_list", "fx_list").Replace("""", "")
                Dim SPL As String() = sStatLst.Split(New Char() {","c})
                Dim vs As New Generic.List(Of String)
                Dim vg As New Generic.List(Of String)
                For Each sEachOne As String In SPL
                    sEachOne = sEachOne.Replace("""", "")
                    If sEachOne <> "" Then
                        vs.Add(sEachOne)
                        vg.Add("daytime.png")
                    End If
                Next
                hsd.VSPlist = vs
                hsd.VGPlist = vg
                hsd.DeviceType = MqttAppModule.StatusTypes.List
                hsd.Name = sName & jsonKey
                sDictKey = hsd.SubTopic & jsonKey
                If hsd.SubTopic <> "" Then
                    If TasmotaDictionary.ContainsKey(sDictKey) Then TasmotaDictionary.Remove(sDictKey)
                    hsd.Parent = Tasmota.Parent
                    TasmotaDictionaryAdd(sDictKey, hsd)
                End If
                Tasmota.SubTopic = ""

            ' No type-specific setup here. The main definition is still registered below when it
            ' has a state topic, using whatever jsonKey currently holds.
            Case "remote"

            Case Else

        End Select

        ' Generic registration: state topic "stat/dev/RESULT" with key ":POWER" is stored under
        ' "stat/dev/RESULT:POWER" and named "<name>:POWER".
        If Tasmota.SubTopic <> "" Then
            sDictKey = Tasmota.SubTopic & jsonKey
            Tasmota.Name = sName & jsonKey
            If TasmotaDictionary.ContainsKey(sDictKey) Then TasmotaDictionary.Remove(sDictKey)
            TasmotaDictionaryAdd(sDictKey, Tasmota)
        End If

        ' Availability definition: the labels are not-available then available, defaulting to
        ' offline/online, and are paired with red and green. It is keyed by the bare topic under
        ' parent "Availability", so configs that share a topic overwrite the same entry.
        If sLWTTopic <> "" Then
            Dim sV2 As String = GetJSON("pl_not_avail", "payload_not_available")
            If sV2 <> "" Then vspLWT.Add(sV2)
            sV2 = GetJSON("pl_avail", "payload_available")
            If sV2 <> "" Then vspLWT.Add(sV2)
            If vspLWT.Count = 0 Then
                vspLWT.Add("offline")
                vspLWT.Add("online")
            End If

            Dim vgLWT As New Generic.List(Of String)
            vgLWT.Add("red.png")
            vgLWT.Add("green.png")
            Dim hsd As New HomeAssistantDefinition(sTopic)
            hsd.SubTopic = sLWTTopic
            hsd.VSPlist = vspLWT
            hsd.Name = sName & ":LWT"
            hsd.DeviceType = MqttAppModule.StatusTypes.Button
            hsd.VGPlist = vgLWT
            If TasmotaDictionary.ContainsKey(sLWTTopic) Then
                TasmotaDictionary.Remove(sLWTTopic)
            End If
            hsd.Parent = "Availability"
            TasmotaDictionaryAdd(sLWTTopic, hsd)

        End If

        ' Logs every dictionary key joined with ";". An empty dictionary gives a zero-length array
        ' and an empty list.
        Dim arrKeys2 As Dictionary(Of String, HomeAssistantDefinition).KeyCollection = TasmotaDictionary.Keys
        Dim arrKeys3(arrKeys2.Count - 1) As String
        arrKeys2.CopyTo(arrKeys3, 0)
        hsCommon.hsWritelog("zalreVex Debug", "HA Dictionary " & Join(arrKeys3, ";"))

        Return True

    End Function

    ''' <summary>
    ''' Builds the main definition's labels: the off payload, then the on payload, each only if
    ''' present, and OFF/ON when both are missing; if only one is present, there is a single label.
    ''' Tasmota must already exist. Returns the value-template key suffix, or "" when there is none.
    ''' </summary>
    Private Function OnOffDevice() As String
        Dim vs As New Generic.List(Of String)
        Dim sCmd As String = GetJSON("pl_off", "payload_off")
        If sCmd <> "" Then
            vs.Add(sCmd)
        End If
        sCmd = GetJSON("pl_on", "payload_on")
        If sCmd <> "" Then
            vs.Add(sCmd)
        End If
        If vs.Count = 0 Then
            vs.Add("OFF")
            vs.Add("ON")
        End If
        Tasmota.VSPlist = vs
        Tasmota.DeviceType = MqttAppModule.StatusTypes.Button
        Return GetJSONKey("val_tpl", "value_template")

    End Function

    ''' <summary>
    ''' Extracts a dotted key from a template. In "{{ value_json.mode }}", "value_json." starts at
    ''' 4, so the key starts at 15 and the next space is at 19; Substring(14, 4) gives "mode" and
    ''' the result is ":mode". Returns "" when there is no "value_json." or no space after the key.
    ''' </summary>
    Private Function JSONTemplate(sTemplate As String, sAltTemplate As String) As String
        Dim sTmpl As String = GetJSON(sTemplate, sAltTemplate)
        If sTmpl <> "" Then
            Dim i As Integer = InStr(sTmpl, "value_json.")
            If i > 0 Then
                i = i + 11
                Dim i2 = InStr(i, sTmpl, " ")
                If i2 > 0 Then
                    Return ":" & sTmpl.Substring(i - 1, i2 - i)
                End If
            End If
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Expands every "~" in the value: with "~" set to "dev1", "~/state" becomes "dev1/state".
    ''' Missing keys stay "".
    ''' </summary>
    Private Function GetJSONTopic(sKey As String, sAltKey As String) As String
        Dim sTopicValue As String = GetJSON(sKey, sAltKey)
        If sTopicValue <> "" Then
            sTopicValue = sTopicValue.Replace("~", sBaseTopic)
        End If
        Return sTopicValue
    End Function

    ''' <summary>
    ''' Turns a value template into a key suffix. Bracket form: in "{{ value_json['POWER'] }}", "["
    ''' ends at 14 and the "]" is at 22, so Substring(15, 5) gives "POWER". The text up to the next
    ''' "}" adds further keys, so "['a']['b']" yields ":a:b". Dot form stops at the first "}", "["
    ''' or "." after the key, so "{{ value_json.ENERGY.Power }}" yields ":ENERGY".
    ''' </summary>
    Private Function GetJSONKey(sKeyIn As String, sAltKey As String) As String
        Dim s As String = GetJSON(sKeyIn, sAltKey)
        If s <> "" Then
            Dim sKey As String = ""
            Dim i As Integer = InStr(s, "value_json[")
            If i > 0 Then
                i = i + 11
                Dim i2 = InStr(i, s, "]")
                If i2 > 0 Then
                    sKey = s.Substring(i, i2 - i - 2)
                    Dim i3 = InStr(i2, s, "}") ' value_json[ found; a further key such as value_json['a']['b'] is appended as well
                    If i3 > 0 Then
                        Return (":" & sKey & s.Substring(i2, i3 - i2 - 1).Replace(".", ":").Replace("'", "").Replace("]", "").Replace("[", ":")).Trim()
                    End If
                End If
            Else
                ' InStrRev picks the last occurrence when the template names value_json more than
                ' once.
                i = InStrRev(s, "value_json.")
                If i > 0 Then
                    i = i + 11
                    Dim iEnd As Integer = InStr(i, s, "}")
                    Dim iKey As Integer = InStr(i, s, "[")
                    Dim iKeyAlt As Integer = InStr(i, s, ".")
                    If iKey > 0 AndAlso iKey < iEnd Then iEnd = iKey
                    If iKeyAlt > 0 AndAlso iKeyAlt < iEnd Then iEnd = iKeyAlt
                    If iEnd > 0 Then
                        Return (":" & s.Substring(i - 1, iEnd - i)).Trim()
                    End If
                End If
            End If
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Finds "\"key\":", trying the short key first and then the long one. The quotes are part of
    ''' the search, so "stat_t" does not match inside "mode_stat_t". The value starts right after
    ''' the colon: quoted values end at the next quote, arrays end at "]" (returning the inner
    ''' text), and anything else ends at the next comma. For example, {"max_temp":30,...} gives
    ''' "30". Returns "" when the key is missing or no terminator follows.
    ''' </summary>
    Private Function GetJSON(ByVal sKey As String, sAltKey As String) As String
        Dim k As Integer = InStr(sPayload, """" & sKey & """:")
        If k = 0 Then
            k = InStr(sPayload, """" & sAltKey & """:")
            If k = 0 Then
                Return ""
            Else
                k = k + (sAltKey.Length + 3)
            End If
        Else
            k = k + (sKey.Length + 3)
        End If

        Dim sTerm As String
        ' k is 1-based and points at the value's first character, so k - 1 is the same position
        ' for the 0-based Substring.
        Dim sTest As String = sPayload.Substring(k - 1, 1)
        If sTest = """" Then
            sTerm = """"
        ElseIf sTest = "[" Then
            sTerm = "]"
        Else sTerm = ","
        End If

        ' The search starts one past the first character, so an opening quote is not taken as its
        ' own terminator.
        Dim k2 As Integer = InStr(k + 1, sPayload, sTerm)

        If k2 = 0 Then
            Return ""
        Else
            If sTerm = "," Then
                ' An unquoted value keeps its first character. Quoted and bracketed values skip
                ' the opening delimiter and stop before the terminator.
                Return (sPayload.Substring(k - 1, k2 - k)).Trim()
            Else Return (sPayload.Substring(k, k2 - k - 1)).Trim()
            End If
        End If

    End Function

    ''' <summary>
    ''' Plain keys are added directly, so callers remove any existing entry first. Keys starting
    ''' with "+" have "+/+" replaced by each entry of gArrOMGTopic, so "+/+/status" with "home/gw"
    ''' gives "home/gw/status". An existing expanded key is left as it is, and when gArrOMGTopic is
    ''' Nothing the key is dropped.
    ''' </summary>
    Private Sub TasmotaDictionaryAdd(sKey As String, sValue As HomeAssistantDefinition)
        If Not sKey.StartsWith("+") Then
            TasmotaDictionary.Add(sKey, sValue)
        ElseIf gArrOMGTopic IsNot Nothing Then
            For Each sTopic In gArrOMGTopic
                Dim sTest As String = sKey.Replace("+/+", sTopic)
                If Not TasmotaDictionary.ContainsKey(sTest) Then TasmotaDictionary.Add(sTest, sValue)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Publishes a discovery config for one HomeSeer feature. The payload uses the same abbreviated
    ''' keys that HomeAssistantConfig reads back.
    ''' </summary>
    Friend Sub PublishDiscovery(oMQTT As MqttReport)

        Dim ref As Integer = oMQTT.Ref
        Dim df As HomeSeer.PluginSdk.Devices.HsFeature = hs.GetFeatureByRef(ref)
        ' Reads the DeviceType property as TypeInfo and takes its numeric type code for the Select
        ' below.
        Dim eType As HomeSeer.PluginSdk.Devices.Identification.EDeviceType = CType(CType(hs.GetPropertyByRef(ref, HomeSeer.PluginSdk.Devices.EProperty.DeviceType), HomeSeer.PluginSdk.Devices.Identification.TypeInfo).Type, HomeSeer.PluginSdk.Devices.Identification.EDeviceType)
        Dim typeCode As Integer = CInt(eType)
        Dim sType As String

        ' A feature without a Source has no command topic; for type code 0 it is published as a
        ' sensor rather than a switch.
        Dim bSenssorOnly As Boolean = (oMQTT.Source = "")
        Dim sName As String = CStr(hs.GetPropertyByRef(oMQTT.Ref, HomeSeer.PluginSdk.Devices.EProperty.Name).Replace(" ", ""))

        ' Type codes not listed here return without publishing anything.
        Select Case typeCode

            Case 1
                sType = "binary_sensor"
            Case 10
                sType = "media_player"
            Case 0
                If bSenssorOnly Then
                    sType = "sensor"
                Else
                    sType = "switch"
                End If
            Case 2
                sType = "fan"
            Case 7
                sType = "switch"
            Case 8
                sType = "climate"
            Case 5
                sType = "switch"
            Case 4
                sType = "lock"
            Case 9
                sType = "binary_sensor"
            Case 6
                sType = "remote"

            Case Else
                Exit Sub

        End Select

        Dim sb As New Text.StringBuilder
        sb.Append("{""name"":""")
        sb.Append(sName.Replace(" ", ""))

        sb.Append(""",""stat_t"":""")
        sb.Append(oMQTT.Topic)
        sb.Append("""")
        ' cmd_t is written only when the feature has a Source.
        If Not bSenssorOnly AndAlso oMQTT.Source <> "" Then

            sb.Append(",""cmd_t"":""")
            sb.Append(oMQTT.Source)
            sb.Append("""")
        End If

        ' Availability uses the broker's LWT topic with the payloads Online and Offline.
        sb.Append(",""avty_t"":""")
        sb.Append(gLWTTopic(oMQTT.Broker))

        sb.Append(""",""pl_avail"":""Online"",""pl_not_avail"":""Offline""}")

        ' For example, ref 42 as a switch gives
        ' "homeassistant/switch/HomeSeer/HSDevice_42/config"; the ref keeps the topic unique per
        ' feature.
        Dim sDiscoTopic As String = "homeassistant/" & sType & "/HomeSeer/HSDevice_" & ref.ToString & "/config"
        Dim sPayload As String = sb.ToString
        ' Sent on the feature's own broker with the default QoS and True as the last argument,
        ' then passed to StatPublish with the feature's History value.
        oMQTTClient(oMQTT.Broker).Publish(sDiscoTopic, sPayload, gDefaultQOS, True)
        StatPublish(sDiscoTopic, sPayload, oMQTT.History)

        sb = Nothing

    End Sub

End Class
