' Holds one device record read by Newtonsoft.Json, where each property is bound to the lower-case
' JSON key named in its attribute.
Imports Newtonsoft.Json

Friend Class SenseTrendDevice
    <JsonProperty("id")> Public Property Id As String
    <JsonProperty("name")> Public Property Name As String
    <JsonProperty("icon")> Public Property Icon As String
    <JsonProperty("tags")> Public Property Tags As Tags
    ''' <summary>
    ''' History and Cost_history are arrays, so a key missing from the JSON leaves them Nothing
    ''' rather than empty.
    ''' </summary>
    <JsonProperty("history")> Public Property History As Double()
    <JsonProperty("avgw")> Public Property Avgw As Double
    <JsonProperty("total_cost")> Public Property Total_cost As Double
    <JsonProperty("pct")> Public Property Pct As Double
    <JsonProperty("cost_history")> Public Property Cost_history As Double()
End Class
