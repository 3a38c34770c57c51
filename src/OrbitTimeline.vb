' Describes a watering program as Json.NET deserializes it. Its schedule sits in a nested
' frequency, its start times arrive as strings, and its per-station durations come as OrbitRunTime
' items. Keys typed Object bind to whatever token arrives, so callers must inspect the runtime
' type before use. Non-nullable fields such as Budget, Enabled and the DateTime stamps keep their
' default value when the key is absent.
Imports Newtonsoft.Json
Class OrbitTimeline
    <JsonProperty("post_delay")>
    Public Property Post_delay As Object
    <JsonProperty("pending_timer_ack")>
    Public Property Pending_timer_ack As Object
    <JsonProperty("name")>
    Public Property Name As String
    <JsonProperty("program_start_date")>
    Public Property Program_start_date As Object
    <JsonProperty("frequency")>
    Public Property Frequency As OrbitFrequency
    <JsonProperty("program_end_date")>
    Public Property Program_end_date As Object
    <JsonProperty("is_basic_program")>
    Public Property Is_basic_program As Object
    <JsonProperty("group_id")>
    Public Property Group_id As Object
    <JsonProperty("updated_at")>
    Public Property Updated_at As DateTime
    <JsonProperty("pre_delay")>
    Public Property Pre_delay As Object
    <JsonProperty("updated_via")>
    Public Property Updated_via As String
    <JsonProperty("start_times")>
    Public Property Start_times As String()
    <JsonProperty("id")>
    Public Property Id As String
    <JsonProperty("budget")>
    Public Property Budget As Integer
    <JsonProperty("group_run_times")>
    Public Property Group_run_times As Object
    <JsonProperty("is_smart_program")>
    Public Property Is_smart_program As Object
    <JsonProperty("device_id")>
    Public Property Device_id As String
    <JsonProperty("program")>
    Public Property Program As Object
    <JsonProperty("run_times")>
    Public Property Run_times As OrbitRunTime()
    <JsonProperty("enabled")>
    Public Property Enabled As Boolean
    <JsonProperty("created_at")>
    Public Property Created_at As DateTime
End Class
Class OrbitFrequency
    <JsonProperty("type")>
    Public Property Type As String
    ''' <summary>
    ''' Typed Object because the interval's JSON type is not fixed here, so read it with a type
    ''' check.
    ''' </summary>
    <JsonProperty("interval")>
    Public Property Interval As Object
    <JsonProperty("interval_start_time")>
    Public Property Interval_start_time As Object
End Class
''' <summary>
''' Groups per-station run times under one device id, in the same shape as the program's Run_times.
''' </summary>
Class OrbitGroupRunTime
    <JsonProperty("device_id")>
    Public Property Device_id As String
    <JsonProperty("run_times")>
    Public Property Run_times As OrbitRunTime()
End Class
Class OrbitRunTime
    <JsonProperty("run_time")>
    Public Property Run_time As Integer
    <JsonProperty("station")>
    Public Property Station As Integer
End Class
