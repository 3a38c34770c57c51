' Maps a JSON reply's statusCode, message and nested body, the body into SwitchbotPlugBody.
Imports Newtonsoft.Json

Class SwitchbotPlug
    <JsonProperty("statusCode")>
    Public Property StatusCode As Integer

    <JsonProperty("body")>
    Public Property Body As SwitchbotPlugBody

    <JsonProperty("message")>
    Public Property Message As String

End Class
