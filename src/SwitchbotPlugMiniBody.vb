' Receives a mini plug's body object, binding identifiers and electrical readings to their JSON
' keys.
Imports Newtonsoft.Json


Class SwitchbotPlugMiniBody

    <JsonProperty("deviceId")>
    Public Property DeviceId As String

    <JsonProperty("deviceType")>
    Public Property DeviceType As String

    <JsonProperty("hubDeviceId")>
    Public Property HubDeviceId As String

    <JsonProperty("voltage")>
    Public Property Voltage As Double

    <JsonProperty("weight")>
    Public Property Weight As Double

    ''' <summary>
    ''' The only Integer reading, the others being Double, and a missing key leaves any of them 0.
    ''' </summary>
    <JsonProperty("electricityOfDay")>
    Public Property ElectricityOfDay As Integer

    <JsonProperty("electricCurrent")>
    Public Property ElectricCurrent As Double

End Class
