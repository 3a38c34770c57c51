' Maps a JSON object's "devices" array onto an array field through Json.NET.
Imports Newtonsoft.Json

Class AbodeDevices

        <JsonProperty("devices")>
        Public Devices() As AbodeDevice

    End Class
