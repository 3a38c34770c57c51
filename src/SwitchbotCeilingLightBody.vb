' Receives the ceiling light body object, and each JsonProperty attribute fixes its JSON key, so
' renaming a property does not change which key it reads.
Imports Newtonsoft.Json

Class SwitchbotCeilingLightBody

    <JsonProperty("deviceId")>
    Public Property DeviceId As String

    <JsonProperty("deviceType")>
    Public Property DeviceType As String

    <JsonProperty("hubDeviceId")>
    Public Property HubDeviceId As String

    <JsonProperty("power")>
    Public Property Power As String

    ''' <summary>
    ''' Integer here, while the contact and motion sensor bodies type brightness as String.
    ''' </summary>
    <JsonProperty("brightness")>
    Public Property Brightness As Integer

    <JsonProperty("colorTemperature")>
    Public Property ColorTemperature As Integer

End Class
