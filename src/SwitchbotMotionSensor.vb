' Maps a JSON reply's statusCode, message and nested body object, the last into a
' SwitchbotMotionSensorBody.
Imports Newtonsoft.Json
Class SwitchbotMotionSensor

    <JsonProperty("statusCode")>
    Public Property StatusCode As Integer

    <JsonProperty("body")>
    Public Property Body As SwitchbotMotionSensorBody

    <JsonProperty("message")>
    Public Property Message As String

End Class
