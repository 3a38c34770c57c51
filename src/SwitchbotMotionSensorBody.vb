' Receives the motion sensor body object, which matches the contact sensor body except that it has
' no openState.
Imports Newtonsoft.Json

Class SwitchbotMotionSensorBody

    <JsonProperty("deviceId")>
    Public Property DeviceId As String

    <JsonProperty("deviceType")>
    Public Property DeviceType As String

    <JsonProperty("hubDeviceId")>
    Public Property HubDeviceId As String

    <JsonProperty("moveDetected")>
    Public Property MoveDetected As Boolean

    ''' <summary>
    ''' Typed String, unlike the Integer brightness of the ceiling light body.
    ''' </summary>
    <JsonProperty("brightness")>
    Public Property Brightness As String

    <JsonProperty("battery")>
    Public Property Battery As Integer

End Class
