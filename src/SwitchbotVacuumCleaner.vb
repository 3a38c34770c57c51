Imports Newtonsoft.Json

Class SwitchbotVacuumCleaner
    <JsonProperty("statusCode")>
    Public Property StatusCode As Integer

    <JsonProperty("body")>
    Public Property Body As SwitchbotVacuumCleanerBody

    <JsonProperty("message")>
    Public Property Message As String
End Class

Class SwitchbotVacuumCleanerBody
    <JsonProperty("deviceId")>
    Public Property DeviceId As String

    <JsonProperty("deviceType")>
    Public Property DeviceType As String

    <JsonProperty("hubDeviceId")>
    Public Property HubDeviceId As String

    <JsonProperty("workingStatus")>
    Public Property WorkingStatus As String

    ''' <summary>
    ''' The online status as sent, "online" or "offline", which the feature's list maps to 1 or 0.
    ''' </summary>
    <JsonProperty("onlineStatus")>
    Public Property OnlineStatus As String

    ''' <summary>
    ''' A missing key leaves 0, which reads as an empty battery.
    ''' </summary>
    <JsonProperty("battery")>
    Public Property Battery As Integer
End Class
