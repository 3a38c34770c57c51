' Maps a JSON reply's statusCode, message and nested body object, the last into a
' SwitchbotCeilingLightBody.
Imports Newtonsoft.Json
Class SwitchbotCeilingLight
    <JsonProperty("statusCode")>
    Public Property StatusCode As Integer

    <JsonProperty("body")>
    Public Property Body As SwitchbotCeilingLightBody

    <JsonProperty("message")>
    Public Property Message As String

End Class
