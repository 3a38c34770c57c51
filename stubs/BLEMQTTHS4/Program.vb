' Stand-in for the BLEMQTTHS4 helper, the Linux BLE scanner the plugin starts: it publishes the beacons it hears to the broker.
' Usage: BLEMQTTHS4 <broker address>   (the launcher script beside it runs this program under mono)
' There is no radio here: the beacons heard are the lines "<MAC> <RSSI>" of beacons.txt beside the program, read every
' second. Each is published as Beacon/AA.BB.CC.DD.EE.FF with the RSSI as payload, as the helper does; "1" on
' Beacon/cmnd/MQTTEXIT ends it.
Imports System.IO
Imports System.Text

Module Program

    Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: BLEMQTTHS4 <broker address>")
            Return 1
        End If
        Dim sAir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "beacons.txt")
        Dim oExit As New Threading.ManualResetEvent(False)
        Dim oClient As New MQTTnet.Client.ClientSetup(args(0), 1883, False, Nothing, Nothing, Security.Authentication.SslProtocols.None, MQTTnet.Formatter.MqttProtocolVersion.V311, Nothing)
        AddHandler oClient.MqttMsgPublishReceived, Sub(s, e)
                                                       If e.Topic = "Beacon/cmnd/MQTTEXIT" AndAlso Encoding.UTF8.GetString(e.Payload) = "1" Then oExit.Set()
                                                   End Sub
        If oClient.Connect("BLEMQTTHS4-" & Process.GetCurrentProcess.Id, "", "", False, 0, False, "", "", True, 60) <> 0 Then
            Console.Error.WriteLine("broker " & args(0) & " refused the connection")
            Return 2
        End If
        oClient.Subscribe({"Beacon/cmnd/MQTTEXIT"}, {0})
        Console.WriteLine("BLEMQTTHS4 scanning, publishing to " & args(0))
        Do
            If File.Exists(sAir) Then
                For Each sLine As String In File.ReadAllLines(sAir)
                    Dim asHeard() As String = sLine.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                    If asHeard.Length = 2 Then oClient.Publish("Beacon/" & asHeard(0).Replace(":", ".").ToUpper, asHeard(1), 0, False)
                Next
            End If
        Loop Until oExit.WaitOne(1000)
        oClient.Disconnect()
        Return 0
    End Function

End Module
