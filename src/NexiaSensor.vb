' Holds one sensor record read by Newtonsoft.Json. Each property is bound to its snake_case JSON
' key by its JsonProperty attribute, so the attribute string, not the property name, decides the
' mapping.
Imports Newtonsoft.Json

Friend Class NexiaSensor
    <JsonProperty("id")>
    Public Property Id As String
    <JsonProperty("name")>
    Public Property Name As String
    <JsonProperty("icon")>
    Public Property Icon As Object
    ''' <summary>
    ''' The JSON key "type" is read into TypeX.
    ''' </summary>
    <JsonProperty("type")>
    Public Property TypeX As String
    <JsonProperty("serial_number")>
    Public Property Serial_number As String
    <JsonProperty("weight")>
    Public Property Weight As Double
    <JsonProperty("temperature")>
    Public Property Temperature As Integer
    <JsonProperty("temperature_valid")>
    Public Property Temperature_valid As Boolean
    <JsonProperty("humidity")>
    Public Property Humidity As Integer
    <JsonProperty("humidity_valid")>
    Public Property Humidity_valid As Boolean
    <JsonProperty("has_online")>
    Public Property Has_online As Boolean
    <JsonProperty("has_battery")>
    Public Property Has_battery As Boolean
End Class
