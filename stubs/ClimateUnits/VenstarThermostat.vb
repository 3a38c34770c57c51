' Stand-in for a Venstar ColorTouch thermostat's local API: GET /query/info, /query/sensors, /query/runtimes,
' /query/alerts, POST /control (form body), and the SSDP answer to an M-SEARCH for venstar:thermostat:ecp.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' Keeps the thermostat's info (mode, fan, heat and cool setpoints, space temperature...). /control takes
''' mode, fan, heattemp and cooltemp as an application/x-www-form-urlencoded body and refuses setpoints
''' outside their limits or closer than setpointdelta (cool must stay that far above heat).
''' </summary>
Public Class VenstarThermostat
    Implements IDisposable

    Public Const SSDP_PORT As Integer = 1900
    Private ReadOnly sAddress As String
    Private ReadOnly oHttp As UnitHttp
    Private ReadOnly oSsdp As UdpClient
    ''' <summary>
    ''' spacetemp and hum never change here, as nothing writes them, whereas a real thermostat
    ''' reports its measured temperature and humidity.
    ''' </summary>
    Public ReadOnly Info As JObject = JObject.Parse("{""name"":""Hallway"",""mode"":0,""state"":0,""fan"":0,""fanstate"":0,""tempunits"":0," &
        """schedule"":0,""schedulepart"":0,""away"":0,""holiday"":0,""override"":0,""overridetime"":0,""forceunocc"":0,""spacetemp"":72," &
        """heattemp"":68,""cooltemp"":75,""cooltempmin"":35,""cooltempmax"":99,""heattempmin"":35,""heattempmax"":99,""setpointdelta"":2," &
        """activestage"":0,""hum_active"":0,""hum"":40,""hum_setpoint"":0,""dehum_setpoint"":0,""availablemodes"":0}")

    Public Sub New(sAddressIn As String, Optional iPort As Integer = 80)
        sAddress = sAddressIn
        oHttp = New UnitHttp(sAddress, iPort, AddressOf Answer)
        oSsdp = New UdpClient(New IPEndPoint(IPAddress.Parse(sAddress), SSDP_PORT))
        Dim oThread As New Thread(AddressOf Ssdp) With {.IsBackground = True}
        oThread.Start()
    End Sub

    Public Function Value(sName As String) As Integer
        SyncLock Info
            Return CInt(Info(sName))
        End SyncLock
    End Function

    Private Sub Ssdp()
        Try
            Do
                Dim oFrom As New IPEndPoint(IPAddress.Any, 0)
                Dim sSearch As String = Encoding.UTF8.GetString(oSsdp.Receive(oFrom))
                If sSearch.StartsWith("M-SEARCH") AndAlso sSearch.IndexOf("venstar:thermostat:ecp", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    ' The MAC in the USN is fixed here rather than the thermostat's own.
                    Dim aReply() As Byte = Encoding.UTF8.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Cache-Control: max-age=300" & vbCrLf & "ST: venstar:thermostat:ecp" & vbCrLf &
                        "Location: http://" & sAddress & "/" & vbCrLf & "USN:colortouch:ecp:00:23:a7:3a:b2:72:name:" & Uri.EscapeDataString(CStr(Info("name"))) & ":type:residential" & vbCrLf & vbCrLf)
                    oSsdp.Send(aReply, aReply.Length, oFrom)
                End If
            Loop
        Catch
        End Try
    End Sub

    Private Function Answer(oRequest As UnitRequest) As KeyValuePair(Of String, String)
        SyncLock Info
            If oRequest.Method = "GET" Then
                Select Case oRequest.Path
                    Case "/query/info" : Return Ok(Info.ToString(Newtonsoft.Json.Formatting.None))
                    ' The outdoor sensor always reads 60 here, whereas a real thermostat reports
                    ' what it measures.
                    Case "/query/sensors" : Return Ok("{""sensors"":[{""name"":""Thermostat"",""temp"":" & CStr(Info("spacetemp")) & ",""hum"":" & CStr(Info("hum")) & "},{""name"":""Outdoor"",""temp"":60}]}")
                    ' One entry stamped at today's midnight UTC with every runtime zero, where a
                    ' real thermostat lists the run times it has recorded.
                    Case "/query/runtimes" : Return Ok("{""runtimes"":[{""ts"":" & CLng((Date.UtcNow.Date - #1/1/1970#).TotalSeconds) & ",""heat1"":0,""heat2"":0,""cool1"":0,""cool2"":0,""aux1"":0,""aux2"":0,""fc"":0}]}")
                    Case "/query/alerts" : Return Ok("{""alerts"":[{""name"":""Air Filter"",""active"":false},{""name"":""UV Lamp"",""active"":false},{""name"":""Service"",""active"":false}]}")
                End Select
            ElseIf oRequest.Method = "POST" AndAlso oRequest.Path = "/control" Then
                Dim sType As String = ""
                oRequest.Headers.TryGetValue("content-type", sType)
                If If(sType, "").Split(";"c)(0).Trim <> "application/x-www-form-urlencoded" Then Return Failed("Content type must be application/x-www-form-urlencoded")
                Dim oForm As Dictionary(Of String, String) = UnitHttp.ParseForm(oRequest.Body)
                Dim oNew As JObject = CType(Info.DeepClone, JObject)
                For Each kv In oForm
                    Dim dValue As Double
                    If Not {"mode", "fan", "heattemp", "cooltemp"}.Contains(kv.Key) OrElse Not Double.TryParse(kv.Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dValue) Then Return Failed("Invalid parameter " & kv.Key)
                    oNew(kv.Key) = CInt(dValue)
                Next
                If CInt(oNew("mode")) < 0 OrElse CInt(oNew("mode")) > 3 OrElse CInt(oNew("fan")) < 0 OrElse CInt(oNew("fan")) > 1 Then Return Failed("Invalid mode or fan")
                If CInt(oNew("heattemp")) < CInt(oNew("heattempmin")) OrElse CInt(oNew("heattemp")) > CInt(oNew("heattempmax")) OrElse
                   CInt(oNew("cooltemp")) < CInt(oNew("cooltempmin")) OrElse CInt(oNew("cooltemp")) > CInt(oNew("cooltempmax")) Then Return Failed("Setpoint out of range")
                If CInt(oNew("cooltemp")) - CInt(oNew("heattemp")) < CInt(oNew("setpointdelta")) Then Return Failed("Setpoints too close")
                For Each kv In oForm
                    Info(kv.Key) = oNew(kv.Key)
                Next
                Return Ok("{""success"":true}")
            End If
        End SyncLock
        Return New KeyValuePair(Of String, String)("404 Not Found", "")
    End Function

    Private Shared Function Ok(sBody As String) As KeyValuePair(Of String, String)
        Return New KeyValuePair(Of String, String)("200 OK", sBody)
    End Function

    Private Shared Function Failed(sReason As String) As KeyValuePair(Of String, String)
        Return Ok("{""error"":true,""reason"":""" & sReason & """}")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        oHttp.Dispose()
        oSsdp.Close()
    End Sub

End Class
