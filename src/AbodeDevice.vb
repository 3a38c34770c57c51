' Holds one device record from a JSON response, filled by Newtonsoft.Json through the key named in
' each JsonProperty attribute. Fields whose JSON shape can vary are typed Object, so they keep
' whatever token Newtonsoft builds for them. The faults and actions entries are handed on to their
' own classes as a nested object and an array. A key absent from the JSON leaves its property at
' the default: Nothing for String, Object and class types, 0 for Integer.
Imports Newtonsoft.Json

''' <summary>
''' With no access modifier the class is Friend, so only code in this assembly can use it directly.
''' </summary>
Class AbodeDevice
    <JsonProperty("id")> Public Property Id As String
    <JsonProperty("type_tag")> Public Property Type_tag As String
    <JsonProperty("type")> Public Property [Type] As String
    <JsonProperty("name")> Public Property Name As String
    <JsonProperty("area")> Public Property Area As String
    <JsonProperty("zone")> Public Property Zone As String
    <JsonProperty("sort_order")> Public Property Sort_order As String
    ''' <summary>
    ''' Flags such as this are held as String, so Newtonsoft stores a JSON number or boolean here as
    ''' its text form, and callers must compare text rather than numbers.
    ''' </summary>
    <JsonProperty("is_window")> Public Property Is_window As String
    <JsonProperty("bypass")> Public Property Bypass As String
    <JsonProperty("schar_24hr")> Public Property Schar_24hr As String
    <JsonProperty("sresp_24hr")> Public Property Sresp_24hr As String
    <JsonProperty("sresp_mode_0")> Public Property Sresp_mode_0 As String
    <JsonProperty("sresp_entry_0")> Public Property Sresp_entry_0 As String
    <JsonProperty("sresp_exit_0")> Public Property Sresp_exit_0 As String
    <JsonProperty("group_name")> Public Property Group_name As String
    <JsonProperty("group_id")> Public Property Group_id As String
    <JsonProperty("default_group_id")> Public Property Default_group_id As String
    <JsonProperty("sort_id")> Public Property Sort_id As String
    <JsonProperty("sresp_mode_1")> Public Property Sresp_mode_1 As String
    <JsonProperty("sresp_entry_1")> Public Property Sresp_entry_1 As String
    <JsonProperty("sresp_exit_1")> Public Property Sresp_exit_1 As String
    <JsonProperty("sresp_mode_2")> Public Property Sresp_mode_2 As String
    <JsonProperty("sresp_entry_2")> Public Property Sresp_entry_2 As String
    ''' <summary>
    ''' Binding follows the attribute key, so the lowercase identifier here has no effect on which
    ''' JSON field fills it.
    ''' </summary>
    <JsonProperty("sresp_exit_2")> Public Property sresp_exit_2 As String
    <JsonProperty("sresp_mode_3")> Public Property Sresp_mode_3 As String
    <JsonProperty("uuid")> Public Property Uuid As String
    <JsonProperty("sresp_entry_3")> Public Property Sresp_entry_3 As String
    <JsonProperty("sresp_exit_3")> Public Property Sresp_exit_3 As String
    <JsonProperty("sresp_mode_4")> Public Property Sresp_mode_4 As String
    <JsonProperty("sresp_entry_4")> Public Property Sresp_entry_4 As String
    <JsonProperty("sresp_exit_4")> Public Property Sresp_exit_4 As String
    <JsonProperty("version")> Public Property Version As String
    <JsonProperty("origin")> Public Property Origin As String
    <JsonProperty("has_subscription")> Public Property Has_subscription As String
    <JsonProperty("onboard")> Public Property Onboard As String
    <JsonProperty("s2_grnt_keys")> Public Property S2_grnt_keys As String
    <JsonProperty("s2_dsk")> Public Property S2_dsk As String
    <JsonProperty("s2_propty")> Public Property S2_propty As String
    <JsonProperty("s2_keys_valid")> Public Property S2_keys_valid As String
    <JsonProperty("zwave_secure_protocol")> Public Property Zwave_secure_protocol As String
    ''' <summary>
    ''' Typed Object so that a string, null or nested value all deserialize without error, and
    ''' readers must check the runtime type before use.
    ''' </summary>
    <JsonProperty("control_url")> Public Property Control_url As Object
    <JsonProperty("control_url_snapshot")> Public Property Control_url_snapshot As Object
    <JsonProperty("deep_link")> Public Property Deep_link As String
    <JsonProperty("status_color")> Public Property Status_color As String
    ''' <summary>
    ''' Deserialized by the AbodeDeviceFaults class, and left Nothing when the key is absent or
    ''' null.
    ''' </summary>
    <JsonProperty("faults")> Public Property Faults As AbodeDeviceFaults
    <JsonProperty("status")> Public Property Status As String
    <JsonProperty("status_display")> Public Property Status_display As String
    <JsonProperty("statuses")> Public Property statuses As Object
    <JsonProperty("status_ex")> Public Property status_ex As String
    ''' <summary>
    ''' Read as an array, so the JSON value is expected to be a list; each element becomes one
    ''' AbodeDeviceActions instance.
    ''' </summary>
    <JsonProperty("actions")> Public Property Actions As AbodeDeviceActions()
    ''' <summary>
    ''' With no attribute, Newtonsoft matches this property by name, ignoring case when no exact
    ''' match exists, so a "status_icons" key still fills it.
    ''' </summary>
    Public Property Status_icons As Object
    <JsonProperty("icon")> Public Property Icon As String
    <JsonProperty("sresp_trigger")> Public Property Sresp_trigger As String
    <JsonProperty("sresp_restore")> Public Property Sresp_restore As String
    <JsonProperty("siren_default")> Public Property Siren_default As Object
    <JsonProperty("siren_default_ext2")> Public Property Siren_default_ext2 As Object
    ''' <summary>
    ''' The attribute key is capitalised, but Newtonsoft falls back to a case-insensitive match, so
    ''' a lowercase key also binds here.
    ''' </summary>
    <JsonProperty("Occupancy_timer")> Public Property occupancy_timer As Object
    <JsonProperty("Sensitivity")> Public Property sensitivity As Object
    <JsonProperty("model")> Public Property Model As Object
    <JsonProperty("is_motion_sensor")> Public Property Is_motion_sensor As Object
    ''' <summary>
    ''' Unlike the String flags, this is an Integer, so the JSON value must convert to a number; a
    ''' JSON null cannot be stored in it.
    ''' </summary>
    <JsonProperty("is_new_camera")> Public Property Is_new_camera As Integer
    <JsonProperty("stream_quality")> Public Property Stream_quality As Integer
    <JsonProperty("camera_mac")> Public Property Camera_mac As String
    <JsonProperty("privacy")> Public Property privacy As String
    <JsonProperty("enable_audio")> Public Property Enable_audio As Integer
    <JsonProperty("alarm_video")> Public Property Alarm_video As String
    <JsonProperty("pre_alarm_video")> Public Property Pre_alarm_video As String
    <JsonProperty("mic_volume")> Public Property Mic_volume As String
    <JsonProperty("speaker_volume")> Public Property Speaker_volume As String
    <JsonProperty("mic_default_volume")> Public Property Mic_default_volume As Integer
    <JsonProperty("speaker_default_volume")> Public Property Speaker_default_volume As Integer
    <JsonProperty("bandwidth")> Public Property Bandwidth As Object
    <JsonProperty("volume")> Public Property Volume As Object
    <JsonProperty("video_flip")> Public Property Video_flip As String
    <JsonProperty("hframe")> Public Property Hframe As String
    ''' <summary>
    ''' Kept as Object because the value can arrive as either a number or text, and the field must
    ''' accept both without failing the whole record.
    ''' </summary>
    <JsonProperty("signal_strength")> Public Property Signal_strength As Object
    <JsonProperty("battery_voltage")> Public Property Battery_voltage As Object
End Class
