' Holds one label and value pair, both bound from JSON strings.
Imports Newtonsoft.Json

Friend Class AbodeDeviceActions
    <JsonProperty("label")>
    Public Property Label As String

    <JsonProperty("value")>
    Public Property Value As String
End Class
