' Carries deserialised JSON replies for a blind-tilt device; Newtonsoft.Json binds each
' attribute's lower-camel-case key to its Pascal-case property. Two envelopes share the
' statusCode, body and message trio: SwitchbotBlindTilt holds one flat body object, while
' SwitchbotBlindTiltStatus reaches its entries through an "items" array. No checking is done on
' any value.
Imports Newtonsoft.Json

Class SwitchbotBlindTilt
    <JsonProperty("statusCode")>
    Public Property StatusCode As Integer

    <JsonProperty("body")>
    Public Property Body As SwitchbotBlindTiltBody

    <JsonProperty("message")>
    Public Property Message As String
End Class

Class SwitchbotBlindTiltBody
    <JsonProperty("deviceId")>
    Public Property DeviceId As String

    <JsonProperty("deviceType")>
    Public Property DeviceType As String

    <JsonProperty("hubDeviceId")>
    Public Property HubDeviceId As String

    <JsonProperty("version")>
    Public Property Version As Integer

    <JsonProperty("calibrate")>
    Public Property Calibrate As Boolean

    <JsonProperty("group")>
    Public Property Group As Boolean

    <JsonProperty("moving")>
    Public Property Moving As Boolean

    <JsonProperty("direction")>
    Public Property Direction As String

    <JsonProperty("slidePosition")>
    Public Property SlidePosition As Integer

    <JsonProperty("battery")>
    Public Property Battery As Integer
End Class
Class SwitchbotBlindTiltStatus
    <JsonProperty("statusCode")>
    Public Property StatusCode As Integer

    <JsonProperty("body")>
    Public Property Body As SwitchbotBlindTiltBodyItems

    <JsonProperty("message")>
    Public Property Message As String
End Class
Class SwitchbotBlindTiltBodyItems
    ''' <summary>
    ''' A missing or null "items" key leaves this Nothing, so it must be tested before indexing.
    ''' </summary>
    <JsonProperty("items")>
    Public Property Items As SwitchbotBlindTiltStatusBody()
End Class
