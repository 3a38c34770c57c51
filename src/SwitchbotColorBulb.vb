' Maps a colour-bulb reply onto an envelope class whose body property holds the device readings,
' which Newtonsoft.Json fills from the named keys and stores as sent.
Imports Newtonsoft.Json

Class SwitchbotColorBulb
    <JsonProperty("statusCode")>
    Public Property StatusCode As Integer

    <JsonProperty("body")>
    Public Property Body As SwitchbotColorBulbBody

    <JsonProperty("message")>
    Public Property Message As String
End Class

Class SwitchbotColorBulbBody
    <JsonProperty("deviceId")>
    Public Property DeviceId As String

    <JsonProperty("deviceType")>
    Public Property DeviceType As String

    <JsonProperty("hubDeviceId")>
    Public Property HubDeviceId As String

    <JsonProperty("power")>
    Public Property Power As String

    <JsonProperty("brightness")>
    Public Property Brightness As Integer

    ''' <summary>
    ''' Colour arrives as a string and is kept without parsing; a missing key leaves it Nothing.
    ''' </summary>
    <JsonProperty("color")>
    Public Property Color As String

    <JsonProperty("colorTemperature")>
    Public Property ColorTemperature As Integer
End Class
