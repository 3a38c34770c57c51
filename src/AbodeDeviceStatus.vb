' Defines separate status shapes for locks, barriers, bulbs, occupancy sensors and LM sensors,
' each binding named JSON keys to typed properties.
Imports Newtonsoft.Json

Friend Class AbodeDeviceLockStatuses
    <JsonProperty("open")>
    Public Property Open As Integer
End Class


Friend Class AbodeDeviceBarrierStatuses
    <JsonProperty("barrier")>
    Public Property Barrier As Integer
End Class

Friend Class AbodeDeviceBulbStatuses
    <JsonProperty("saturation")>
    Public Property Saturation As Integer

    <JsonProperty("hue")>
    Public Property Hue As Integer

    <JsonProperty("level")>
    Public Property Level As String

    ''' <summary>
    ''' Brackets let the Visual Basic keyword Switch serve as a property name; the JSON key stays
    ''' switch.
    ''' </summary>
    <JsonProperty("switch")>
    Public Property [Switch] As String

    <JsonProperty("color_temp")>
    Public Property Color_temp As Integer

    <JsonProperty("color_mode")>
    Public Property Color_mode As String
End Class

Friend Class AbodeDeviceOccupancyStatuses

    <JsonProperty("motion")>
    Public Property Motion As String
End Class

Friend Class AbodeDeviceLMStatuses
    <JsonProperty("temperature")>
    Public Property Temperature As String

    ''' <summary>
    ''' Temp alone is typed Double; temperature, lux and humidity stay unparsed strings.
    ''' </summary>
    <JsonProperty("temp")>
    Public Property Temp As Double

    <JsonProperty("lux")>
    Public Property Lux As String

    <JsonProperty("humidity")>
    Public Property Humidity As String
End Class
