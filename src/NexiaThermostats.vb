' Holds one thermostat record as read from JSON by Newtonsoft.Json. Each property is bound to a
' snake_case JSON key through its JsonProperty attribute, not through its own name. The class has
' no logic of its own. Deserialization fills it, callers read the properties, and nested zone
' records come along in the Zones array. A key missing from the JSON leaves its property at the
' default: Nothing for strings, Object values and the array, and False, 0 or 0.0 for value types.
Imports Newtonsoft.Json

''' <summary>
''' The class has no access modifier, so it is Friend and visible only inside its own assembly.
''' Json.NET builds it through the implicit parameterless constructor and then sets each public
''' property it finds a key for.
''' </summary>
Class NexiaThermostats
    <JsonProperty("id")>
    Public Property Id As Integer

    <JsonProperty("pin")>
    Public Property Pin As String

    <JsonProperty("is_setup")>
    Public Property Is_setup As Boolean

    ''' <summary>
    ''' This field, like created_at, updated_at, current_time and enrolled_at, is typed as String
    ''' rather than a date type. Code that compares, sorts or does arithmetic on these moments must
    ''' parse them first.
    ''' </summary>
    <JsonProperty("expires_at")>
    Public Property Expires_at As String

    <JsonProperty("account_id")>
    Public Property Account_id As Integer

    <JsonProperty("house_id")>
    Public Property House_id As Integer

    <JsonProperty("created_at")>
    Public Property Created_at As String

    <JsonProperty("updated_at")>
    Public Property Updated_at As String

    <JsonProperty("auid")>
    Public Property Auid As String

    <JsonProperty("serial_number")>
    Public Property Serial_number As String

    <JsonProperty("dealer_guid")>
    Public Property Dealer_guid As String

    <JsonProperty("dealer_account_number")>
    Public Property Dealer_account_number As String

    <JsonProperty("operating_mode")>
    Public Property Operating_mode As String

    <JsonProperty("system_code")>
    Public Property System_code As String

    <JsonProperty("fan_mode")>
    Public Property Fan_mode As String

    <JsonProperty("current_time")>
    Public Property Current_time As String

    <JsonProperty("installation_locked")>
    Public Property Installation_locked As Boolean

    <JsonProperty("have_odt")>
    Public Property Have_odt As Boolean

    ''' <summary>
    ''' Object-typed properties take whatever token the JSON holds. A null stays Nothing, and a
    ''' number or string arrives as a boxed primitive. A nested object or array arrives as a
    ''' Json.NET JObject or JArray, so readers must check the runtime type before casting.
    ''' </summary>
    <JsonProperty("raw_outdoor_temperature")>
    Public Property Raw_outdoor_temperature As Object

    <JsonProperty("have_rh")>
    Public Property Have_rh As Boolean

    ''' <summary>
    ''' Double properties accept both integral and fractional JSON numbers, so 45 and 45.5 both
    ''' load. With default serializer settings, a JSON null for this or any other Integer, Boolean
    ''' or Double property makes deserialization fail, because these types are not nullable.
    ''' </summary>
    <JsonProperty("raw_relative_humidity")>
    Public Property Raw_relative_humidity As Double

    <JsonProperty("outdoor_state")>
    Public Property Outdoor_state As String

    <JsonProperty("heat_active")>
    Public Property Heat_active As Boolean

    <JsonProperty("temperature_deadband")>
    Public Property Temperature_deadband As Double

    <JsonProperty("zoning_enabled")>
    Public Property Zoning_enabled As Boolean

    <JsonProperty("notified_for_temperature")>
    Public Property Notified_for_temperature As Object

    <JsonProperty("temperature_blackout")>
    Public Property Temperature_blackout As Object

    ''' <summary>
    ''' The high limit is an Integer while the low limit below is a String. Checking a value against
    ''' both bounds therefore needs the low limit converted to a number first.
    ''' </summary>
    <JsonProperty("temperature_high_limit")>
    Public Property Temperature_high_limit As Integer

    ''' <summary>
    ''' A JSON number under this key is stored as its text. For example, 55 becomes "55", so numeric
    ''' comparison with the Integer high limit is not direct.
    ''' </summary>
    <JsonProperty("temperature_low_limit")>
    Public Property Temperature_low_limit As String

    <JsonProperty("system_name")>
    Public Property System_name As Object

    <JsonProperty("instance_number")>
    Public Property Instance_number As Integer

    <JsonProperty("blower_active")>
    Public Property Blower_active As Boolean

    <JsonProperty("emergency_heat_supported")>
    Public Property Emergency_heat_supported As Boolean

    <JsonProperty("emergency_heat_active")>
    Public Property Emergency_heat_active As Boolean

    <JsonProperty("name")>
    Public Property Name As String

    <JsonProperty("current_relative_humidity")>
    Public Property Current_relative_humidity As Double

    <JsonProperty("humidify_allowed")>
    Public Property Humidify_allowed As Boolean

    <JsonProperty("dehumidify_allowed")>
    Public Property Dehumidify_allowed As Boolean

    <JsonProperty("humidify_setpoint")>
    Public Property Humidify_setpoint As Double

    <JsonProperty("dehumidify_setpoint")>
    Public Property Dehumidify_setpoint As Double

    <JsonProperty("frost_index")>
    Public Property Frost_index As Integer

    <JsonProperty("dealer_phone_number")>
    Public Property Dealer_phone_number As String

    <JsonProperty("manufacturer_code")>
    Public Property Manufacturer_code As String

    <JsonProperty("dev_build_number")>
    Public Property Dev_build_number As String

    <JsonProperty("firmware_build_name")>
    Public Property Firmware_build_name As String

    <JsonProperty("onboard_device_id")>
    Public Property Onboard_device_id As Object

    <JsonProperty("onboard_device_type")>
    Public Property Onboard_device_type As Object

    <JsonProperty("enrollment_failure")>
    Public Property Enrollment_failure As Object

    <JsonProperty("scale")>
    Public Property Scale As String

    <JsonProperty("system_guid")>
    Public Property System_guid As String

    <JsonProperty("enrolled_at")>
    Public Property Enrolled_at As String

    <JsonProperty("smart_optimizer_running")>
    Public Property Smart_optimizer_running As Boolean

    <JsonProperty("demand_response_start")>
    Public Property Demand_response_start As Object

    <JsonProperty("demand_response_end")>
    Public Property Demand_response_end As Object

    <JsonProperty("demand_response_status")>
    Public Property Demand_response_status As Object

    <JsonProperty("last_operating_state")>
    Public Property Last_operating_state As String

    <JsonProperty("occupied_tid")>
    Public Property Occupied_tid As Object

    <JsonProperty("unoccupied_tid")>
    Public Property Unoccupied_tid As Object

    ''' <summary>
    ''' Fan speed and its minimum and maximum are Doubles, so code that places the current speed
    ''' within the range works in floating point.
    ''' </summary>
    <JsonProperty("fan_speed")>
    Public Property Fan_speed As Double

    <JsonProperty("min_fan_speed")>
    Public Property Min_fan_speed As Double

    <JsonProperty("max_fan_speed")>
    Public Property Max_fan_speed As Double

    <JsonProperty("fan_circulation_time")>
    Public Property Fan_circulation_time As Integer

    <JsonProperty("compressor_speed")>
    Public Property Compressor_speed As Object

    <JsonProperty("requested_compressor_speed")>
    Public Property Requested_compressor_speed As Object

    <JsonProperty("fan_type")>
    Public Property Fan_type As String

    <JsonProperty("has_variable_speed_compressor")>
    Public Property Has_variable_speed_compressor As Boolean

    <JsonProperty("has_heatpump")>
    Public Property Has_heatpump As Boolean

    <JsonProperty("quiet_mode_enabled")>
    Public Property Quiet_mode_enabled As Boolean

    <JsonProperty("last_listened_to_at")>
    Public Property Last_listened_to_at As Object

    <JsonProperty("model_number")>
    Public Property Model_number As String

    <JsonProperty("ecofactor_enrolled")>
    Public Property Ecofactor_enrolled As Boolean

    <JsonProperty("notified_for_sensor_fault")>
    Public Property Notified_for_sensor_fault As Boolean

    <JsonProperty("access_level_type")>
    Public Property Access_level_type As String

    <JsonProperty("pin_enabled")>
    Public Property Pin_enabled As Boolean

    <JsonProperty("pin_passcode")>
    Public Property Pin_passcode As Object

    <JsonProperty("technican_pin_enabled")>
    Public Property Technican_pin_enabled As Boolean

    <JsonProperty("technican_passcode")>
    Public Property Technican_passcode As Object

    <JsonProperty("notified_for_humidity")>
    Public Property Notified_for_humidity As Object

    <JsonProperty("humidity_high_limit")>
    Public Property Humidity_high_limit As Double

    <JsonProperty("humidity_low_limit")>
    Public Property Humidity_low_limit As Double

    <JsonProperty("system_status")>
    Public Property System_status As String

    <JsonProperty("outdoor_temperature")>
    Public Property Outdoor_temperature As Object

    <JsonProperty("edge_update_delta")>
    Public Property Edge_update_delta As Double

    <JsonProperty("dealer_identifier")>
    Public Property Dealer_identifier As String

    ''' <summary>
    ''' Each element of zones is deserialized into a ThermostatZones instance. A missing key leaves
    ''' Nothing rather than an empty array, so loops over Zones need a Nothing check first.
    ''' </summary>
    <JsonProperty("zones")>
    Public Property Zones As ThermostatZones()

    <JsonProperty("stale")>
    Public Property Stale As Boolean

    <JsonProperty("last_update_time")>
    Public Property Last_update_time As String

    <JsonProperty("thermostat_type")>
    Public Property Thermostat_type As String

    <JsonProperty("air_cleaner_mode")>
    Public Property Air_cleaner_mode As String

    ''' <summary>
    ''' Unlike the string timestamps above, this one is numeric, so it can be compared or subtracted
    ''' without parsing.
    ''' </summary>
    <JsonProperty("current_timestamp")>
    Public Property Current_timestamp As Double

    <JsonProperty("alert_settings")>
    Public Property alert_settings As Object

    ''' <summary>
    ''' The property is named Xtype while the JSON key is "type", and only the attribute links the
    ''' two. The property can be renamed without affecting binding, but editing the attribute string
    ''' stops this field from loading.
    ''' </summary>
    <JsonProperty("type")>
    Public Property Xtype As String

    <JsonProperty("supports_runtime_history")>
    Public Property Supports_runtime_history As Boolean

    <JsonProperty("hide_monthly_runtime_history")>
    Public Property Hide_monthly_runtime_history As Boolean

    <JsonProperty("max_schedule_periods")>
    Public Property Max_schedule_periods As Integer

    ''' <summary>
    ''' Boolean flags such as this one read False both when the JSON says false and when the key is
    ''' absent, so the two cases cannot be told apart after loading.
    ''' </summary>
    <JsonProperty("show_demand_response")>
    Public Property Show_demand_response As Boolean

End Class
