' Maps a light's JSON state, show, speed, brightness and type onto string properties, with the
' alarm and zone arrays deserialized into their own classes.
Imports Newtonsoft.Json

Class OmnilogicLights

    <JsonProperty("systemId")>
    Public Property SystemId As String

    <JsonProperty("lightState")>
    Public Property LightState As String

    <JsonProperty("currentShow")>
    Public Property CurrentShow As String

    <JsonProperty("speed")>
    Public Property Speed As String

    <JsonProperty("brightness")>
    Public Property Brightness As String

    <JsonProperty("Name")>
    Public Property Name As String

    <JsonProperty("Type")>
    Public Property [Type] As String

    ''' <summary>
    ''' V2 is kept as text exactly as it arrives, and an absent key leaves this property, like the
    ''' others, Nothing.
    ''' </summary>
    <JsonProperty("V2")>
    Public Property V2 As String

    <JsonProperty("Alarms")>
    Public Property Alarms As OmnilogicAlarms()

    <JsonProperty("zones")>
    Public Property Zones As OmnilogicConfigZones()

End Class
