' Receives the contact sensor body object, binding each property to its JSON key through
' JsonProperty.
Imports Newtonsoft.Json

Class SwitchbotContactSensorBody
    <JsonProperty("deviceId")>
    Public Property DeviceId As String

    <JsonProperty("deviceType")>
    Public Property DeviceType As String

    <JsonProperty("hubDeviceId")>
    Public Property HubDeviceId As String

    <JsonProperty("moveDetected")>
    Public Property MoveDetected As Boolean

    <JsonProperty("openState")>
    Public Property OpenState As String

    <JsonProperty("brightness")>
    Public Property Brightness As String

    ''' <summary>
    ''' Keys absent from the JSON leave defaults, so Battery reads 0 and MoveDetected False when not
    ''' sent.
    ''' </summary>
    <JsonProperty("battery")>
    Public Property Battery As Integer

End Class
