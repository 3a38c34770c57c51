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
    ''' An Integer, unlike the string status fields. A JSON string that is not a number makes
    ''' deserialization throw.
    ''' </summary>
    <JsonProperty("onlineStatus")>
    Public Property OnlineStatus As Integer

    ''' <summary>
    ''' A missing key leaves 0, which reads as an empty battery.
    ''' </summary>
    <JsonProperty("battery")>
    Public Property Battery As Integer
End Class
