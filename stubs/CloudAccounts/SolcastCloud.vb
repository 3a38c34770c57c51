' Stand-in for the Solcast rooftop forecast API (api.solcast.com.au), which can't be had here: one rooftop site.
Imports Newtonsoft.Json.Linq

''' <summary>
''' GET /rooftop_sites/&lt;resource id&gt;/forecasts?format=json&amp;api_key= answers the next 48
''' hours in half-hour periods (pv_estimate in kW, following the sun over the site's capacity).
''' A wrong key is answered 401, an unknown site 404, and requests past DailyLimit a day 429.
''' </summary>
Public Class SolcastCloud
    Inherits CloudAccount

    Public ReadOnly Property ResourceId As String
    Public ReadOnly Property ApiKey As String
    Public Property CapacityKw As Double = 5.0
    Public Property DailyLimit As Integer = 10
    Private iToday As Integer
    Private iCount As Integer

    Public Sub New(iPort As Integer, sResourceId As String, sApiKey As String)
        MyBase.New(iPort)
        ResourceId = sResourceId
        ApiKey = sApiKey
    End Sub

    ''' <summary>The estimate for a half hour ending at dEnd (UTC): the sun from 6 to 18 local time.</summary>
    Public Function Estimate(dEnd As DateTime) As Double
        Dim dHour As Double = dEnd.ToLocalTime.TimeOfDay.TotalHours - 0.25
        If dHour <= 6 OrElse dHour >= 18 Then Return 0
        Return Math.Round(CapacityKw * Math.Sin(Math.PI * (dHour - 6) / 12), 4)
    End Function

    Protected Overrides Function Answer(o As CloudRequest) As CloudReply
        If o.Method <> "GET" Then Return Nothing
        Dim asPath As String() = o.Path.Trim("/"c).Split("/"c)
        If asPath.Length <> 3 OrElse asPath(0) <> "rooftop_sites" OrElse asPath(2) <> "forecasts" Then Return Nothing
        If o.Query("api_key") <> ApiKey Then Return New CloudReply(401, "{""response_status"":{""error_code"":""Unauthorized"",""message"":""Invalid API key""}}")
        If asPath(1) <> ResourceId Then Return New CloudReply(404, "{""response_status"":{""error_code"":""NotFound"",""message"":""Rooftop site not found""}}")
        SyncLock Me
            If iToday <> Now.Day Then
                iToday = Now.Day
                iCount = 0
            End If
            iCount += 1
            If iCount > DailyLimit Then Return New CloudReply(429, "{""response_status"":{""error_code"":""TooManyRequests"",""message"":""You have exceeded your free daily limit.""}}")
        End SyncLock
        Dim aForecasts As New JArray
        Dim dEnd As DateTime = DateTime.UtcNow.Date.AddHours(DateTime.UtcNow.Hour).AddMinutes(If(DateTime.UtcNow.Minute < 30, 30, 60))
        For i As Integer = 0 To 95
            Dim d As Double = Estimate(dEnd)
            aForecasts.Add(New JObject From {{"pv_estimate", d}, {"pv_estimate10", Math.Round(d * 0.8, 4)}, {"pv_estimate90", Math.Round(d * 1.1, 4)},
                {"period_end", dEnd.ToString("yyyy-MM-dd'T'HH:mm:ss.fffffff'Z'")}, {"period", "PT30M"}})
            dEnd = dEnd.AddMinutes(30)
        Next
        Return New CloudReply(New JObject From {{"forecasts", aForecasts}})
    End Function

End Class
