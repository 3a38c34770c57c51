' Maps a JSON reply's statusCode, message and nested body, the body into
' SwitchbotContactSensorBody, and Body stays Nothing without one.
Imports Newtonsoft.Json

Class SwitchbotContactSensor

    <JsonProperty("statusCode")>
    Public Property StatusCode As Integer

    <JsonProperty("body")>
    Public Property Body As SwitchbotContactSensorBody

    <JsonProperty("message")>
    Public Property Message As String

End Class
