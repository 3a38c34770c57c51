' Stand-in for MQTTnet, whose served versions have no net48 build: the application message, its builder and the protocol version, as VALNEVIA uses them.
Option Strict On
Option Explicit On

Namespace MQTTnet

    ''' <summary>
    ''' One MQTT application message. A plain class with settable properties, because the retained
    ''' set is saved and loaded as JSON (List(Of MqttApplicationMessage)).
    ''' </summary>
    Public Class MqttApplicationMessage
        Public Property Topic As String
        ''' <summary>
        ''' The raw payload. A message without payload has an empty array.
        ''' </summary>
        Public Property Payload As Byte()
        ''' <summary>
        ''' 0, 1 or 2. The broker keeps it with a retained message and delivers at no more than it.
        ''' </summary>
        Public Property QualityOfServiceLevel As Byte
        Public Property Retain As Boolean
    End Class

    Public Class MqttApplicationMessageBuilder
        Private ReadOnly oMessage As New MqttApplicationMessage With {.Payload = New Byte() {}}

        Public Function WithTopic(sTopic As String) As MqttApplicationMessageBuilder
            oMessage.Topic = sTopic
            Return Me
        End Function

        ''' <summary>
        ''' The string is sent as UTF-8. Nothing gives an empty payload.
        ''' </summary>
        Public Function WithPayload(sPayload As String) As MqttApplicationMessageBuilder
            oMessage.Payload = If(sPayload Is Nothing, New Byte() {}, System.Text.Encoding.UTF8.GetBytes(sPayload))
            Return Me
        End Function

        Public Function Build() As MqttApplicationMessage
            Return New MqttApplicationMessage With {.Topic = oMessage.Topic, .Payload = oMessage.Payload,
                .QualityOfServiceLevel = oMessage.QualityOfServiceLevel, .Retain = oMessage.Retain}
        End Function
    End Class

End Namespace

Namespace MQTTnet.Formatter

    ''' <summary>
    ''' The value is the protocol level byte sent in CONNECT.
    ''' </summary>
    Public Enum MqttProtocolVersion
        Unknown = 0
        V310 = 3
        V311 = 4
        V500 = 5
    End Enum

End Namespace
