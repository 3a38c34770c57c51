' Stand-ins for the devices the plugin finds over MQTT, which can't be had here: Shelly Gen1 and Gen2,
' a Tasmota plug, a Home Assistant discovery node and a nodejs-poolController pool.
' Usage: mono MqttDevices.exe <broker host> <broker port> <kind> [<mac or name> [<ip>]]
'   kind: shelly1 | shellydimmer2 | shellyrgbw2 | shellyplus1pm | tasmota | homeassistant | pool
' A device with an ip answers HTTP there (port 80 unless "ip:port"). It runs until its standard input
' closes and prints its state after every command that changes it.
Module Program

    Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: <broker host> <broker port> <shelly1|shellydimmer2|shellyrgbw2|shellyplus1pm|tasmota|homeassistant|pool> [<mac or name> [<ip>]]")
            Return 1
        End If
        Dim sHost As String = args(0)
        Dim iPort As Integer = CInt(args(1))
        Dim sName As String = If(args.Length > 3, args(3), "A4CF12F45E01")
        Dim sIp As String = If(args.Length > 4, args(4), "")
        Dim oDevice As MqttDevice
        Select Case args(2)
            Case "shelly1", "shellydimmer2", "shellyrgbw2"
                oDevice = New ShellyGen1(sHost, iPort, args(2), sName, sIp)
            Case "shellyplus1pm"
                oDevice = New ShellyGen2(sHost, iPort, args(2), sName, sIp)
            Case "tasmota"
                oDevice = New TasmotaPlug(sHost, iPort, sName, sIp)
            Case "homeassistant"
                oDevice = New HomeAssistantNode(sHost, iPort, If(args.Length > 3, args(3), "gardennode"))
            Case "pool"
                oDevice = New PoolController(sHost, iPort)
            Case Else
                Console.Error.WriteLine("unknown kind " & args(2))
                Return 1
        End Select
        AddHandler oDevice.Changed, Sub(s, sState) Console.WriteLine("state " & sState)
        Using oDevice
            Console.WriteLine("started " & oDevice.State())
            Console.In.ReadToEnd()
        End Using
        Return 0
    End Function

End Module
