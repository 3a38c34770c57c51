' Maps a JSON reply's statusCode, message and nested body object, the last into a
' SwitchbotPlugMiniBody.
Imports Newtonsoft.Json
Class SwitchbotPlugMini

    <JsonProperty("statusCode")>
    Public Property StatusCode As Integer

    <JsonProperty("body")>
    Public Property Body As SwitchbotPlugMiniBody

    <JsonProperty("message")>
    Public Property Message As String
End Class
