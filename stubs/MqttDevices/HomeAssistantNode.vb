' Stand-in for a device that announces itself by Home Assistant MQTT discovery: a garden node with a
' temperature and humidity sensor and a pump switch.
Imports System.Globalization

''' <summary>
''' A node "&lt;name&gt;" that publishes (retained) homeassistant/sensor/&lt;name&gt;/temperature/config,
''' homeassistant/sensor/&lt;name&gt;/humidity/config and homeassistant/switch/&lt;name&gt;/pump/config,
''' then &lt;name&gt;/availability online (its will is offline), its readings as JSON on
''' &lt;name&gt;/state and the pump on &lt;name&gt;/pump. It takes ON and OFF on &lt;name&gt;/pump/set and
''' publishes the pump again after a change.
''' </summary>
Public Class HomeAssistantNode
    Inherits MqttDevice

    Public ReadOnly Name As String
    Public Pump As Boolean
    Public Temperature As Double = 21.5
    Public Humidity As Double = 48

    Public Sub New(sBroker As String, iBrokerPort As Integer, sName As String)
        MyBase.New(sBroker, iBrokerPort, sName, sName & "/availability", "offline")
        Name = sName
        Subscribe(Name & "/pump/set")
        Dim sDevice As String = """availability_topic"":""" & Name & "/availability"",""device"":{""identifiers"":[""" & Name & """],""name"":""" & Name & """,""model"":""Garden node"",""manufacturer"":""DIY""}"
        Publish("homeassistant/sensor/" & Name & "/temperature/config", "{""name"":""" & Name & " Temperature"",""unique_id"":""" & Name & "_temperature"",""state_topic"":""" & Name &
                "/state"",""device_class"":""temperature"",""unit_of_measurement"":""°C"",""value_template"":""{{ value_json.temperature }}""," & sDevice & "}", True)
        Publish("homeassistant/sensor/" & Name & "/humidity/config", "{""name"":""" & Name & " Humidity"",""unique_id"":""" & Name & "_humidity"",""state_topic"":""" & Name &
                "/state"",""device_class"":""humidity"",""unit_of_measurement"":""%"",""value_template"":""{{ value_json.humidity }}""," & sDevice & "}", True)
        Publish("homeassistant/switch/" & Name & "/pump/config", "{""name"":""" & Name & " Pump"",""unique_id"":""" & Name & "_pump"",""state_topic"":""" & Name &
                "/pump"",""command_topic"":""" & Name & "/pump/set"",""payload_on"":""ON"",""payload_off"":""OFF""," & sDevice & "}", True)
        Threading.Thread.Sleep(200)
        Publish(Name & "/availability", "online", True)
        PublishState()
    End Sub

    Private Sub PublishState()
        Dim ci = CultureInfo.InvariantCulture
        Publish(Name & "/state", "{""temperature"":" & Temperature.ToString("0.0", ci) & ",""humidity"":" & Humidity.ToString("0", ci) & "}")
        Publish(Name & "/pump", If(Pump, "ON", "OFF"))
    End Sub

    ''' <summary>A new reading, published as the node would.</summary>
    Public Sub Measure(dTemperature As Double, dHumidity As Double)
        SyncLock Commands
            Temperature = dTemperature
            Humidity = dHumidity
        End SyncLock
        PublishState()
    End Sub

    Protected Overrides Function OnMessage(sTopic As String, sPayload As String) As Boolean
        Dim bWas As Boolean = Pump
        Pump = OnOff(sPayload, Pump)
        PublishState()
        Return Pump <> bWas
    End Function

    Public Overrides Function State() As String
        Return "{""name"":""" & Name & """,""temperature"":" & Temperature.ToString("0.0", CultureInfo.InvariantCulture) & ",""humidity"":" & Humidity & ",""pump"":""" & If(Pump, "ON", "OFF") & """}"
    End Function

End Class
