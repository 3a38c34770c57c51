Imports Newtonsoft.Json
Public Class TankUtilityScript
End Class
''' <summary>
''' Holds one tank reading as mapped by Newtonsoft.Json; each JsonProperty attribute binds a
''' property to its exact JSON key, so the property names themselves need not match.
''' </summary>
Friend Class TankUtilityReading
    <JsonProperty("tank")>
    Public Property Tank As Double
    <JsonProperty("temperature")>
    Public Property Temperature As Double
    ''' <summary>
    ''' The time key is read as a Long number, separate from the time_iso key, which stays a String.
    ''' </summary>
    <JsonProperty("time")>
    Public Property Time As Long
    <JsonProperty("time_iso")>
    Public Property Time_Iso As String
    <JsonProperty("sw_rev")>
    Public Property Sw_rev As String
    <JsonProperty("event_code")>
    Public Property Event_code As Integer
    <JsonProperty("fixed_transmission_time")>
    Public Property Fixed_transmission_time As Integer
    <JsonProperty("reading_interval")>
    Public Property Reading_interval As Integer
    <JsonProperty("transmission_interval")>
    Public Property Transmission_interval As Integer
    <JsonProperty("threshold_1")>
    Public Property Threshold_1 As Integer
    ''' <summary>
    ''' The lowercase property name doesn't affect JSON binding, since the attribute fixes the key.
    ''' </summary>
    <JsonProperty("threshold_2")>
    Public Property threshold_2 As Integer
    <JsonProperty("change_of_value")>
    Public Property Change_of_value As Integer
End Class
