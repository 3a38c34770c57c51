' Plain data classes that Json.NET fills from the JSON of a device list and of a single-device
' update, matching each property to the key named in its JsonProperty attribute. OrbitDevices
' holds an array of OrbitDevice, and each device nests OrbitTimezone, OrbitWeatherDelayThresholds,
' OrbitStatus and OrbitZone objects. There are no methods or shared state; callers deserialize and
' then read the properties.
Imports Newtonsoft.Json

''' <summary>
''' Root of the device-list payload; if the "Devices" key is absent, Devices stays Nothing rather
''' than becoming an empty array.
''' </summary>
Class OrbitDevices
    <JsonProperty("Devices")>
    Public Property Devices As OrbitDevice()
End Class
'/////////////////////////////////////////////////////////////////////////////////////////
Class OrbitDevice

    ''' <summary>
    ''' A non-nullable DateTime, so a missing key leaves DateTime.MinValue, and a JSON null makes
    ''' Json.NET throw during deserialization.
    ''' </summary>
    <JsonProperty("last_connected_at")>
    Public Property Last_connected_at As DateTime

    <JsonProperty("address")>
    Public Property Address As Object

    <JsonProperty("water_sense_mode")>
    Public Property Water_sense_mode As String

    <JsonProperty("scheduled_modes")>
    Public Property Scheduled_modes As Object

    <JsonProperty("timezone")>
    Public Property Timezone As OrbitTimezone

    <JsonProperty("full_location")>
    Public Property Full_location As Object

    <JsonProperty("weather_delay_thresholds")>
    Public Property Weather_delay_thresholds As OrbitWeatherDelayThresholds

    <JsonProperty("weather_forecast_location_id")>
    Public Property Weather_forecast_location_id As String

    <JsonProperty("firmware_version")>
    Public Property Firmware_version As String

    <JsonProperty("name")>
    Public Property Name As String

    <JsonProperty("type")>
    Public Property Type As String

    ''' <summary>
    ''' Integer, so a missing key reads as 0 and cannot be told apart from an explicit zero.
    ''' </summary>
    <JsonProperty("manual_preset_runtime_sec")>
    Public Property Manual_preset_runtime_sec As Integer

    <JsonProperty("battery")>
    Public Property Battery As Object

    <JsonProperty("restricted_frequency")>
    Public Property Restricted_frequency As Object

    <JsonProperty("updated_at")>
    Public Property Updated_at As String

    <JsonProperty("reference")>
    Public Property Reference As String

    <JsonProperty("mac_address")>
    Public Property Mac_address As String

    <JsonProperty("weather_station_id")>
    Public Property Weather_station_id As String

    <JsonProperty("mesh_id")>
    Public Property Mesh_id As String

    <JsonProperty("status")>
    Public Property Status As OrbitStatus

    ''' <summary>
    ''' The JsonProperty name drives the mapping, so the lowercase CLR names here do not affect
    ''' which keys are matched.
    ''' </summary>
    <JsonProperty("wifi_version")>
    Public Property wifi_version As Integer

    <JsonProperty("id")>
    Public Property id As String

    <JsonProperty("num_stations")>
    Public Property num_stations As Integer

    <JsonProperty("notes")>
    Public Property Notes As Object

    <JsonProperty("zones")>
    Public Property Zones As OrbitZone()

    <JsonProperty("user_id")>
    Public Property User_id As String

    <JsonProperty("google_home_status")>
    Public Property Google_home_status As Object

    <JsonProperty("device_gateway_topic")>
    Public Property Device_gateway_topic As String

    <JsonProperty("hardware_version")>
    Public Property Hardware_version As String

    <JsonProperty("is_connected")>
    Public Property Is_connected As Boolean

    <JsonProperty("location")>
    Public Property Location As Object

    <JsonProperty("created_at")>
    Public Property Created_at As String

    <JsonProperty("suggested_start_time")>
    Public Property Suggested_start_time As Object

    <JsonProperty("et_id")>
    Public Property Et_id As String

End Class
'/////////////////////////////////////////////////////////////////////////////////////////
Class OrbitWeatherDelayThresholds
    ''' <summary>
    ''' Of these thresholds only Precip_in is a Double, so it is the one that keeps fractional
    ''' values.
    ''' </summary>
    <JsonProperty("precip_prob")>
    Public Property Precip_prob As Integer
    <JsonProperty("precip_in")>
    Public Property Precip_in As Double
    <JsonProperty("wind_speed_mph")>
    Public Property Wind_speed_mph As Integer
    <JsonProperty("freeze_temp_f")>
    Public Property Freeze_temp_f As Integer
End Class

''' <summary>
''' Nested status block of a device; its DateTime fields follow the same null and missing-key rules
''' as Last_connected_at.
''' </summary>
Class OrbitStatus
    <JsonProperty("run_mode")>
    Public Property Run_mode As Object

    <JsonProperty("next_start_programs")>
    Public Property next_start_programs As Object

    <JsonProperty("rain_sensors")>
    Public Property rain_sensors As Object

    <JsonProperty("rain_delay_suggested_at")>
    Public Property Rain_delay_suggested_at As DateTime

    ''' <summary>
    ''' Integer, so an absent rain_delay reads as 0.
    ''' </summary>
    <JsonProperty("rain_delay")>
    Public Property Rain_delay As Integer

    <JsonProperty("flow_sensor")>
    Public Property flow_sensor As Object

    <JsonProperty("next_start_time")>
    Public Property Next_start_time As DateTime
    <JsonProperty("rain_delay_started_at")>
    Public Property rain_delay_started_at As DateTime

    <JsonProperty("watering_status")>
    Public Property watering_status As Object

End Class
''' <summary>
''' Wraps a single device under the lowercase "device" key, unlike OrbitDevices, which wraps an
''' array under "Devices".
''' </summary>
Class OrbitDevicesUpdate
    <JsonProperty("device")>
    Public Property Device As OrbitDeviceUpdate
End Class

'/////////////////////////////////////////////////////////////////////////////////////////
