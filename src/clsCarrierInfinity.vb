' Holds the shapes of a Carrier Infinity telemetry JSON document so that Newtonsoft.Json can
' deserialize it into typed objects. The root holds an array of devices, and each device has a
' profile, a live status and a stored config. Status and config each carry their own zone list:
' status zones hold current readings, and config zones hold named activities with their set
' points. Each property is bound to its JSON key through its JsonProperty attribute, so the VB
' names need not match the keys.
Imports Newtonsoft.Json


#Region "JSON Classes"
''' <summary>
''' Root of the document, and Devices is Nothing if the "devices" key is absent.
''' </summary>
Class CarrierTelemetryData
	<JsonProperty("devices")>
	Public Property Devices() As CarrierTelemetry()
End Class

''' <summary>
''' Serial and Name identify the device, and its profile, status and config hang beneath it.
''' </summary>
Class CarrierTelemetry
	<JsonProperty("serial")>
	Public Property Serial() As String
	<JsonProperty("name")>
	Public Property Name() As String
	<JsonProperty("profile")>
	Public Property Profile() As CarrierProfile
	<JsonProperty("status")>
	Public Property Status() As CarrierStatus
	<JsonProperty("config")>
	Public Property Config() As CarrierConfig
End Class

Class CarrierProfile
	<JsonProperty("model")>
	Public Property Model() As String
	<JsonProperty("brand")>
	Public Property Brand() As String
	<JsonProperty("firmware")>
	Public Property Firmware() As String
	<JsonProperty("indoor_model")>
	Public Property Indoor_model() As String
	<JsonProperty("outdoor_model")>
	Public Property Outdoor_model() As String
	<JsonProperty("outdoor_serial")>
	Public Property Outdoor_serial() As String
	<JsonProperty("time_stamp")>
	Public Property Time_stamp() As String
	''' <summary>
	''' These zone ids are integers, while the zone Id in status is a string, so matching the two
	''' needs a conversion.
	''' </summary>
	<JsonProperty("zone_ids")>
	Public Property Zone_ids() As Integer()

End Class

Class CarrierStatus
	<JsonProperty("outdoor_temperature")>
	Public Property Outdoor_temperature() As Double

	<JsonProperty("mode")>
	Public Property mode() As String
	<JsonProperty("temperature_unit")>
	Public Property Temperature_unit() As String
	<JsonProperty("filter_used")>
	Public Property Filter_used() As Integer
	<JsonProperty("is_disconnected")>
	Public Property Is_disconnected() As Boolean
	''' <summary>
	''' Values typed as Object take whatever the JSON holds, so readers must check the runtime type
	''' and allow for Nothing.
	''' </summary>
	<JsonProperty("airflow_cfm")>
	Public Property Airflow_cfm() As [Object]
	<JsonProperty("humidity_level")>
	Public Property Humidity_level() As [Object]
	<JsonProperty("humidifier_on")>
	Public Property Humidifier_on() As [Object]
	<JsonProperty("outdoor_unit_operational_status")>
	Public Property Outdoor_unit_operational_status() As [Object]
	<JsonProperty("indoor_unit_operational_status")>
	Public Property indoor_unit_operational_status() As [Object]

	<JsonProperty("time_stamp")>
	Public Property Time_stamp() As String
	<JsonProperty("zones")>
	Public Property Zones() As CarrierZones()
End Class

''' <summary>
''' Live readings for one zone, where Current_activity is only the activity's name as a string.
''' </summary>
Class CarrierZones
	<JsonProperty("id")>
	Public Property Id() As String
	<JsonProperty("name")>
	Public Property Name() As String
	<JsonProperty("current_activity")>
	Public Property Current_activity() As String
	''' <summary>
	''' A missing key leaves these value-typed fields at 0 or False, which cannot be told apart from
	''' a real reading of zero.
	''' </summary>
	<JsonProperty("temperature")>
	Public Property Temperature() As Double
	<JsonProperty("humidity")>
	Public Property Humidity() As Integer
	<JsonProperty("fan")>
	Public Property Fan() As String
	<JsonProperty("hold")>
	Public Property Hold() As Boolean
	<JsonProperty("occupancy")>
	Public Property Occupancy() As Boolean
	<JsonProperty("hold_until")>
	Public Property hold_until() As [Object]
	<JsonProperty("heat_set_point")>
	Public Property Heat_set_point() As Double
	<JsonProperty("cool_set_point")>
	Public Property Cool_set_point() As Double
	<JsonProperty("conditioning")>
	Public Property conditioning() As String

End Class

''' <summary>
''' Stored settings, with time_stamp kept as raw text rather than parsed into a date.
''' </summary>
Class CarrierConfig
	<JsonProperty("temperature_unit")>
	Public Property temperature_unit() As String
	<JsonProperty("static_pressure")>
	Public Property static_pressure() As Double
	<JsonProperty("mode")>
	Public Property Mode() As String
	<JsonProperty("limit_min")>
	Public Property limit_min() As Integer
	<JsonProperty("limit_max")>
	Public Property limit_max() As Integer
	<JsonProperty("time_stamp")>
	Public Property Time_stamp() As String
	<JsonProperty("zones")>
	Public Property Zones() As CarrierConfigZones()
End Class


''' <summary>
''' Unlike a status zone, Current_activity here is a full CarrierActivity object with fan and set
''' points.
''' </summary>
Class CarrierConfigZones
	<JsonProperty("api_id")>
	Public Property Api_id() As String
	<JsonProperty("name")>
	Public Property Name() As String
	<JsonProperty("now")>
	Public Property Now() As String
	<JsonProperty("current_activity")>
	Public Property Current_activity() As CarrierActivity
	<JsonProperty("hold_activity")>
	Public Property Hold_activity() As [Object]
	<JsonProperty("hold")>
	Public Property Hold() As Boolean
	<JsonProperty("hold_until")>
	Public Property Hold_until() As [Object]
	<JsonProperty("activities")>
	Public Property Activities() As CarrierActivity()
End Class

''' <summary>
''' Api_id names the activity, and the same shape serves both the current activity and each entry in
''' Activities.
''' </summary>
Class CarrierActivity
	<JsonProperty("api_id")>
	Public Property Api_id() As String
	<JsonProperty("fan")>
	Public Property Fan() As String
	<JsonProperty("heat_set_point")>
	Public Property Heat_set_point() As Double
	<JsonProperty("cool_set_point")>
	Public Property Cool_set_point() As Double
End Class




#End Region
