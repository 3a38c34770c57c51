' Maps a JSON reply's statusCode, message and nested body object, the last into a
' SwitchbotKeypadBody.
Imports Newtonsoft.Json
Class SwitchbotKeypad
    <JsonProperty("statusCode")>
    Public Property StatusCode As Integer

    <JsonProperty("body")>
    Public Property Body As SwitchbotKeypadBody

    <JsonProperty("message")>
    Public Property Message As String

End Class
