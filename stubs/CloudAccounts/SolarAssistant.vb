' Stand-in for a Solar Assistant inverter monitor, which can't be had here: it publishes its readings to the MQTT broker it runs (here a broker given by host and port, e.g. Debian's mosquitto).
Imports MQTTnet.Client

''' <summary>
''' Publishes every reading retained under "solar_assistant/&lt;group&gt;/&lt;name&gt;/state", as the
''' monitor does, and again whenever a reading changes (SetReading).
''' </summary>
Public Class SolarAssistant
    Implements IDisposable

    Private ReadOnly oClient As ClientSetup
    Private ReadOnly dReadings As New Dictionary(Of String, String) From {
        {"inverter_1/pv_power", "1520"}, {"inverter_1/load_power", "640"}, {"inverter_1/grid_power", "-880"},
        {"battery_1/state_of_charge", "87"}, {"total/battery_power", "0"}}

    Public Sub New(sBroker As String, iPort As Integer)
        oClient = New ClientSetup(sBroker, iPort, False, Nothing, Nothing, Security.Authentication.SslProtocols.None, MQTTnet.Formatter.MqttProtocolVersion.V311, Nothing)
        oClient.Connect("solar-assistant", "", "", False, 0, False, "", "", True, 60)
        For Each kv As KeyValuePair(Of String, String) In dReadings
            Publish(kv.Key, kv.Value)
        Next
    End Sub

    Public Sub SetReading(sName As String, sValue As String)
        SyncLock dReadings
            dReadings(sName) = sValue
        End SyncLock
        Publish(sName, sValue)
    End Sub

    Private Sub Publish(sName As String, sValue As String)
        oClient.Publish("solar_assistant/" & sName & "/state", sValue, 0, True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        oClient.Disconnect()
    End Sub

End Class
