' Receives a lock's body object, and the JsonProperty attributes bind each property to its JSON
' key.
Imports Newtonsoft.Json

Class SwitchbotLockBody

    <JsonProperty("deviceId")>
    Public Property DeviceId As String

    <JsonProperty("deviceName")>
    Public Property DeviceName As String

    <JsonProperty("deviceType")>
    Public Property DeviceType As String

    <JsonProperty("hubDeviceId")>
    Public Property HubDeviceId As String

    <JsonProperty("lockState")>
    Public Property LockState As String

    ''' <summary>
    ''' The attribute fixes the key, not the lower-case property name, so Newtonsoft.Json still
    ''' reads doorState.
    ''' </summary>
    <JsonProperty("doorState")>
    Public Property doorState As String

    <JsonProperty("calibrate")>
    Public Property Calibrate As Boolean

    <JsonProperty("battery")>
    Public Property Battery As Integer

End Class
