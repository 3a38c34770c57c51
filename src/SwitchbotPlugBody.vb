' Receives a plug's body object: identifiers plus a power state kept as text, each bound to its
' JSON key.
Imports Newtonsoft.Json

Class SwitchbotPlugBody

    <JsonProperty("deviceId")>
    Public Property DeviceId As String

    <JsonProperty("deviceType")>
    Public Property DeviceType As String

    <JsonProperty("hubDeviceId")>
    Public Property HubDeviceId As String

    <JsonProperty("power")>
    Public Property Power As String

End Class
