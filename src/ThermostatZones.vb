' Holds one thermostat zone record as parsed by Newtonsoft.Json, with no behaviour of its own.
' Each JsonProperty attribute binds one snake_case JSON key to the property below it. Fields the
' payload may send as numbers, text or null are typed Object, so the caller decides how to convert
' them after deserialization.
Imports Newtonsoft.Json

Class ThermostatZones
    ''' <summary>
    ''' Newtonsoft builds the object through this parameterless constructor and then assigns each
    ''' matched property. Keys absent from the JSON leave defaults: 0, False or Nothing.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' The attribute's string fixes the JSON key. Renaming the property, or the mixed casing seen
    ''' below, does not change which key is read or written.
    ''' </summary>
    <JsonProperty("id")>
    Public Property Id As Integer
    <JsonProperty("xxl_thermostat_id")>
    Public Property Xxl_thermostat_id As Integer
    <JsonProperty("name")>
    Public Property Name As String
    <JsonProperty("tid")>
    Public Property Tid As Integer
    <JsonProperty("display_temp_f")>
    Public Property Display_temp_f As Double
    <JsonProperty("display_temp_c")>
    Public Property Display_temp_c As Double
    ''' <summary>
    ''' As Object, this takes whatever token arrives: a JSON number becomes a Long or Double, text a
    ''' String, null Nothing, and an object a JObject. Check the runtime type before converting.
    ''' </summary>
    <JsonProperty("cooling_setpoint")>
    Public Property Cooling_setpoint As Object
    <JsonProperty("heating_setpoint")>
    Public Property Heating_setpoint As Object
    <JsonProperty("zone_mode")>
    Public Property Zone_mode As String
    <JsonProperty("created_at")>
    Public Property Created_at As String
    <JsonProperty("updated_at")>
    Public Property Updated_at As String
    <JsonProperty("requested_zone_mode")>
    Public Property Requested_zone_mode As String
    <JsonProperty("schedule_mode_status")>
    Public Property Schedule_mode_status As String
    <JsonProperty("zone_manual_status")>
    Public Property Zone_manual_status As String
    <JsonProperty("preset_selected")>
    Public Property Preset_selected As String
    ''' <summary>
    ''' A JSON null here cannot go into the non-nullable Integer, and Newtonsoft raises an error by
    ''' default. A missing key just leaves 0.
    ''' </summary>
    <JsonProperty("preset_cool1")>
    Public Property Preset_cool1 As Integer
    <JsonProperty("preset_heat1")>
    Public Property Preset_heat1 As Integer
    ''' <summary>
    ''' The lowercase name is harmless because the attribute still binds "preset_cool2".
    ''' </summary>
    <JsonProperty("preset_cool2")>
    Public Property preset_cool2 As Integer
    <JsonProperty("preset_heat2")>
    Public Property Preset_heat2 As Integer
    <JsonProperty("preset_cool3")>
    Public Property Preset_cool3 As Integer
    <JsonProperty("preset_heat3")>
    Public Property Preset_heat3 As Integer
    <JsonProperty("manual_heating_setpoint")>
    Public Property manual_heating_setpoint As Object
    <JsonProperty("manual_cooling_setpoint")>
    Public Property Manual_cooling_setpoint As Object
    <JsonProperty("slot")>
    Public Property Slot As Integer
    <JsonProperty("on_off_code")>
    Public Property On_off_code As String
    ''' <summary>
    ''' Kept as a String, so code reading it must compare text rather than test a Boolean.
    ''' </summary>
    <JsonProperty("scheduling_enabled")>
    Public Property scheduling_enabled As String
    <JsonProperty("schedule_status")>
    Public Property Schedule_status As String
    <JsonProperty("current_schedule_uid")>
    Public Property Current_schedule_uid As String
    <JsonProperty("current_period_uid")>
    Public Property Current_period_uid As String
    <JsonProperty("manual_duration")>
    Public Property Manual_duration As Integer
    <JsonProperty("last_zone_mode")>
    Public Property Last_zone_mode As String
    <JsonProperty("activated_at")>
    Public Property Activated_at As String
    <JsonProperty("activation_state")>
    Public Property Activation_state As String
    <JsonProperty("occupancy_override_mode")>
    Public Property Occupancy_override_mode As Object
    <JsonProperty("setpoint_expiration_time")>
    Public Property Setpoint_expiration_time As Object
    <JsonProperty("setpoint_degree_limit_enabled")>
    Public Property Setpoint_degree_limit_enabled As Object
    <JsonProperty("setpoint_degree_limit")>
    Public Property Setpoint_degree_limit As Object
    <JsonProperty("occupancy_override_enabled")>
    Public Property Occupancy_override_enabled As Object
    <JsonProperty("occupancy_override_time")>
    Public Property Occupancy_override_time As Object
    <JsonProperty("occupancy_override_start_date")>
    Public Property Occupancy_override_start_date As Object
    <JsonProperty("occupancy_override_start_time")>
    Public Property Occupancy_override_start_time As Object
    <JsonProperty("last_requested_zone_mode")>
    Public Property Last_requested_zone_mode As String
    <JsonProperty("zone_control_allowed")>
    Public Property Zone_control_allowed As String
    <JsonProperty("active_comfort_profile_id")>
    Public Property Active_comfort_profile_id As Object
    <JsonProperty("setpoint_status")>
    Public Property Setpoint_status As String
    <JsonProperty("zone_status")>
    Public Property Zone_status As String
    ''' <summary>
    ''' A nested schedule object arrives as a JObject inside this Object property and must be read
    ''' through that API.
    ''' </summary>
    <JsonProperty("current_schedule")>
    Public Property Current_schedule As Object
    <JsonProperty("permanent_hold")>
    Public Property Permanent_hold As Boolean
    <JsonProperty("temperature")>
    Public Property Temperature As Integer
    <JsonProperty("temperature_valid")>
    Public Property Temperature_valid As Boolean
    <JsonProperty("hold_time")>
    Public Property Hold_time As Double
    <JsonProperty("time_zone_offset")>
    Public Property Time_zone_offset As Integer
    ''' <summary>
    ''' For both arrays, a missing key or a JSON null leaves Nothing, while [] yields a zero-length
    ''' array. Test for Nothing before looping.
    ''' </summary>
    <JsonProperty("presets")>
    Public Property Presets As String()
    <JsonProperty("serialized_indoor_sensors")>
    Public Property Serialized_indoor_sensors As ThermostatSensor()
    <JsonProperty("supports_room_iq")>
    Public Property Supports_room_iq As Boolean
    ''' <summary>
    ''' The value is stored as received, and nothing in this class requests it.
    ''' </summary>
    <JsonProperty("request_sensor_state_href")>
    Public Property Request_sensor_state_href As String
End Class
