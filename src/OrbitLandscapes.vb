' Wraps the JSON array under "Landscapes" as OrbitLandscape items for Json.NET.
Imports Newtonsoft.Json
Class OrbitLandscapes
    <JsonProperty("Landscapes")>
    Public Property Landscapes As OrbitLandscape()
End Class
