' Stand-in for a Shelly Gen2 switch (shellyplus1pm): its MQTT topics under <id>/, its RPC over MQTT and the
' Script RPCs of its HTTP API.
Imports Newtonsoft.Json.Linq

''' <summary>
''' A Gen2 Shelly "&lt;type&gt;-&lt;mac&gt;" with one switch. On connecting it publishes &lt;id&gt;/online
''' (retained, its will is "false"), &lt;id&gt;/status/wifi (its address as sta_ip), status/switch:0 and
''' status/input:0 (again on status_update at &lt;id&gt;/command), and a NotifyFullStatus on
''' &lt;id&gt;/events/rpc. It answers JSON-RPC requests on &lt;id&gt;/rpc (Switch.Set, Switch.Toggle,
''' Switch.GetStatus) on &lt;src&gt;/rpc, and after a change publishes NotifyStatus and status/switch:0. Over HTTP it answers /rpc/Script.List, Script.Create,
''' Script.PutCode, Script.Start, Script.Stop and Script.SetConfig, keeping the scripts they make.
''' </summary>
Public Class ShellyGen2
    Inherits MqttDevice

    Public Class Script
        Public Id As Integer
        Public Name As String
        Public Enable As Boolean
        Public Running As Boolean
        Public Code As String = ""
    End Class

    Public ReadOnly Id As String
    Public ReadOnly Ip As String
    Public Output As Boolean
    Public ReadOnly Scripts As New List(Of Script)

    Public Sub New(sBroker As String, iBrokerPort As Integer, sType As String, sMac As String, sIp As String)
        MyBase.New(sBroker, iBrokerPort, sType & "-" & sMac.ToLower, sType & "-" & sMac.ToLower & "/online", "false")
        Id = sType & "-" & sMac.ToLower
        Ip = sIp
        If Ip <> "" Then ServeHttp(Ip)
        Subscribe(Id & "/rpc", Id & "/command")
        Publish(Id & "/online", "true", True)
        PublishStatus()
        Publish(Id & "/events/rpc", "{""src"":""" & Id & """,""dst"":""" & Id & "/events"",""method"":""NotifyFullStatus"",""params"":{""ts"":" & Ts() &
                ",""input:0"":{""id"":0,""state"":false},""switch:0"":" & SwitchStatus("init") & "}}")
    End Sub

    Private Sub PublishStatus()
        Publish(Id & "/status/wifi", "{""sta_ip"":""" & Ip & """,""status"":""got ip"",""ssid"":""home"",""rssi"":-55}")
        Publish(Id & "/status/switch:0", SwitchStatus("init"))
        Publish(Id & "/status/input:0", "{""id"":0,""state"":false}")
    End Sub

    Private Shared Function Ts() As String
        Return (DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds.ToString("0.00", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Power, voltage, energy and temperature are fixed here, and current is derived from them, so
    ''' on gives 23.4 / 230.1 ≈ 0.102 A and off gives 0.000. A real Shelly Plus 1PM reports what it
    ''' measures.
    ''' </summary>
    Private Function SwitchStatus(sSource As String) As String
        Dim ci = Globalization.CultureInfo.InvariantCulture
        Dim dPower As Double = If(Output, 23.4, 0)
        Return "{""id"":0,""source"":""" & sSource & """,""output"":" & Lower(Output) & ",""apower"":" & dPower.ToString("0.0", ci) & ",""voltage"":230.1,""current"":" &
            (dPower / 230.1).ToString("0.000", ci) & ",""aenergy"":{""total"":1520.3,""by_minute"":[0.0,0.0,0.0],""minute_ts"":1700000000},""temperature"":{""tC"":41.2,""tF"":106.2}}"
    End Function

    Protected Overrides Function OnMessage(sTopic As String, sPayload As String) As Boolean
        If sTopic = Id & "/command" Then
            If sPayload = "status_update" Then PublishStatus()
            Return False
        End If
        If Not sPayload.StartsWith("{") Then Return False
        Dim o As JObject = JObject.Parse(sPayload)
        Dim sSrc As String = CStr(o("src"))
        Dim sResult As String
        Dim bWasOn As Boolean = Output
        Select Case CStr(o("method"))
            Case "Switch.Set"
                ' Only params.on is read here, and params.id is ignored. On a real Gen2 device, id
                ' is required and picks which switch is set.
                Output = CBool(o("params")("on"))
                sResult = "{""was_on"":" & Lower(bWasOn) & "}"
            Case "Switch.Toggle"
                Output = Not Output
                sResult = "{""was_on"":" & Lower(bWasOn) & "}"
            Case "Switch.GetStatus"
                sResult = SwitchStatus("MQTT")
            Case Else
                If sSrc <> "" Then Publish(sSrc & "/rpc", "{""id"":" & CStr(o("id")) & ",""src"":""" & Id & """,""dst"":""" & sSrc & """,""error"":{""code"":404,""message"":""No handler for " & CStr(o("method")) & """}}")
                Return False
        End Select
        If sSrc <> "" Then Publish(sSrc & "/rpc", "{""id"":" & CStr(o("id")) & ",""src"":""" & Id & """,""dst"":""" & sSrc & """,""result"":" & sResult & "}")
        If Output = bWasOn Then Return False
        Publish(Id & "/events/rpc", "{""src"":""" & Id & """,""dst"":""" & Id & "/events"",""method"":""NotifyStatus"",""params"":{""ts"":" & Ts() &
                ",""switch:0"":{""id"":0,""output"":" & Lower(Output) & ",""source"":""MQTT""}}}")
        Publish(Id & "/status/switch:0", SwitchStatus("MQTT"))
        Return True
    End Function

    ''' <summary>
    ''' Only the Script methods are served over HTTP here, and any other path, Switch.Set included,
    ''' gets 404. A real Gen2 device answers every RPC method under /rpc/.
    ''' </summary>
    Protected Overrides Function OnHttp(sMethod As String, sPath As String, dQuery As Dictionary(Of String, String), sBody As String) As String
        Dim oScript As Script = Nothing
        Dim sId As String = Nothing
        If dQuery.TryGetValue("id", sId) Then oScript = Scripts.Find(Function(s) s.Id.ToString = sId)
        Select Case sPath
            Case "/rpc/Script.List"
                Return "{""scripts"":[" & String.Join(",", Scripts.Select(Function(s) "{""id"":" & s.Id & ",""name"":""" & s.Name & """,""enable"":" & Lower(s.Enable) & ",""running"":" & Lower(s.Running) & "}")) & "]}"
            Case "/rpc/Script.Create"
                oScript = New Script With {.Id = Scripts.Count + 1, .Name = If(dQuery.ContainsKey("name"), dQuery("name"), "")}
                Scripts.Add(oScript)
                Return "{""id"":" & oScript.Id & "}"
            Case "/rpc/Script.PutCode"
                Dim o As JObject = JObject.Parse(sBody)
                oScript = Scripts.Find(Function(s) s.Id = CInt(o("id")))
                If oScript Is Nothing Then Return Nothing
                If CBool(o("append")) Then oScript.Code &= CStr(o("code")) Else oScript.Code = CStr(o("code"))
                Return "{""len"":" & oScript.Code.Length & "}"
            Case "/rpc/Script.Start", "/rpc/Script.Stop"
                If oScript Is Nothing Then Return Nothing
                Dim bWas As Boolean = oScript.Running
                ' Start and Stop only flip Running here, and the stored code is never run, unlike
                ' on a real device, which executes the script.
                oScript.Running = sPath.EndsWith("Start")
                Return "{""was_running"":" & Lower(bWas) & "}"
            Case "/rpc/Script.SetConfig"
                If oScript Is Nothing OrElse Not dQuery.ContainsKey("config") Then Return Nothing
                Dim o As JObject = JObject.Parse(dQuery("config"))
                If o("enable") IsNot Nothing Then oScript.Enable = CBool(o("enable"))
                If o("name") IsNot Nothing Then oScript.Name = CStr(o("name"))
                Return "{""restart_required"":false}"
        End Select
        Return Nothing
    End Function

    Public Overrides Function State() As String
        Return "{""id"":""" & Id & """,""output"":" & Lower(Output) & ",""scripts"":[" & String.Join(",", Scripts.Select(Function(s) "{""id"":" & s.Id & ",""name"":""" & s.Name & """,""enable"":" & Lower(s.Enable) & ",""running"":" & Lower(s.Running) & ",""code_length"":" & s.Code.Length & "}")) & "]}"
    End Function

End Class
