' Stand-ins for the air conditioners, thermostats and projector of the Local page, which can't be had here.
' Usage: mono ClimateUnits.exe daikin <address> [key]      (HTTP port 80; with a key it answers registered terminals only)
'        mono ClimateUnits.exe intesis <address>           (WMP, TCP 3310)
'        mono ClimateUnits.exe airtouch <address> <name>... (TCP 9200)
'        mono ClimateUnits.exe epson <address> [port]      (ESC/VP.net, TCP 3629)
'        mono ClimateUnits.exe venstar <address>           (HTTP port 80, SSDP port 1900)
' Each answers until its standard input closes.
'        mono ClimateUnits.exe midea <state file> <midea-beautiful-air-cli arguments>
' is the Midea command-line tool, run by a launcher of that name in the tool's folder:
'        #!/bin/sh
'        exec mono /path/ClimateUnits.exe midea "$(dirname "$0")/midea-units.txt" "$@"
Module Program

    Function Main(args As String()) As Integer
        Dim oUnit As IDisposable
        Select Case If(args.Length >= 2, args(0), "")
            Case "midea" : Return MideaCli.Run(args(1), args.Skip(2).ToArray)
            Case "daikin" : oUnit = New DaikinUnit(args(1), 80, If(args.Length > 2, args(2), ""))
            Case "intesis" : oUnit = New IntesisUnit(args(1))
            Case "airtouch" : oUnit = New AirTouchUnit(args(1), If(args.Length > 2, args.Skip(2).ToArray, {"Living"}))
            Case "epson" : oUnit = New EpsonProjector(args(1), If(args.Length > 2, CInt(args(2)), EpsonProjector.PORT))
            Case "venstar" : oUnit = New VenstarThermostat(args(1))
            Case Else
                Console.Error.WriteLine("usage: daikin <address> [key] | intesis <address> | airtouch <address> <name>... | epson <address> [port] | venstar <address> | midea <state file> <arguments>")
                Return 1
        End Select
        Using oUnit
            Console.WriteLine(args(0) & " on " & args(1))
            Console.In.ReadToEnd()
        End Using
        Return 0
    End Function

End Module
