' Stand-in for EcoNet.exe, the companion program through which the plugin reaches Rheem's EcoNet cloud: it keeps the
' account's water heaters and talks with the plugin over the plugin's broker.
' Usage: EcoNet.exe [broker address] [port]   (the plugin starts "sudo mono <HS>/bin/<plugin>/EcoNet.exe"; the defaults
' are its internal broker, 127.0.0.1 1883)
' There is no cloud here: the account is EcoNet.json beside the program, {"account_id":..,"equipment":[{"WaterHeater":
' {"device_name":..,"serial_number":..,"SETPOINT":{"value":..,"constraints":{"lowerLimit":..,"upperLimit":..}},"MODE":
' {"value":..,"constraints":{"enumText":[..]}},"ENABLED":{"value":..},"RUNNING":..,"CONNECTED":..}}]}, read afresh for
' every report, so an edit of the file is the equipment changing. The account goes out on EcoNet/Location at the start,
' after every change and every "timer" ms. {"@FIELD":value,..,"serial_number":s} on user/<account_id>/device/desired
' sets that field of the heater with that serial number and is written back to the file; {"message":"shutdown"} on
' EcoNet/message ends the program.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

Module Program

    Private sAccountFile As String
    Private oClient As MQTTnet.Client.ClientSetup
    Private ReadOnly oExit As New ManualResetEvent(False)
    Private ReadOnly oLock As New Object
    Private iTimerMs As Integer = 0

    Function Main(args As String()) As Integer
        sAccountFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EcoNet.json")
        If Not File.Exists(sAccountFile) Then
            Console.Error.WriteLine("no account: " & sAccountFile)
            Return 1
        End If
        Dim sBroker As String = If(args.Length > 0, args(0), "127.0.0.1")
        Dim iPort As Integer = If(args.Length > 1, CInt(args(1)), 1883)
        oClient = New MQTTnet.Client.ClientSetup(sBroker, iPort, False, Nothing, Nothing, Security.Authentication.SslProtocols.None, MQTTnet.Formatter.MqttProtocolVersion.V311, Nothing)
        AddHandler oClient.MqttMsgPublishReceived, AddressOf Received
        If oClient.Connect("EcoNet-" & Process.GetCurrentProcess.Id, "", "", False, 0, False, "", "", True, 60) <> 0 Then
            Console.Error.WriteLine("broker " & sBroker & " refused the connection")
            Return 2
        End If
        oClient.Subscribe({"EcoNet/message", "user/" & CStr(Account()("account_id")) & "/device/desired"}, {0, 0})
        Report()
        Dim dLast As Date = Now
        Do
            If iTimerMs > 0 AndAlso (Now - dLast).TotalMilliseconds >= iTimerMs Then
                Report()
                dLast = Now
            End If
        Loop Until oExit.WaitOne(200)
        oClient.Disconnect()
        Return 0
    End Function

    Private Function Account() As JObject
        SyncLock oLock
            Return JObject.Parse(File.ReadAllText(sAccountFile))
        End SyncLock
    End Function

    Private Sub Report()
        oClient.Publish("EcoNet/Location", Account().ToString(Newtonsoft.Json.Formatting.None), 0, False)
    End Sub

    Private Sub Received(sender As Object, e As MQTTnet.MqttApplicationMessage)
        Try
            Dim oMessage As JObject = JObject.Parse(Encoding.UTF8.GetString(e.Payload))
            If e.Topic = "EcoNet/message" Then
                If CStr(oMessage("message")) = "shutdown" Then oExit.Set()
                If oMessage("timer") IsNot Nothing Then iTimerMs = CInt(oMessage("timer"))
                Return
            End If
            SyncLock oLock
                Dim oAccount As JObject = JObject.Parse(File.ReadAllText(sAccountFile))
                For Each oEquipment As JObject In oAccount("equipment")
                    Dim oHeater As JObject = oEquipment("WaterHeater")
                    If CStr(oHeater("serial_number")) <> CStr(oMessage("serial_number")) Then Continue For
                    For Each oField As JProperty In oMessage.Properties
                        If Not oField.Name.StartsWith("@") Then Continue For
                        Dim sName As String = oField.Name.Substring(1)
                        Dim oValue As JToken = oField.Value
                        Dim oOld As JObject = TryCast(oHeater(sName), JObject)
                        If oOld Is Nothing Then
                            oHeater(sName) = oValue
                            Continue For
                        End If
                        ' A set point outside the heater's limits is held to them, as the heater does.
                        Dim oLimits As JToken = oOld("constraints")
                        If oLimits IsNot Nothing AndAlso oLimits("lowerLimit") IsNot Nothing Then
                            Dim dValue As Double = Math.Min(Math.Max(CDbl(oValue), CDbl(oLimits("lowerLimit"))), CDbl(oLimits("upperLimit")))
                            oValue = If(dValue = Math.Floor(dValue), New JValue(CLng(dValue)), New JValue(dValue))
                        End If
                        oOld("value") = oValue
                        ' A disabled heater stops heating.
                        If sName = "ENABLED" Then oHeater("RUNNING") = If(CInt(oValue) = 0, "", "Running")
                    Next
                Next
                File.WriteAllText(sAccountFile, oAccount.ToString)
            End SyncLock
            Report()
        Catch ex As Exception
            Console.Error.WriteLine("EcoNet " & e.Topic & ": " & ex.Message)
        End Try
    End Sub

End Module
