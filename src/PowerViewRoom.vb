' Json.NET mapping of one room record; color and shadeGroups are typed Object, so they arrive as
' whatever JSON token Json.NET builds for them.
Imports Scheduler
Imports Newtonsoft.Json

Class PowerViewRoom
	<JsonProperty("id")>
	Public Property Id As Integer
	<JsonProperty("name")>
	Public Property Name As String
	<JsonProperty("ptName")>
	Public Property PtName As String
	<JsonProperty("color")>
	Public Property Color As Object
	<JsonProperty("icon")>
	Public Property Icon As Integer
	<JsonProperty("type")>
	Public Property Type As Integer
	<JsonProperty("shadeGroups")>
	Public Property ShadeGroups As Object
End Class
