' Maps a humidifier status reply onto an envelope class whose body property holds the device
' readings, with Newtonsoft.Json binding each JSON key named in the attributes.
Imports Newtonsoft.Json

Class SwitchbotHumidifier
    <JsonProperty("statusCode")>
    Public Property StatusCode As Integer

    <JsonProperty("body")>
    Public Property Body As SwitchbotHumidifierBody

    <JsonProperty("message")>
    Public Property Message As String
End Class

Class SwitchbotHumidifierBody
    <JsonProperty("deviceId")>
    Public Property DeviceId As String

    <JsonProperty("deviceType")>
    Public Property DeviceType As String

    <JsonProperty("hubDeviceId")>
    Public Property HubDeviceId As String

    <JsonProperty("power")>
    Public Property Power As String

    <JsonProperty("humidity")>
    Public Property Humidity As Integer

    ''' <summary>
    ''' Double keeps fractional readings, unlike Humidity, which is an Integer.
    ''' </summary>
    <JsonProperty("temperature")>
    Public Property Temperature As Double

    <JsonProperty("nebulizationEfficiency")>
    Public Property NebulizationEfficiency As Integer

    ''' <summary>
    ''' A missing boolean key deserialises to False, so an absent flag reads the same as one sent as
    ''' false.
    ''' </summary>
    <JsonProperty("auto")>
    Public Property Auto As Boolean

    <JsonProperty("childLock")>
    Public Property ChildLock As Boolean

    <JsonProperty("sound")>
    Public Property Sound As Boolean

    <JsonProperty("lackWater")>
    Public Property LackWater As Boolean
End Class
