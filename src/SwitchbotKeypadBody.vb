' Receives a keypad body holding only identifiers, and Newtonsoft.Json ignores other JSON keys by
' default.
Imports Newtonsoft.Json

Class SwitchbotKeypadBody

    <JsonProperty("deviceId")>
    Public Property DeviceId As String

    <JsonProperty("deviceType")>
    Public Property DeviceType As String

    <JsonProperty("hubDeviceId")>
    Public Property HubDeviceId As String

End Class
