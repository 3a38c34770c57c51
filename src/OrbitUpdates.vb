''' <summary>
''' Plain data classes that Json.NET fills from JSON, each property bound to one JSON key by its
''' JsonProperty attribute. OrbitDeviceUpdate is the root for a device payload: it nests
''' OrbitLocation, OrbitTimezone, OrbitDeviceUpdateStatus and an array of OrbitZone.
''' OrbitProgramUpdate and OrbitTimelineUpdate are outer wrappers, so the JSON must hold the program
''' or timeline under a sprinkler_timer_program key rather than at the top level. None of these
''' classes hold logic or shared state; values arrive only through deserialization.
''' </summary>
Friend Class OrbitDeviceUpdate
    ''' <summary>
    ''' The string in each attribute decides the JSON key, so renaming a VB property leaves the key
    ''' unchanged, while editing the attribute text changes which key is read.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("id")>
    Public Property Id As String
    <Newtonsoft.Json.JsonProperty("mac_address")>
    Public Property Mac_address As String
    <Newtonsoft.Json.JsonProperty("name")>
    Public Property Name As String
    <Newtonsoft.Json.JsonProperty("type")>
    Public Property Type As String
    <Newtonsoft.Json.JsonProperty("location")>
    Public Property Location As OrbitLocation
    <Newtonsoft.Json.JsonProperty("timezone")>
    Public Property Timezone As OrbitTimezone
    <Newtonsoft.Json.JsonProperty("last_connected_at")>
    Public Property Last_connected_at As String
    ''' <summary>
    ''' A missing is_connected key leaves this False, the same value as a device reported as
    ''' disconnected.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("is_connected")>
    Public Property Is_connected As Boolean
    <Newtonsoft.Json.JsonProperty("water_sense_mode")>
    Public Property Water_sense_mode As String
    <Newtonsoft.Json.JsonProperty("hardware_version")>
    Public Property Hardware_version As String
    <Newtonsoft.Json.JsonProperty("firmware_version")>
    Public Property Firmware_version As String
    ''' <summary>
    ''' Integer properties here cannot take a JSON null: Json.NET raises a serialization error for
    ''' null, while an absent key leaves 0.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("wifi_version")>
    Public Property Wifi_version As Integer
    <Newtonsoft.Json.JsonProperty("status")>
    Public Property Status As OrbitDeviceUpdateStatus
    ''' <summary>
    ''' Num_stations is read separately and is not computed from Zones, so the two can disagree;
    ''' Zones stays Nothing when the key is absent.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("zones")>
    Public Property Zones As OrbitZone()
    <Newtonsoft.Json.JsonProperty("num_stations")>
    Public Property Num_stations As Integer
    ''' <summary>
    ''' Typed as Object, Json.NET stores whatever token arrives, such as a JObject, JArray or
    ''' JValue, and callers must inspect its shape themselves.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("restricted_frequency")>
    Public Property Restricted_frequency As Object
End Class
Class OrbitLocation
    <Newtonsoft.Json.JsonProperty("type")>
    Public Property Type As String
    <Newtonsoft.Json.JsonProperty("coordinates")>
    Public Property Coordinates As Double()
End Class
Class OrbitTimezone
    <Newtonsoft.Json.JsonProperty("dst_offset")>
    Public Property Dst_offset As Integer
    <Newtonsoft.Json.JsonProperty("raw_offset")>
    Public Property Raw_offset As Integer
    <Newtonsoft.Json.JsonProperty("timezone_id")>
    Public Property Timezone_id As String
    <Newtonsoft.Json.JsonProperty("timezone_name")>
    Public Property Timezone_name As String
End Class

Class OrbitDeviceUpdateStatus
    <Newtonsoft.Json.JsonProperty("rain_delay")>
    Public Property Rain_delay As Integer
    <Newtonsoft.Json.JsonProperty("rain_delay_started_at")>
    Public Property Rain_delay_started_at As String
    ''' <summary>
    ''' Like the other Object properties, this keeps the raw JSON token with no fixed structure.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("watering_status")>
    Public Property watering_status As Object
End Class

Class OrbitZone
    <Newtonsoft.Json.JsonProperty("station")>
    Public Property Station As Integer
    <Newtonsoft.Json.JsonProperty("slope_grade")>
    Public Property slope_grade As Integer
    <Newtonsoft.Json.JsonProperty("sun_shade")>
    Public Property Sun_shade As String
    <Newtonsoft.Json.JsonProperty("sprinkler_type")>
    Public Property Sprinkler_type As String
    <Newtonsoft.Json.JsonProperty("name")>
    Public Property Name As Object
    <Newtonsoft.Json.JsonProperty("landscape_type")>
    Public Property Landscape_type As Object
    <Newtonsoft.Json.JsonProperty("image_url")>
    Public Property Image_url As String
    <Newtonsoft.Json.JsonProperty("num_sprinklers")>
    Public Property num_sprinklers As Integer
    <Newtonsoft.Json.JsonProperty("soil_type")>
    Public Property Soil_type As Object
    ''' <summary>
    ''' Each element keeps its raw JSON token, so a list of numbers arrives as JValue items rather
    ''' than Doubles.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("catch_cup_volumes")>
    Public Property Catch_cup_volumes As Object()
    <Newtonsoft.Json.JsonProperty("catch_cup_run_time")>
    Public Property Catch_cup_run_time As Integer
    <Newtonsoft.Json.JsonProperty("smart_watering_enabled")>
    Public Property Smart_watering_enabled As Boolean
End Class


Class OrbitProgramUpdate
    <Newtonsoft.Json.JsonProperty("sprinkler_timer_program")>
    Public Property Sprinkler_timer_program As OrbitSprinklerTimerProgram
End Class
Class OrbitSprinklerTimerProgram
    <Newtonsoft.Json.JsonProperty("id")>
    Public Property id As String
    <Newtonsoft.Json.JsonProperty("device_id")>
    Public Property Device_id As String
    <Newtonsoft.Json.JsonProperty("name")>
    Public Property Name As String
    <Newtonsoft.Json.JsonProperty("program")>
    Public Property Program As String
    <Newtonsoft.Json.JsonProperty("start_times")>
    Public Property Start_times As String()
    <Newtonsoft.Json.JsonProperty("enabled")>
    Public Property Enabled As Boolean
    <Newtonsoft.Json.JsonProperty("budget")>
    Public Property Budget As Integer
    <Newtonsoft.Json.JsonProperty("frequency")>
    Public Property Frequency As OrbitFrequency
    <Newtonsoft.Json.JsonProperty("run_times")>
    Public Property Run_times As OrbitRunTime()
End Class
''' <summary>
''' Reads the same sprinkler_timer_program key as OrbitProgramUpdate but as OrbitTimeline, so the
''' class chosen for deserializing decides how that object is read.
''' </summary>
Class OrbitTimelineUpdate
    <Newtonsoft.Json.JsonProperty("sprinkler_timer_program")>
    Public Property Sprinkler_timer_program As OrbitTimeline
End Class
Class OrbitTimelines
    ''' <summary>
    ''' Unlike the snake_case keys above, this binds the capitalised key "Timeline", which is also
    ''' the name written on serialization.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("Timeline")>
    Public Property Timeline As OrbitTimeline()
End Class
