' Maps a watering-history JSON payload through Json.NET. The root holds an array under "History",
' and each entry records one device's day with its rainfall and a nested irrigation record. The
' JsonProperty strings set the wire keys, so a VB property can be renamed freely, but changing an
' attribute string stops that key from binding.
Imports Newtonsoft.Json
Class OrbitHistories
    <JsonProperty("History")>
    Public Property History As OrbitHistory()
End Class
Class OrbitHistory
    <JsonProperty("id")>
    Public Property id As String
    <JsonProperty("device_id")>
    Public Property device_id As String
    <JsonProperty("date")>
    Public Property [Date] As DateTime
    <JsonProperty("precipitation")>
    Public Property precipitation As Double
    <JsonProperty("irrigation")>
    Public Property irrigation As OrbitIrrigation
    <JsonProperty("created_at")>
    Public Property created_at As DateTime
    <JsonProperty("updated_at")>
    Public Property updated_at As DateTime
End Class

Class OrbitIrrigation
    <JsonProperty("station")>
    Public Property station As Integer
    <JsonProperty("program_name")>
    Public Property program_name As String
    <JsonProperty("start_time")>
    Public Property start_time As DateTime
    <JsonProperty("status")>
    Public Property status As String
    ''' <summary>
    ''' Typed Object so that any JSON token, including null, binds here; callers must check its
    ''' runtime type before using it as a number.
    ''' </summary>
    <JsonProperty("water_volume_gal")>
    Public Property water_volume_gal As Object
    <JsonProperty("budget")>
    Public Property budget As Integer
    <JsonProperty("program")>
    Public Property program As String
    <JsonProperty("run_time")>
    Public Property run_time As Double
End Class
