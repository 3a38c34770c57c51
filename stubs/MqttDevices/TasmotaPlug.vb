' Stand-in for a Tasmota plug with an energy meter: its native discovery and its cmnd/stat/tele topics.
Imports System.Globalization

''' <summary>
''' A Tasmota plug with topic "tasmota_&lt;last 6 of mac&gt;" and full topic %prefix%/%topic%/. On
''' connecting it publishes tele/&lt;t&gt;/LWT Online (retained, its will is Offline), its discovery
''' config and sensors on tasmota/discovery/&lt;MAC&gt;/ (retained), then tele/&lt;t&gt;/STATE and
''' tele/&lt;t&gt;/SENSOR. It takes ON, OFF, TOGGLE (or nothing, to ask) on cmnd/&lt;t&gt;/POWER and
''' POWER1, answers stat/&lt;t&gt;/RESULT and stat/&lt;t&gt;/POWER, and publishes STATE and SENSOR again
''' after a change.
''' </summary>
Public Class TasmotaPlug
    Inherits MqttDevice

    Public ReadOnly Topic As String
    Public ReadOnly Mac As String
    Public ReadOnly Ip As String
    Public Power As Boolean
    Private ReadOnly dStart As Date = Now

    Public Sub New(sBroker As String, iBrokerPort As Integer, sMac As String, sIp As String)
        MyBase.New(sBroker, iBrokerPort, "tasmota_" & Right(sMac.ToUpper, 6), "tele/tasmota_" & Right(sMac.ToUpper, 6) & "/LWT", "Offline")
        Mac = sMac.ToUpper
        Topic = "tasmota_" & Right(Mac, 6)
        Ip = sIp
        Subscribe("cmnd/" & Topic & "/#")
        Publish("tele/" & Topic & "/LWT", "Online", True)
        Publish("tasmota/discovery/" & Mac & "/config", "{""ip"":""" & Ip & """,""dn"":""Plug"",""fn"":[""Plug"",null,null,null,null,null,null,null],""hn"":""" & Topic.Replace("_", "-") &
                "-1234"",""mac"":""" & Mac & """,""md"":""Sonoff S31"",""ty"":0,""if"":0,""ofln"":""Offline"",""onln"":""Online"",""state"":[""OFF"",""ON"",""TOGGLE"",""HOLD""],""sw"":""12.1.1""," &
                """t"":""" & Topic & """,""ft"":""%prefix%/%topic%/"",""tp"":[""cmnd"",""stat"",""tele""],""rl"":[1,0,0,0,0,0,0,0],""swc"":[-1,-1,-1,-1,-1,-1,-1,-1],""swn"":[null,null,null,null,null,null,null,null]," &
                """btn"":[0,0,0,0,0,0,0,0],""so"":{""4"":0,""11"":0,""13"":0,""17"":0,""20"":0,""30"":0,""68"":0,""73"":0,""82"":0,""114"":0,""117"":0},""lk"":0,""lt_st"":0,""sho"":[0,0,0,0],""ver"":1}", True)
        Publish("tasmota/discovery/" & Mac & "/sensors", "{""sn"":{""Time"":""" & Now.ToString("s") & """,""ENERGY"":" & Energy() & "},""ver"":1}", True)
        PublishState()
    End Sub

    Private Function Energy() As String
        Dim ci = CultureInfo.InvariantCulture
        Dim dWatt As Double = If(Power, 35.0, 0)
        Return "{""TotalStartTime"":""" & dStart.ToString("s") & """,""Total"":0.125,""Yesterday"":0.040,""Today"":0.010,""Power"":" & dWatt.ToString("0", ci) &
            ",""ApparentPower"":" & dWatt.ToString("0", ci) & ",""ReactivePower"":0,""Factor"":" & If(Power, "1.00", "0.00") & ",""Voltage"":230,""Current"":" & (dWatt / 230).ToString("0.000", ci) & "}"
    End Function

    Private Sub PublishState()
        Dim iUp As Integer = CInt((Now - dStart).TotalSeconds)
        Publish("tele/" & Topic & "/STATE", "{""Time"":""" & Now.ToString("s") & """,""Uptime"":""0T00:00:" & (iUp Mod 60).ToString("00") & """,""UptimeSec"":" & iUp &
                ",""Heap"":25,""SleepMode"":""Dynamic"",""Sleep"":50,""LoadAvg"":19,""MqttCount"":1,""POWER"":""" & If(Power, "ON", "OFF") &
                """,""Wifi"":{""AP"":1,""SSId"":""home"",""Channel"":6,""Mode"":""11n"",""RSSI"":80,""Signal"":-60,""LinkCount"":1,""Downtime"":""0T00:00:03""}}")
        Publish("tele/" & Topic & "/SENSOR", "{""Time"":""" & Now.ToString("s") & """,""ENERGY"":" & Energy() & "}")
    End Sub

    Protected Overrides Function OnMessage(sTopic As String, sPayload As String) As Boolean
        Dim sCommand As String = sTopic.Substring(("cmnd/" & Topic & "/").Length).ToUpper
        If sCommand <> "POWER" AndAlso sCommand <> "POWER1" Then Return False
        Dim bWas As Boolean = Power
        If sPayload <> "" Then Power = OnOff(sPayload, Power)
        Publish("stat/" & Topic & "/RESULT", "{""POWER"":""" & If(Power, "ON", "OFF") & """}")
        Publish("stat/" & Topic & "/POWER", If(Power, "ON", "OFF"))
        If Power = bWas Then Return False
        PublishState()
        Return True
    End Function

    Public Overrides Function State() As String
        Return "{""topic"":""" & Topic & """,""POWER"":""" & If(Power, "ON", "OFF") & """,""ENERGY"":" & Energy() & "}"
    End Function

End Class
