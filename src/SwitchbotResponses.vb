' Defines the classes that Newtonsoft.Json fills from JSON replies, with each JsonProperty
' attribute binding a property to the JSON key of that exact name. Most replies share one envelope
' of statusCode, body and message, repeated in SwitchbotResponse, SwitchbotBot,
' SwitchbotBotStatus, SwitchbotCurtain, SwitchbotMeter and SwitchbotLock, and only the type of
' Body changes. A caller picks the envelope that matches the reply it expects. Keys missing from
' the JSON leave defaults: 0 for Integer, False for Boolean and Nothing for strings, arrays and
' objects.
Imports Newtonsoft.Json

''' <summary>
''' Body can carry device lists or a Result, and whichever keys a reply lacks stay Nothing, so
''' callers should check for Nothing before use.
''' </summary>
Class SwitchbotResponse
    <JsonProperty("statusCode")>
    Public Property StatusCode As Integer


    <JsonProperty("body")>
    Public Property Body As SwitchbotBody


    <JsonProperty("message")>
    Public Property Message As String
End Class


Class SwitchbotBody
    ''' <summary>
    ''' This is Nothing when the key is absent, which differs from an empty array when the reply
    ''' lists no devices.
    ''' </summary>
    <JsonProperty("deviceList")>
    Public Property DeviceList As SwitchbotDevice()


    <JsonProperty("infraredRemoteList")>
    Public Property InfraredRemoteList As SwitchbotinfraredRemoteList()


    <JsonProperty("result")>
    Public Property Result As NexiaResult

End Class

Class SwitchbotDevice
    <JsonProperty("deviceId")>
    Public Property DeviceId As String


    <JsonProperty("deviceName")>
    Public Property DeviceName As String


    <JsonProperty("deviceType")>
    Public Property DeviceType As String


    ''' <summary>
    ''' A reply without this key reads as False, the same as an explicit false.
    ''' </summary>
    <JsonProperty("enableCloudService")>
    Public Property EnableCloudService As Boolean


    <JsonProperty("hubDeviceId")>
    Public Property HubDeviceId As String
End Class


Class SwitchbotBot
    <JsonProperty("statusCode")>
    Public Property StatusCode As Integer


    <JsonProperty("body")>
    Public Property Body As SwitchbotBotBody


    <JsonProperty("message")>
    Public Property Message As String
End Class

Class SwitchbotBotBody
    <JsonProperty("deviceId")>
    Public Property DeviceId As String


    <JsonProperty("deviceType")>
    Public Property DeviceType As String


    <JsonProperty("version")>
    Public Property Version As String


    ''' <summary>
    ''' Power is kept as raw text rather than a Boolean, so callers compare strings.
    ''' </summary>
    <JsonProperty("power")>
    Public Property Power As String


    <JsonProperty("hubDeviceId")>
    Public Property HubDeviceId As String


    <JsonProperty("deviceMode")>
    Public Property DeviceMode As String


    <JsonProperty("battery")>
    Public Property Battery As Integer
End Class


''' <summary>
''' Here body wraps an items array, and each item carries its own Code and Message apart from the
''' outer StatusCode.
''' </summary>
Class SwitchbotBotStatus
    <JsonProperty("statusCode")>
    Public Property StatusCode As Integer


    <JsonProperty("body")>
    Public Property Body As SwitchbotBotBodyItems


    <JsonProperty("message")>
    Public Property Message As String
End Class

Class SwitchbotBotBodyItems
    <JsonProperty("items")>
    Public Property Items As SwitchbotBotStatusBody()
End Class

Class SwitchbotBotStatusBody
    <JsonProperty("deviceId")>
    Public Property DeviceId As String

    ''' <summary>
    ''' Reads 0 when the item has no code key.
    ''' </summary>
    <JsonProperty("code")>
    Public Property Code As Integer


    <JsonProperty("status")>
    Public Property Status As SwitchbotBotBodyStatus


    <JsonProperty("message")>
    Public Property Message As String
End Class


Class SwitchbotBotBodyStatus

    <JsonProperty("battery")>
    Public Property Battery As Integer


    ''' <summary>
    ''' Online is text, not a Boolean, so it is compared as a string.
    ''' </summary>
    <JsonProperty("online")>
    Public Property Online As String


    <JsonProperty("power")>
    Public Property Power As String
End Class

Class SwitchbotCurtain
    <JsonProperty("statusCode")>
    Public Property StatusCode As Integer


    <JsonProperty("body")>
    Public Property Body As SwitchbotCurtainBody


    <JsonProperty("message")>
    Public Property Message As String
End Class


Class SwitchbotCurtainBody
    <JsonProperty("deviceId")>
    Public Property DeviceId As String


    <JsonProperty("deviceType")>
    Public Property DeviceType As String


    <JsonProperty("hubDeviceId")>
    Public Property HubDeviceId As String


    <JsonProperty("calibrate")>
    Public Property Calibrate As Boolean


    ''' <summary>
    ''' The brackets escape Group, a Visual Basic keyword, so it can be used as a property name.
    ''' </summary>
    <JsonProperty("group")>
    Public Property [Group] As Boolean


    <JsonProperty("moving")>
    Public Property Moving As Boolean


    ''' <summary>
    ''' SlidePosition is a string and must be converted before any arithmetic.
    ''' </summary>
    <JsonProperty("slidePosition")>
    Public Property SlidePosition As String


    <JsonProperty("battery")>
    Public Property Battery As Integer

End Class

Class SwitchbotMeter
    <JsonProperty("statusCode")>
    Public Property StatusCode As Integer


    <JsonProperty("body")>
    Public Property Body As SwitchbotMeterBody


    <JsonProperty("message")>
    Public Property Message As String
End Class


Class SwitchbotMeterBody
    <JsonProperty("deviceId")>
    Public Property DeviceId As String


    <JsonProperty("deviceName")>
    Public Property DeviceName As String


    <JsonProperty("deviceType")>
    Public Property DeviceType As String


    <JsonProperty("hubDeviceId")>
    Public Property HubDeviceId As String


    ''' <summary>
    ''' Double keeps fractions, so 21.5 stays 21.5, whereas Battery as an Integer holds whole
    ''' numbers only.
    ''' </summary>
    <JsonProperty("temperature")>
    Public Property Temperature As Double

    <JsonProperty("humidity")>
    Public Property Humidity As Double


    <JsonProperty("battery")>
    Public Property Battery As Integer

End Class



''' <summary>
''' Same envelope as the others, with SwitchbotLockBody as the body type.
''' </summary>
Class SwitchbotLock
    <JsonProperty("statusCode")>
    Public Property StatusCode As Integer


    <JsonProperty("body")>
    Public Property Body As SwitchbotLockBody


    <JsonProperty("message")>
    Public Property Message As String
End Class
