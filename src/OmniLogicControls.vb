' Plain data classes that Newtonsoft.Json fills from JSON and writes back to it. For each
' property, the JsonProperty attribute string, not the VB property name, sets the JSON key. Relays
' and pumps carry their states as strings and hold nested alarm arrays. Zones hold a current
' activity and a list of activities.
Imports Newtonsoft.Json
Class OmnilogicRelays
	<Newtonsoft.Json.JsonProperty("systemId")>
    Public Property SystemId As String

	<Newtonsoft.Json.JsonProperty("relayState")>
    Public Property RelayState As String

	<Newtonsoft.Json.JsonProperty("Name")>
    Public Property Name As String

	<Newtonsoft.Json.JsonProperty("Type")>
    Public Property Type As String

	''' <summary>
	''' The brackets let the reserved word Function serve as a property name.
	''' </summary>
	<Newtonsoft.Json.JsonProperty("Function")>
    Public Property [Function] As String

	<Newtonsoft.Json.JsonProperty("Alarms")>
    Public Property Alarms As OmnilogicAlarms()
End Class

Class OmnilogicPumps
	<Newtonsoft.Json.JsonProperty("systemId")>
    Public Property SystemId As String

	<Newtonsoft.Json.JsonProperty("pumpState")>
    Public Property PumpState As String

	''' <summary>
	''' Speed is a string, so callers must parse it before doing any arithmetic.
	''' </summary>
	<Newtonsoft.Json.JsonProperty("pumpSpeed")>
    Public Property PumpSpeed As String

	<Newtonsoft.Json.JsonProperty("Name")>
    Public Property Name As String

	<Newtonsoft.Json.JsonProperty("Type")>
    Public Property Type As String

	<Newtonsoft.Json.JsonProperty("Function")>
    Public Property [Function] As String

	<Newtonsoft.Json.JsonProperty("Alarms")>
    Public Property Alarms As OmnilogicAlarms()
End Class

Class OmnilogicConfigZones
	<Newtonsoft.Json.JsonProperty("api_id")>
    Public Property Api_id As String

	<Newtonsoft.Json.JsonProperty("name")>
    Public Property Name As String

	<Newtonsoft.Json.JsonProperty("now")>
    Public Property Now As String

	<Newtonsoft.Json.JsonProperty("current_activity")>
    Public Property Current_activity As OmnilogicActivity

	''' <summary>
	''' Because this is typed as Object, Json.NET stores a JToken for a JSON object or array and a
	''' primitive otherwise, so callers must check its type.
	''' </summary>
	<Newtonsoft.Json.JsonProperty("hold_activity")>
    Public Property Hold_activity As Object

	''' <summary>
	''' A missing key leaves this False.
	''' </summary>
	<Newtonsoft.Json.JsonProperty("hold")>
    Public Property Hold As Boolean

	<Newtonsoft.Json.JsonProperty("hold_until")>
    Public Property Hold_until As Object

	<Newtonsoft.Json.JsonProperty("activities")>
    Public Property Activities As OmnilogicActivity()
End Class

Class OmnilogicActivity
	<Newtonsoft.Json.JsonProperty("api_id")>
    Public Property Api_id As String

	<Newtonsoft.Json.JsonProperty("fan")>
    Public Property Fan As String

	''' <summary>
	''' A missing set point leaves the Double at 0.
	''' </summary>
	<Newtonsoft.Json.JsonProperty("heat_set_point")>
    Public Property Heat_set_point As Double

	<Newtonsoft.Json.JsonProperty("cool_set_point")>
    Public Property Cool_set_point As Double
End Class
