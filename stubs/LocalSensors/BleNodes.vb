' Stand-ins for the BLE-to-MQTT gateways the plugin listens to: an OpenMQTTGateway (BTtoMQTT) and an ESPresense room node.
Imports System.Text
Imports MQTTnet
Imports Newtonsoft.Json.Linq

''' <summary>
''' An OpenMQTTGateway with a BLE radio at &lt;gateway topic&gt;, e.g. "home/OMG_ESP32_BLE". What it
''' hears (Advertise: the MAC and the decoded JSON) goes to &lt;gateway&gt;/BTtoMQTT/&lt;MAC without
''' colons&gt;. It takes its configuration as JSON on &lt;gateway&gt;/commands/MQTTtoBT/config
''' (enabled, ignoreWBlist, onlysensors, white-list, black-list), keeps it, and with it drops
''' adverts while disabled and from a black-listed MAC, or one missing from a non-empty white list,
''' unless the lists are ignored.
''' </summary>
Public Class OmgGateway
    Implements IDisposable

    Public ReadOnly Topic As String
    ''' <summary>The configuration payloads received, in order.</summary>
    Public ReadOnly ConfigReceived As New List(Of String)
    Public Property Enabled As Boolean = True
    Public Property IgnoreWBlist As Boolean = True
    Public Property OnlySensors As Boolean = False
    Public ReadOnly WhiteList As New List(Of String)
    Public ReadOnly BlackList As New List(Of String)

    Private ReadOnly oClient As MQTTnet.Client.ClientSetup

    Public Sub New(sBroker As String, iPort As Integer, sGatewayTopic As String)
        Topic = sGatewayTopic
        oClient = New MQTTnet.Client.ClientSetup(sBroker, iPort, False, Nothing, Nothing, Security.Authentication.SslProtocols.None, MQTTnet.Formatter.MqttProtocolVersion.V311, Nothing)
        AddHandler oClient.MqttMsgPublishReceived, AddressOf Received
        oClient.Connect("omg-" & Topic.Replace("/", "-"), "", "", True, 0, True, Topic & "/LWT", "offline", True, 60)
        oClient.Subscribe({Topic & "/commands/MQTTtoBT/config"}, {0})
        oClient.Publish(Topic & "/LWT", "online", 0, True)
    End Sub

    Private Sub Received(sender As Object, e As MqttApplicationMessage)
        Dim sPayload As String = Encoding.UTF8.GetString(e.Payload)
        SyncLock ConfigReceived
            ConfigReceived.Add(sPayload)
            Dim o As JObject = JObject.Parse(sPayload)
            If o("enabled") IsNot Nothing Then Enabled = CBool(o("enabled"))
            If o("ignoreWBlist") IsNot Nothing Then IgnoreWBlist = CBool(o("ignoreWBlist"))
            If o("onlysensors") IsNot Nothing Then OnlySensors = CBool(o("onlysensors"))
            If o("white-list") IsNot Nothing Then WhiteList.Clear() : WhiteList.AddRange(o("white-list").Select(Function(t) CStr(t)))
            If o("black-list") IsNot Nothing Then BlackList.Clear() : BlackList.AddRange(o("black-list").Select(Function(t) CStr(t)))
        End SyncLock
    End Sub

    ''' <summary>Publishes one advert as the gateway decodes it; False when the configuration drops it.</summary>
    Public Function Advertise(sMac As String, sJson As String) As Boolean
        SyncLock ConfigReceived
            If Not Enabled Then Return False
            If Not IgnoreWBlist AndAlso (BlackList.Contains(sMac) OrElse (WhiteList.Count > 0 AndAlso Not WhiteList.Contains(sMac))) Then Return False
        End SyncLock
        Dim o As JObject = JObject.Parse(sJson)
        o("id") = sMac
        oClient.Publish(Topic & "/BTtoMQTT/" & sMac.Replace(":", ""), o.ToString(Newtonsoft.Json.Formatting.None), 0, False)
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        oClient.Disconnect()
    End Sub

End Class

''' <summary>
''' An ESPresense node in one room: each device it measures goes to espresense/devices/&lt;device&gt;/&lt;room&gt;
''' as {"id","distance","rssi"}.
''' </summary>
Public Class EspresenseNode
    Implements IDisposable

    Public ReadOnly Room As String
    Private ReadOnly oClient As MQTTnet.Client.ClientSetup

    Public Sub New(sBroker As String, iPort As Integer, sRoom As String)
        Room = sRoom
        oClient = New MQTTnet.Client.ClientSetup(sBroker, iPort, False, Nothing, Nothing, Security.Authentication.SslProtocols.None, MQTTnet.Formatter.MqttProtocolVersion.V311, Nothing)
        oClient.Connect("espresense-" & sRoom, "", "", True, 0, True, "espresense/rooms/" & sRoom & "/status", "offline", True, 60)
        oClient.Publish("espresense/rooms/" & sRoom & "/status", "online", 0, True)
    End Sub

    Public Sub Measure(sDevice As String, nDistance As Double)
        Dim nRssi As Integer = CInt(-59 - 20 * Math.Log10(Math.Max(nDistance, 0.1)))
        Dim o As New JObject From {{"id", sDevice}, {"distance", Math.Round(nDistance, 2)}, {"rssi", nRssi}}
        oClient.Publish("espresense/devices/" & sDevice & "/" & Room, o.ToString(Newtonsoft.Json.Formatting.None), 0, False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        oClient.Disconnect()
    End Sub

End Class
