' Maps a live watering-status message for Json.NET: the station running now, the queue of station
' events, the rain-sensor hold flag and run-time totals.
Imports Newtonsoft.Json
Class OrbitWaterInProgress
    <JsonProperty("current_station")>
    Public Property Current_station As Integer
    <JsonProperty("water_event_queue")>
    Public Property Water_event_queue As OrbitWaterEventQueue()
    <JsonProperty("event")>
    Public Property [Event] As String
    <JsonProperty("status")>
    Public Property status As String
    <JsonProperty("rain_sensor_hold")>
    Public Property Rain_sensor_hold As Boolean
    <JsonProperty("device_id")>
    Public Property Device_id As String
    ''' <summary>
    ''' Timestamps are typed as text here, unlike the DateTime fields in the other classes, so
    ''' callers must parse them.
    ''' </summary>
    <JsonProperty("timestamp")>
    Public Property Timestamp As String
    <JsonProperty("program")>
    Public Property Program As String
    <JsonProperty("started_watering_station_at")>
    Public Property Started_watering_station_at As String
    <JsonProperty("run_time")>
    Public Property Run_time As Double
    <JsonProperty("total_run_time_sec")>
    Public Property Total_run_time_sec As Integer
End Class
Class OrbitWaterEventQueue
    <JsonProperty("program")>
    Public Property Program As Object
    ''' <summary>
    ''' Station is a string in queue entries but an Integer in OrbitRunTime, so matching the two
    ''' needs a conversion.
    ''' </summary>
    <JsonProperty("station")>
    Public Property Station As String
    <JsonProperty("run_time_sec")>
    Public Property Run_time_sec As Integer
End Class
