' Newtonsoft.Json fills these classes from JSON, matching each camelCase key named in a
' JsonProperty attribute to its property; the blind tilt body nests a separate status object.
Imports Newtonsoft.Json

Class SwitchbotinfraredRemoteList

    <JsonProperty("deviceId")>
    Public Property DeviceId As String
    <JsonProperty("deviceName")>
    Public Property DeviceName As String
    <JsonProperty("remoteType")>
    Public Property RemoteType As String
    <JsonProperty("hubDeviceId")>
    Public Property HubDeviceId As String

End Class

Class SwitchbotBlindTiltStatusBody

    <JsonProperty("deviceId")>
    Public Property DeviceId As String
    <JsonProperty("code")>
    Public Property Code As Integer
    <JsonProperty("status")>
    Public Property Status As SwitchbotBlindTiltBodyStatus
    <JsonProperty("message")>
    Public Property Message As String

End Class

Class SwitchbotBlindTiltBodyStatus

    <JsonProperty("battery")>
    Public Property Battery As Integer
    <JsonProperty("power")>
    Public Property Power As String
    <JsonProperty("isStuck")>
    Public Property IsStuck As Boolean
    <JsonProperty("deviceChain")>
    Public Property DeviceChain As Integer
    <JsonProperty("isCalibrate")>
    Public Property IsCalibrate As Boolean
    <JsonProperty("connectAllow")>
    Public Property ConnectAllow As Boolean
    <JsonProperty("position")>
    Public Property Position As Integer
    <JsonProperty("runStatus")>
    Public Property RunStatus As String
    <JsonProperty("direction")>
    Public Property Direction As String

End Class
