' Maps a strip-light reply onto an envelope class and a body class whose properties
' Newtonsoft.Json fills from the named JSON keys.
Imports Newtonsoft.Json

Class SwitchbotStripLight
    <JsonProperty("statusCode")>
    Public Property StatusCode As Integer

    <JsonProperty("body")>
    Public Property Body As SwitchbotStripLightBody

    <JsonProperty("message")>
    Public Property Message As String
End Class

Class SwitchbotStripLightBody
    <JsonProperty("deviceId")>
    Public Property DeviceId As String

    <JsonProperty("deviceType")>
    Public Property DeviceType As String

    <JsonProperty("hubDeviceId")>
    Public Property HubDeviceId As String

    ''' <summary>
    ''' Power stays the string as sent rather than a Boolean, so no on/off mapping happens here.
    ''' </summary>
    <JsonProperty("power")>
    Public Property Power As String

    <JsonProperty("brightness")>
    Public Property Brightness As Integer

    <JsonProperty("color")>
    Public Property Color As String
End Class
