Imports HomeSeer.PluginSdk.Devices
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Net.Sockets
Imports System.Web
Imports System.Threading
Imports System.Globalization

Friend Class GW1000
    ''' <summary>
    ''' Parses a month-first date under the current culture: if month 1 comes back, dates are read
    ''' month-first, and the lightning time below is then written in a month-first 12-hour form.
    ''' </summary>
    Private bUSA As Boolean = CDate("1/2/2020").Month = 1

    ''' <summary>
    ''' Paces the accept loop. The loop resets it and waits on it; a finished worker or a restart
    ''' sets it to let the loop move on.
    ''' </summary>
    Private tcpClientConnected As New AutoResetEvent(False)

    ''' <summary>
    ''' Watchdog. Each processed report re-arms it through SetupGW1000Timer. It only elapses, and
    ''' restarts the listener, when no report has arrived for the configured number of minutes.
    ''' </summary>
    Private WithEvents GW1000StatusTimer As New Timers.Timer
    ''' <summary>
    ''' Asks the accept loop to end. The loop clears it as it exits, and GW1000Restart waits on that
    ''' before binding again.
    ''' </summary>
    Private bGW1000Reset As Boolean = False
    ''' <summary>
    ''' Log prefix. It is empty on the first start and "Re" on every start after it, so later log
    ''' lines read "Restart Listening…".
    ''' </summary>
    Private sStarted As String = ""

    Friend iUnit As Integer
    ''' <summary>
    ''' Nothing whenever no accept loop owns a listener. StartGW1000 and GW1000Restart use that to
    ''' choose between building a new listener and reusing one.
    ''' </summary>
    Private oGW1000_Listener As TcpListener

    Public Sub New(iUnitIn As Integer)
        iUnit = iUnitIn
    End Sub

    ''' <summary>
    ''' Binds the listener and starts the accept loop, but only while this unit is not marked
    ''' disconnected. An empty address becomes loopback, and a non-numeric port becomes 8080, before
    ''' binding.
    ''' </summary>
    Public Sub InitGW1000()
        Try
            hsCommon.hsWritelog("zalreVex Debug", "GW1000 Init Disconnect " & gGW1000_Disconnect(iUnit).ToString)
            If (gGW1000_Disconnect(iUnit) = 0) Then
                If gGW1000_IP(iUnit) = "" Then gGW1000_IP(iUnit) = "127.0.0.1"
                If Not IsNumeric(gGW1000_Port(iUnit)) Then gGW1000_Port(iUnit) = "8080"
                Dim GW1000IP = If(gGW1000_IP(iUnit) = "127.0.0.1" OrElse gGW1000_IP(iUnit) = "0.0.0.0",
            IPAddress.Parse("0"),
            IPAddress.Parse(gGW1000_IP(iUnit)))

                ' The watchdog is armed before binding, so a listener that never gets a report is
                ' still restarted after the timeout.
                SetupGW1000Timer()

                Dim ipLocal As IPEndPoint = New IPEndPoint(GW1000IP,
            CInt(gGW1000_Port(iUnit)))
                oGW1000_Listener = New TcpListener(ipLocal)

                oGW1000_Listener.Start()

                hsCommon.hsWritelog(PLUGIN_NAME, sStarted & "Start Listening for GW1000 at " & ipLocal.ToString)
                hsCommon.hsWritelog("zalreVex Debug", sStarted & "Start Listening for GW1000 at " & ipLocal.ToString)
                sStarted = "Re"

                ' The accept loop blocks on the event, so it runs on a pool thread and this method
                ' returns straight after Start.
                ThreadPool.QueueUserWorkItem(Sub() GW1000_listener())
            End If
        Catch ex As Exception
            ' A listener that failed to start has no loop, so none is kept and the next restart or
            ' start builds it anew.
            oGW1000_Listener = Nothing
            hsCommon.hsWritelogEx(PLUGIN_NAME, "Init GW1000 IP " & gGW1000_IP(iUnit) & ":" & gGW1000_Port(iUnit), ex)
            hsCommon.hsWritelogEx("zalreVex Debug", "Init GW1000 IP " & gGW1000_IP(iUnit) & ":" & gGW1000_Port(iUnit), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the timeout in minutes. Calling Stop then Start restarts the countdown, which is how
    ''' each report pushes the next restart further away. A non-numeric, zero or negative setting
    ''' turns the watchdog off.
    ''' </summary>
    Public Sub SetupGW1000Timer()
        If IsNumeric(gGW1000_Timeout(iUnit)) Then
            Dim iTimer As Double = CDbl(gGW1000_Timeout(iUnit))
            If iTimer > 0 Then
                With GW1000StatusTimer
                    .Stop()
                    ' Minutes to milliseconds: a setting of "2.5" gives 150000.
                    .Interval = iTimer * 60000
                    .AutoReset = True
                    .Start()
                End With
            Else
                GW1000StatusTimer.Enabled = False
            End If
        Else
            GW1000StatusTimer.Enabled = False
        End If
    End Sub
    Private Sub GW1000StatusTimer_Elapsed(ByVal Sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles GW1000StatusTimer.Elapsed
        ' The restart can wait several seconds for the loop to end, so it is queued rather than
        ' run on the timer's thread.
        ThreadPool.QueueUserWorkItem(Sub() GW1000Restart())
    End Sub
    Public Sub Restart()
        ThreadPool.QueueUserWorkItem(Sub() GW1000Restart())
    End Sub
    ''' <summary>
    ''' Tears down and rebuilds the listener, for the watchdog and for callers of Restart. It does
    ''' nothing while the unit is marked disconnected.
    ''' </summary>
    Private Sub GW1000Restart()
        hsCommon.hsWritelog(PLUGIN_NAME, "GW1000 Restart Disconnect " & gGW1000_Disconnect(iUnit).ToString)
        If gGW1000_Disconnect(iUnit) = 0 Then
            bGW1000Reset = True
            ' Wakes the accept loop from WaitOne so it sees the reset flag, stops the listener and
            ' sets it to Nothing.
            tcpClientConnected.Set()

            ' The listener loop clears the flag and the listener as it ends; with no loop running,
            ' as after a failed bind, there is no listener, and the flag is cleared here.
            While bGW1000Reset AndAlso oGW1000_Listener IsNot Nothing : Thread.Sleep(1000) : End While
            bGW1000Reset = False

            hsCommon.hsWritelog("zalreVex Debug", "GW1000 Restart Reset " & (oGW1000_Listener Is Nothing).ToString)
            InitGW1000()
        End If
    End Sub

    ''' <summary>
    ''' Clears the disconnect mark first, because both InitGW1000 and the accept loop refuse to run
    ''' while it is set. It then either builds a listener or restarts the one that was kept.
    ''' </summary>
    Public Sub StartGW1000()
        gGW1000_Disconnect(iUnit) = 0
        If oGW1000_Listener Is Nothing Then
            InitGW1000()
        Else
            Try
                SetupGW1000Timer()
                oGW1000_Listener.Start()
            Catch ex As Exception
                hsCommon.hsWritelogEx("zalreVex Debug", "StartGW1000", ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stops the watchdog and drops the listener without touching the disconnect mark. An error
    ''' from Stop, including one caused by no listener being present, is ignored.
    ''' </summary>
    Public Sub Shutdown()
        GW1000StatusTimer.Enabled = False
        Try
            oGW1000_Listener.Stop()
        Catch
        End Try
        oGW1000_Listener = Nothing
    End Sub

    ''' <summary>
    ''' Marks the unit disconnected so the accept loop ends on its next pass, and stops the
    ''' listener. The listener reference is kept, so StartGW1000 can call Start on it again.
    ''' </summary>
    Public Sub StopGW1000()
        gGW1000_Disconnect(iUnit) = 1
        If oGW1000_Listener IsNot Nothing Then
            Try
                oGW1000_Listener.Stop()
            Catch ex As Exception
                hsCommon.hsWritelogEx("zalreVex Debug", "StopGW1000", ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Serves one client at a time. Each pass starts an accept and then blocks until the worker for
    ''' that client, or a restart, sets the event. The loop ends on plugin shutdown, a disconnect
    ''' mark or a reset request.
    ''' </summary>
    Public Sub GW1000_listener()
        Try
            While Not gShutdown AndAlso (gGW1000_Disconnect(iUnit) = 0) AndAlso Not bGW1000Reset
                ' Reset before starting the accept, so that a stale signal from the last worker
                ' cannot let the loop start a second accept at once.
                tcpClientConnected.Reset()
                oGW1000_Listener.BeginAcceptTcpClient(AddressOf GW1000_Worker, oGW1000_Listener)
                tcpClientConnected.WaitOne()
            End While

            If oGW1000_Listener IsNot Nothing Then oGW1000_Listener.Stop()

        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex Debug", "GW1000_listener", ex)
        End Try
        ' Done outside the Try so that, even after an error, GW1000Restart stops waiting and the
        ' next start builds a new listener.
        oGW1000_Listener = Nothing
        bGW1000Reset = False

    End Sub

    ''' <summary>
    ''' Callback for one accepted connection. It reads the whole request as ASCII, pulls out the
    ''' query text, and hands that to Process_GW1000_Data.
    ''' </summary>
    Public Sub GW1000_Worker(State As IAsyncResult)
        Try
            Dim clientSocket As TcpClient = oGW1000_Listener.EndAcceptTcpClient(State)
            Dim networkStream As Stream = Nothing
            Dim readBuff As [Byte]() = New [Byte](1023) {}
            networkStream = clientSocket.GetStream()

            If (networkStream IsNot Nothing) AndAlso networkStream.CanRead Then
                Dim NumberOfBytesRead As Integer
                Dim intBytes As Integer = 0
                Dim sb As New StringBuilder

                ' Reads 1024-byte chunks until Read returns 0, which happens only when the sender
                ' ends the stream. The whole request is collected before any parsing.
                Do
                    NumberOfBytesRead = networkStream.Read(readBuff, 0, readBuff.Length)
                    intBytes = intBytes + NumberOfBytesRead
                    If NumberOfBytesRead > 0 Then
                        sb.Append(Encoding.ASCII.GetString(readBuff, 0, NumberOfBytesRead))
                    Else
                        Exit Do
                    End If
                Loop

                If intBytes > 0 Then
                    Try
                        Dim str As String = sb.ToString
                        If str.StartsWith("GET") Then
                            ' For a GET, the query sits between "GET " and the line end, less the
                            ' trailing " HTTP/1.1". For "GET /d?a=1 HTTP/1.1" plus CRLF, InStr
                            ' gives 21, and Substring(4, 7) yields "/d?a=1".
                            Dim pLoc As Integer = InStr(4, str, vbCrLf)
                            If pLoc > 0 Then
                                Process_GW1000_Data(str.Substring(4, pLoc - 4 - 10))
                            End If
                        Else
                            ' For other methods, the body follows the first blank line. If
                            ' CRLFCRLF starts at position 50 (1-based), the body starts at
                            ' position 54, which is index 53, so Substring(53) is used.
                            Dim pLoc As Integer = InStr(str, vbCrLf & vbCrLf)
                            If pLoc > 0 Then
                                pLoc = pLoc + 4
                                Process_GW1000_Data(str.Substring(pLoc - 1))
                            End If
                        End If
                    Catch ex As Exception
                        hsCommon.hsWritelogEx("zalreVex Debug", "GW1000-Stream", ex)
                    End Try
                End If

                clientSocket.Close()
                networkStream = Nothing
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex Debug", "GW1000-Worker", ex)
        End Try
        ' Set on every path, including when EndAcceptTcpClient throws after the listener is
        ' stopped, so the accept loop is never left waiting on a finished worker.
        tcpClientConnected.Set()
    End Sub

    ''' <summary>
    ''' Turns one report's form-encoded pairs into a flat JSON object, adds derived dewpoint plus
    ''' feels-like or heat index, and publishes it on this unit's topic. Processing a report also
    ''' re-arms the watchdog.
    ''' </summary>
    Public Sub Process_GW1000_Data(wrkstr As String)
        Dim qs As Specialized.NameValueCollection = HttpUtility.ParseQueryString(wrkstr)
        Dim sfields As New StringBuilder
        Dim maxcnt As Integer = qs.Count - 1, ictr As Integer
        ' -999 marks "not yet seen". Derived values are computed only when the needed readings
        ' have replaced it.
        Dim myTempF As Double = -999.0, myRH As Double = -999.0, myWindMPH As Double = -999.0
        Dim sKey As String, sValue As String
        With sfields
            .Append("{")
            For ictr = 0 To maxcnt
                sKey = qs.GetKey(ictr)
                sValue = qs.Get(ictr)
                ' The PASSKEY pair is left out of the JSON. Its value becomes this unit's topic
                ' instead.
                If sKey <> "PASSKEY" Then

                    ' For a GET, the first key still carries the request path in front of it, so
                    ' only the text after the last "/" is kept.
                    If ictr = 0 Then
                        Dim aString As String() = sKey.Split(New Char() {"/"c})
                        sKey = aString(aString.Length - 1)
                    End If
                    .Append("""")
                    .Append(sKey)
                    .Append("""")
                    .Append(":")
                    ' IsNumeric follows the current culture, so a value using the local decimal
                    ' separator is written as a bare JSON number. All other values are quoted as
                    ' strings.
                    If IsNumeric(sValue) Then
                        If sKey = "lightning_time" Then
                            Dim date1970 As Date = New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
                            ' lightning_time holds seconds since 1970 UTC. For example, 86400
                            ' becomes 2 January 1970 00:00 UTC, shown in local time as a quoted
                            ' string.
                            Dim adate = date1970.AddSeconds(CInt(sValue))

                            Dim dLocalTime = adate.ToLocalTime()

                            If bUSA Then
                                sValue = dLocalTime.ToString("MM-dd-yyyy hh:mm:ss tt")
                            Else
                                sValue = dLocalTime.ToString("yyyy-MM-dd HH:mm:ss")
                            End If
                            .Append("""")
                            .Append(sValue)
                            .Append("""")
                        Else
                            ' Swaps the local decimal separator for "." so the JSON number, and
                            ' the invariant-culture parses below, read correctly.
                            .Append(sValue.Replace(gDecimal, "."))
                            ' The outdoor reading always wins: indoor or channel-1 values are
                            ' taken only while nothing is stored yet, and a later tempf or
                            ' humidity overwrites them. The same applies to humidity.
                            If sKey = "tempf" OrElse (myTempF = -999 AndAlso (sKey = "tempinf" OrElse sKey = "temp1f")) Then
                                myTempF = Double.Parse(sValue.Replace(gDecimal, "."), NumberStyles.Float, CultureInfo.InvariantCulture)
                            ElseIf sKey = "humidity" OrElse (myRH = -999.0 AndAlso (sKey = "humidityin" OrElse sKey = "humidity1")) Then
                                myRH = Double.Parse(sValue.Replace(gDecimal, "."), NumberStyles.Float, CultureInfo.InvariantCulture)
                            ElseIf sKey = "windspeedmph" Then
                                myWindMPH = Double.Parse(sValue.Replace(gDecimal, "."), NumberStyles.Float, CultureInfo.InvariantCulture)
                            End If
                        End If
                    Else
                        .Append("""")
                        .Append(sValue)
                        .Append("""")
                    End If
                    ' A comma goes between entries, but not after the last pair.
                    If ictr <> maxcnt Then .Append(",")
                Else
                    ' Colons are removed and spaces and slashes become underscores so the value
                    ' can serve as one topic level: "AB:CD E/F" becomes "ABCD_E_F".
                    gGW1000Topic(iUnit) = sValue.Replace(":", "").Replace(" ", "_").Replace("/", "_")
                End If
            Next
            ' Dewpoint needs both temperature and humidity. With wind speed present the third
            ' value is feels-like; without it, the heat index is used instead.
            If myTempF <> -999.0 AndAlso myRH <> -999.0 Then
                Dim myDewpoint As Double = Dewpoint(myTempF, myRH)
                .Append(",""dewpoint"":")
                .Append(Math.Round(myDewpoint, 1).ToString.Replace(gDecimal, "."))
                If myWindMPH <> -999.0 Then
                    Dim myFeelslike As Double = FeelsLike(myTempF, myRH, myWindMPH)
                    .Append(",""feelslike"":")
                    .Append(Math.Round(myFeelslike, 1).ToString.Replace(gDecimal, "."))
                Else
                    Dim myHeatIndex As Double = HeatIndex(myTempF, myRH)
                    .Append(",""heatindex"":")
                    .Append(Math.Round(myHeatIndex, 1).ToString.Replace(gDecimal, "."))
                End If
            End If
            .Append("}")
        End With
        Dim snewMessage As String = sfields.ToString
        SendMQTTInternal(gGW1000Topic(iUnit), snewMessage)
        sfields = Nothing
        ' Re-arming here means the watchdog measures time since the last processed report.
        SetupGW1000Timer()
    End Sub

    ''' <summary>
    ''' Sets up the device for one report key: icon, decimals, unit suffix, and a scaling expression
    ''' for when the key's unit differs from the chosen scale. Only keys that have an icon and an
    ''' existing receive entry are set up.
    ''' </summary>
    Public Sub SetupGW1000Device(ByVal sKey As String)
        Dim sImg As String = ""
        Dim iDec As Integer = 0
        Dim sSuffix As String = ""
        Dim sScale As String = ""

        Dim ioStatusType As StatusTypes = StatusTypes.Number

        Select Case sKey
            ' These keys get no icon, so the setup block below is skipped for them.
            Case "stationtype", "freq", "model", "dateutc"
            Case "windspeedmph", "windgustmph", "maxdailygust", "windspdmph_avg10m"
                sImg = "fan-state-low.png"
                iDec = 2
                If gGlobalTempScaleF Then
                    sSuffix = " mph"
                Else
                    sSuffix = " kph"
                    ' Speeds arrive in mph. The expression multiplies the payload by 1.609344 when
                    ' the metric scale is chosen.
                    sScale = "$$PAYLOAD:*1.609344"
                End If
            Case "solarradiation"
                sImg = "daytime.png"
                sSuffix = " wm2"
                iDec = 2
            Case "uv"
                sImg = "ultraviolet.png"
            Case "lightning"
                sImg = "electricity.gif"
                ioStatusType = StatusTypes.Text
            Case "lightning_time"
                sImg = "electricity.gif"
                ioStatusType = StatusTypes.Text
            Case "lightning_num", "lightning_day"
                sImg = "electricity.gif"
                sSuffix = "cnt"
            Case "lightning_distance"
                sImg = "electricity.gif"
                If gGlobalTempScaleF Then
                    sSuffix = " miles"
                    ' Distance is scaled the other way, divided by 1.609344 for miles, so it is
                    ' taken to arrive in kilometres.
                    sScale = "$$PAYLOAD:/1.609344"
                Else
                    sSuffix = " km"
                End If
            Case "wh65batt", "wh32batt", "wh25batt", "wh26batt"
                sImg = "battery_75.png"
                iDec = 0
                sSuffix = " %"
                ' Maps 0 to 100% and 1 to 0%: MOD(0+1,2)*100 gives 100, and MOD(1+1,2)*100 gives
                ' 0.
                sScale = "LIMIT(MOD($$PAYLOAD:+1,2)*100/1,0,100)"
            Case "battin", "battout", "batt_co2"
                sImg = "battery_75.png"
                iDec = 0
                sSuffix = " %"
                sScale = "LIMIT($$PAYLOAD:*100/1,0,100)"
            Case "wh57batt"
                sImg = "battery_75.png"
                iDec = 0
                sSuffix = " %"
                ' A linear scale clamped to 0..100: a payload of 3 gives 75, and 5 gives 125,
                ' which is limited to 100.
                sScale = "LIMIT($$PAYLOAD:*100/4,0,100)"
            Case "wh68batt", "wh40batt", "wh80batt"
                sImg = "battery_75.png"
                iDec = 0
                sSuffix = " %"
                sScale = "LIMIT($$PAYLOAD:*100/1.5,0,100)"
            Case Else
                ' Order matters here. The prefix tests for batteries must come before the general
                ' "batt" test, or every battery key would get the 0..1 scale.
                If sKey.StartsWith("leakbatt") OrElse sKey = "co2_batt" Then
                    sImg = "battery_75.png"
                    iDec = 0
                    sSuffix = " %"
                    sScale = "LIMIT($$PAYLOAD:*100/5,0,100)"
                ElseIf sKey.StartsWith("soilbatt") Then
                    sImg = "battery_75.png"
                    iDec = 0
                    sSuffix = " %"
                    sScale = "LIMIT($$PAYLOAD:*100/1.5,0,100)"
                ElseIf sKey.StartsWith("pm25batt") Then
                    sImg = "battery_75.png"
                    iDec = 0
                    sSuffix = " %"
                    sScale = "LIMIT($$PAYLOAD:*100/6,0,100)"
                ElseIf sKey.StartsWith("batt") Then
                    sImg = "battery_75.png"
                    iDec = 0
                    sSuffix = " %"
                    sScale = "LIMIT(MOD($$PAYLOAD:+1,2)*100/1,0,100)"
                ElseIf InStr(sKey, "batt") > 0 Then
                    sImg = "battery_75.png"
                    iDec = 0
                    sSuffix = " %"
                    sScale = "LIMIT($$PAYLOAD:*100/1,0,100)"
                ElseIf InStr(sKey, "aqi") > 0 Then
                    sImg = "white-cool.png"
                    sSuffix = "AQI"
                    iDec = 1
                ElseIf InStr(sKey, "pm25") > 0 Then
                    sImg = "white-cool.png"
                    sSuffix = "ug/m3"
                    iDec = 1
                ElseIf InStr(sKey, "winddir") > 0 Then
                    sImg = "fan-state-low.png"
                    sSuffix = " deg"
                ElseIf InStr(sKey, "barom") > 0 Then
                    sImg = "yellow.png"
                    iDec = 3
                    If gGlobalTempScaleF Then
                        sSuffix = " inHg"
                    Else
                        sSuffix = " kPa"
                        sScale = "$$PAYLOAD:*3.386375"
                    End If
                ElseIf InStr(sKey, "temp") <> 0 OrElse InStr(sKey, "feelslike") > 0 OrElse InStr(sKey, "dewpoint") > 0 OrElse InStr(sKey, "heatindex") > 0 Then
                    iDec = 1
                    sImg = "Thermometer-00.png"
                    If gGlobalTempScaleF Then
                        sSuffix = " " & Chr(176) & "F"
                    Else
                        sSuffix = " " & Chr(176) & "C"
                        sScale = "($$PAYLOAD:-32)/1.8"
                    End If
                ElseIf InStr(sKey, "tf_ch") > 0 Then
                    iDec = 1
                    sImg = "Thermometer-00.png"
                    If gGlobalTempScaleF Then
                        sSuffix = " " & Chr(176) & "F"
                    Else
                        sSuffix = " " & Chr(176) & "C"
                        sScale = "($$PAYLOAD:-32)/1.8"
                    End If
                ElseIf InStr(sKey, "tc_ch") > 0 Then
                    iDec = 1
                    sImg = "Thermometer-00.png"
                    If gGlobalTempScaleF Then
                        sSuffix = " " & Chr(176) & "F"
                        sScale = "$$PAYLOAD:*1.8+32"
                    Else
                        sSuffix = " " & Chr(176) & "C"
                    End If
                ElseIf InStr(sKey, "humidity") > 0 Then
                    sImg = "blue.png"
                    sSuffix = " %"
                ElseIf InStr(sKey, "soilmoisture") > 0 Then
                    sImg = "green.png"
                    sSuffix = " %"
                    sScale = "LIMIT($$PAYLOAD:*100/100,0,100)"
                ElseIf InStr(sKey, "rain") > 0 Then
                    sImg = "water.gif"
                    If gGlobalTempScaleF Then
                        sSuffix = " in"
                        iDec = 3
                    Else
                        sSuffix = " mm"
                        iDec = 2
                        sScale = "$$PAYLOAD:*25.4"
                    End If
                Else
                    sImg = "magenta.png"
                End If
        End Select

        ' The receive entry must already exist for this topic and key. Otherwise nothing is
        ' created or changed.
        If sImg <> "" Then
            Dim myReport As New MqttReport
            Dim ParentRef As Integer
            Dim key As String = gGW1000Topic(iUnit) & ":" & sKey
            If MQTTReceiveDictionary.TryGetValue(key, myReport) Then
                ' The parent device is looked up by topic and created once. Both parent and child
                ' are tagged so they can be found as belonging to this unit.
                If Not ParentDictionary.TryGetValue(gGW1000Topic(iUnit), ParentRef) Then
                    ParentRef = hsCommon.NewParent(gGW1000Topic(iUnit))
                    hs.UpdatePropertyByRef(ParentRef, EProperty.UserNote, "GW1000")
                    hs.UpdatePropertyByRef(ParentRef, EProperty.PlugExtraData, "GW1000")
                End If

                With myReport
                    .Ref = hsCommon.AddAssociatedDevice(myReport, key)
                    .StatusType = ioStatusType
                    ' A feature being set up again is taken off the event blacklist, so its value
                    ' changes can fire events.
                    If EventBlacklist.Contains(.Ref) Then EventBlacklist.Remove(.Ref)
                    AddToMQTTRefDictionary(.Ref, myReport.Source)

                    .Accept = True
                    .Misc = DEFAULTMISC Or EnumMisc.ShowValues
                    ' The transform is saved under the same topic:key, so the scaling persists for
                    ' later payloads.
                    If sScale <> "" Then
                        Dim xScale As New Transform With {
                            .RateDevice = -1,
                            .AccumDevice = -1,
                            .Expression = sScale,
                            .RateSensitivity = 1
                        }
                        .Transform = xScale
                        Database.SaveTransform(key, xScale)
                    End If

                    ' Text keys store the raw payload as the status. Numeric keys clear the status
                    ' string so the numeric value is what gets displayed.
                    If ioStatusType = StatusTypes.Text Then
                        .StorePayload = enumStorePayload.StorePayload
                    Else
                        .StorePayload = enumStorePayload.NoStore
                        hs.UpdateFeatureValueStringByRef(myReport.Ref, "")

                    End If
                End With

                Database.SaveReceive(myReport)
                Dim lMisc As UInteger = CUInt(myReport.Misc)
                hs.UpdatePropertyByRef(myReport.Ref, EProperty.Misc, lMisc)
                ' Cleared first so setting up a device again does not pile graphics on top of
                ' earlier ones.
                hs.ClearStatusGraphicsByRef(myReport.Ref)

                If sImg = "Thermometer-00.png" Then
                    Call ThermometerIcons(myReport.Ref)
                ElseIf sImg = "battery_75.png" Then
                    Call BatteryIcons(myReport.Ref)
                Else
                    Dim sPath As String = "/images/HomeSeer/status/"
                    hs.AddStatusGraphicToFeature(myReport.Ref, New StatusGraphic(sPath & sImg, Integer.MinValue, Integer.MaxValue))
                End If

                ' The graphics just added are read back and re-added with the decimal places and a
                ' suffix token. The token is filled from the additional status data set below.
                Dim myPairs As List(Of StatusGraphic) = CType(hs.GetPropertyByRef(myReport.Ref, EProperty.StatusGraphics), List(Of StatusGraphic))

                For Each graphicPair As StatusGraphic In myPairs
                    With graphicPair
                        .TargetRange.DecimalPlaces = iDec
                        .TargetRange.Suffix = HsFeature.GetAdditionalDataToken(0)
                        .HasAdditionalData = True
                    End With

                    hs.AddStatusGraphicToFeature(myReport.Ref, graphicPair)
                Next

                hs.UpdatePropertyByRef(myReport.Ref, EProperty.AdditionalStatusData, New List(Of String) From {sSuffix})
                hs.UpdatePropertyByRef(myReport.Ref, EProperty.UserNote, "GW1000")
                hs.UpdatePropertyByRef(myReport.Ref, EProperty.PlugExtraData, "GW1000")
                hs.UpdatePropertyByRef(myReport.Ref, EProperty.Relationship, sKey)

            End If

        End If
    End Sub

    ''' <summary>
    ''' Converts to Celsius and builds the log10 saturation pressure from a polynomial in the
    ''' temperature ratio. It scales that by humidity, inverts the Magnus form, and converts back to
    ''' Fahrenheit. At 100% humidity the result comes out close to the input temperature.
    ''' </summary>
    Public Function Dewpoint(farenheit As Double, Humidity As Double) As Double

        Dim TempCel, tempK, slp, dp, exp As Double

        TempCel = (farenheit - 32.0) / 1.8     'Convert Farenheit to celcius

        tempK = 373.15 / (273.15 + TempCel)
        Dim xslp = -7.90298 * (tempK - 1)
        xslp += 5.02808 * Math.Log10(tempK)
        xslp += -0.00000013816 * (10 ^ (11.344 * (1 - (1 / tempK))) - 1)
        xslp += 0.0081328 * (10 ^ (-3.49149 * (tempK - 1)) - 1)
        xslp += Math.Log10(1013.246)
        slp = xslp

        exp = (10 ^ (slp - 3)) * Humidity
        ' A humidity of 0 makes this logarithm negative infinity, and the returned dewpoint is
        ' then NaN.
        dp = Math.Log(exp / 0.61078)

        Dewpoint = (241.88 * dp) / (17.558 - dp) * 1.8 + 32.0     '(Degrees Fahrenheit) August-Roche-Magnus
    End Function
    ''' <summary>
    ''' Uses wind chill when it is cold and windy, the heat index at 80°F and above, and the plain
    ''' temperature otherwise. For example, 65°F with any wind returns 65.
    ''' </summary>
    Public Function FeelsLike(ByVal Temp_F As Double, ByVal rh As Double, ByVal Wind_MPH As Double) As Double
        Dim Wind_Chill As Double

        If Temp_F <= 50 And Wind_MPH >= 3 Then
            Wind_Chill = WindChill(Temp_F, Wind_MPH)
            FeelsLike = Wind_Chill
        ElseIf Temp_F >= 80 Then
            FeelsLike = HeatIndex(Temp_F, rh)
        Else
            FeelsLike = Temp_F
        End If
        FeelsLike = Math.Round(FeelsLike, 2)
    End Function

    ''' <summary>
    ''' Starts with a simple estimate. Only when that reaches 80 is the full regression used, with
    ''' its low-humidity and high-humidity corrections. For example, 70°F at 40% gives 68.58, which
    ''' is returned as is.
    ''' </summary>
    Public Function HeatIndex(Temp_F As Double, rh As Double) As Double
        Dim HI = 0.5 * (Temp_F + 61.0 + ((Temp_F - 68.0) * 1.2) + (rh * 0.094))

        ' For example, 90°F at 50% gives a simple estimate of 91.05. The regression then gives
        ' about 94.6, and neither correction applies.
        If HI >= 80 Then
            HI = -42.379 + 2.04901523 * Temp_F + 10.14333127 * rh - 0.22475541 * _
                Temp_F * rh - 0.00683783 * Temp_F * Temp_F - 0.05481717 * rh * rh + _
                0.00122874 * Temp_F * Temp_F * rh + 0.00085282 * Temp_F * rh * rh - _
                0.00000199 * Temp_F * Temp_F * rh * rh

            ' Low humidity in the 80–112°F band lowers the index. The square-root term is largest
            ' at 95°F and falls to zero at 78°F and 112°F.
            If rh < 13 And Temp_F >= 80 And Temp_F <= 112 Then
                HI -= ((13 - rh) / 4) * Math.Sqrt((17 - Math.Abs(Temp_F - 95)) / 17)
            End If
            If rh > 85 And Temp_F >= 80 And Temp_F <= 87 Then
                HI += ((rh - 85) / 10) * ((87 - Temp_F) / 5)
            End If
        End If
        Return HI
    End Function
    ''' <summary>
    ''' For example, 30°F at 10 mph: 10^0.16 is about 1.445, giving roughly 21.2°F.
    ''' </summary>
    Private Function WindChill(Temp_F As Double, W As Double) As Double
        Return 35.74 + 0.6215 * Temp_F - 35.75 * (W ^ 0.16) + 0.4275 * Temp_F * (W ^ 0.16)
    End Function

End Class
