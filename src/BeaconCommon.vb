' Keeps per-beacon signal values for devices reported over BLE and marks a beacon absent when it
' goes silent. The constructor loads existing beacon records into BeaconList and then starts a
' repeating timer through BeaconTimeout. AdvertisementReceived smooths each new RSSI into the
' record's Payload, creates records for unknown beacons in modes 2 and 4, and clears any restart
' flag for that beacon. Each timer tick copies BeaconList, writes changed values to the device,
' and handles a silent beacon by first restarting the Windows watcher once and then setting the
' value to -1.
Imports System
Imports System.Diagnostics

Public Class BeaconCommon
    Private WithEvents BeaconTimer As New Timers.Timer
    ''' <summary>
    ''' Maps a beacon key to whether it still has its one watcher restart left: a missing key or
    ''' True allows a restart, and False means the next stale check marks the beacon -1.
    ''' </summary>
    Private bleRestartDictionary As New Dictionary(Of String, Boolean)    'Somewhat arbitrary failure method - esp with multiple sensors
    Public Sub New()

        'add Existing Beacons to list
        Dim bHold = True
        ' The scan is repeated whenever it fails with the HResult tested below, because other
        ' threads can change MQTTReceiveDictionary while it is being enumerated.
        While (bHold)
            gReceiveProtected.Push(-71)
            ' The dictionary lock stays reset for the whole scan and is set again after every
            ' attempt, including attempts that failed.
            MQTTReceiveDictionaryLock.Reset()
            Try
                For Each sKey In MQTTReceiveDictionary.Keys
                    ' Only 24-character keys beginning with "Beacon" that have a device reference
                    ' and are owned by this plugin (PluginDevice = 1) are loaded.
                    If sKey.Length = 24 Then
                        If sKey.Substring(0, 6) = "Beacon" Then
                            Dim RxRec As New MqttReport
                            If MQTTReceiveDictionary.TryGetValue(sKey, RxRec) Then
                                If RxRec.Ref <> -1 Then
                                    If RxRec.PluginDevice = 1 Then  'Only add to my list those created and owned by  me
                                        hsWritelog("branelorMQTT Debug", "Beacon Added " & sKey)
                                        If Not BeaconList.Contains(sKey) Then
                                            BeaconList.Add(sKey)

                                        End If
                                        ' Beacons whose device value is not negative get a fresh
                                        ' LastDate, so the first timer ticks do not treat them as
                                        ' already stale.
                                        If hs.GetPropertyByRef(RxRec.Ref, HomeSeer.PluginSdk.Devices.EProperty.Value) >= 0 Then
                                            MQTTReceiveDictionary(sKey).LastDate = Now
                                        End If
                                    End If

                                End If
                            End If
                        End If
                    End If
                Next
                bHold = False
            Catch ex As Exception
                ' Any other exception is logged and ends the loop, leaving BeaconList with
                ' whatever was added before the failure.
                If ex.HResult <> -2146233079 Then
                    Call hsWritelogEx("branelorMQTT Debug", "BeaconCommon", ex)
                    bHold = False
                End If
            End Try
            gReceiveProtected2 = -71
            If gReceiveProtected.Count > 0 Then gReceiveProtected.Pop()

            MQTTReceiveDictionaryLock.Set()

        End While
        ' The timer starts only after the scan, so the first tick always sees the loaded
        ' BeaconList.
        BeaconTimeout = gBeaconTimeout

    End Sub

    Public WriteOnly Property BeaconTimeout As Integer
        Set(ByVal value As Integer)
            Dim iTimout As Double
            ' Values from 1 to 5 are used as seconds, so 3 gives 3000 ms. Anything else, including
            ' 0, negative values and 6 or more, gives 6000 ms.
            If value < 6 And value > 0 Then
                iTimout = value * 1000
            Else
                iTimout = 6.0 * 1000
            End If
            With BeaconTimer
                ' The timer is stopped before the interval changes and started again afterwards;
                ' with AutoReset it then fires repeatedly.
                .Stop()
                .Interval = iTimout
                .AutoReset = True

                .Start()
            End With

        End Set
    End Property
    Private Sub BeaconTimer_Elapsed(Sender As Object, e As Timers.ElapsedEventArgs) Handles BeaconTimer.Elapsed
        Dim iDevice As Int32
        Dim dSignal As Double
        Dim dbSignal As Double
        Dim bRestart As Boolean

        ' Both exits stop the timer for good until BeaconTimeout is set again, since nothing else
        ' restarts it.
        If gShutdown Then
            BeaconTimer.Stop()
            Exit Sub
        End If

        If gBeaconEnable = 0 Then
            BeaconTimer.Stop()
            Exit Sub

        End If

        Try


            ' CopyTo throws ArgumentException if BeaconList grows between sizing the array and
            ' copying it, so the copy is retried until sizes match; the loop then works on this
            ' snapshot.
            Dim blist() As String = Nothing
            Do
                Try
                    ReDim blist(BeaconList.Count - 1)
                    BeaconList.CopyTo(blist, 0)
                    Exit Do
                Catch ex As ArgumentException
                End Try
            Loop

            For Each sId As String In blist
                Dim BRec As New MqttReport
                If MQTTReceiveDictionary.TryGetValue(sId, BRec) Then
                    iDevice = BRec.Ref

                    If hs.DoesRefExist(iDevice) Then
                        dbSignal = hs.GetPropertyByRef(iDevice, HomeSeer.PluginSdk.Devices.EProperty.Value)

                        ' With BeaconRSSI at 0 the smoothed Payload is used, but changes under 5
                        ' are ignored. For example, with the device at 65, a payload of 68 keeps
                        ' 65 and a payload of 72 writes 72.
                        If BRec.BeaconRSSI = 0 Then  'do not update signal strength
                            If Not Double.TryParse(BRec.Payload, dSignal) Then
                                dSignal = 0
                            End If
                            If Math.Abs(dSignal - dbSignal) < 5 Then
                                dSignal = dbSignal   'Do not update unless difference is 0r > 5
                            End If

                        Else
                            dSignal = 0
                        End If
                        ' A beacon counts as stale once half of its BeaconTimeout in seconds has
                        ' passed since LastDate, so a timeout of 60 gives 30 s.
                        If DateAndTime.DateDiff(DateInterval.Second, BRec.LastDate, DateAndTime.Now, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1) >= BRec.BeaconTimeout / 2 Then
                            If Not (dbSignal = -1) Then
                                SyncLock bleRestartDictionary
                                    ' The first stale check adds True, so every beacon gets one
                                    ' restart attempt before it is marked -1.
                                    If Not bleRestartDictionary.TryGetValue(sId, bRestart) Then
                                        bRestart = True
                                        bleRestartDictionary.Add(sId, bRestart)
                                    End If
                                End SyncLock
                                ' The restart path resets LastDate and stores False. If the beacon
                                ' is still silent on the next stale check, its value is set to -1.
                                If bRestart Then
                                    BRec.LastDate = Now
                                    SyncLock bleRestartDictionary
                                        bleRestartDictionary.Remove(sId)
                                        bleRestartDictionary.Add(sId, False)
                                    End SyncLock
                                    If Not gLinux Then
                                        If Not oBLEWatcher Is Nothing Then

                                            ' In modes 1 and 2 the old watcher is stopped, and its
                                            ' Shutdown flag blocks its self-restart. In higher
                                            ' modes the old watcher is not stopped before a new
                                            ' one is created.
                                            If gBeaconEnable <= 2 Then
                                                oBLEWatcher.StopBleDeviceWatcher()
                                                oBLEWatcher.Shutdown = True
                                            End If

                                            oBLEWatcher = New BLEWindows With {.BeaconEnable = gBeaconEnable}

                                        End If
                                    End If
                                Else
                                    ' A beacon whose single restart is used up and that is still
                                    ' silent gets -1 as its device value.
                                    dSignal = -1   'Changes to Vlaue to show not community

                                End If
                            Else
                                dSignal = -1
                            End If
                        End If

                        ' The device is written only when the value changed, which also covers the
                        ' -1 marking and the 5-point threshold above.
                        If Not dbSignal = dSignal Then

                            hs.UpdateFeatureValueByRef(iDevice, dSignal)

                        End If

                    End If
                End If

            Next
        Finally

        End Try

    End Sub

    Public Sub AdvertisementReceived(sTopic As String, rssi As Int32)


        If sTopic Is Nothing Then
            Exit Sub
        End If
        ' Accepts only 24-character topics, the length of "Beacon/" plus a dotted six-byte
        ' address.
        If sTopic.Length <> 24 Then   'Beacon\xxxxxxxxxx
            Exit Sub
        End If
        ' Readings at -127 dBm or below are ignored completely and do not reset LastDate or the
        ' restart flag.
        If rssi > -127 Then

            Dim ORpt As New MqttReport
            Dim dOSignal As Double
            Dim dSignal As Double

            If MQTTReceiveDictionary.TryGetValue(sTopic, ORpt) Then

                If Not Double.TryParse(ORpt.Payload, dOSignal) Then
                    dOSignal = 0
                End If
                ' Payload holds a positive moving average weighted 90% old and 10% new. For
                ' example, an old value of 70 and an RSSI of -80 give 63 + 8 = 71.
                dSignal = Math.Round(dOSignal * 0.90 + rssi * -0.1, 0)
                ORpt.Payload = dSignal.ToString
                ORpt.LastDate = Now
                ORpt.IsDirty = True
                Try
                    If Not BeaconList.Contains(sTopic) Then
                        BeaconList.Add(sTopic)
                    End If
                Catch
                End Try

            Else
                ' Unknown beacons are created only in modes 2 and 4, starting from the negated
                ' RSSI (-80 gives "80"). They are marked PluginDevice = 1 so the constructor will
                ' load them later.
                If gBeaconEnable = 2 Or gBeaconEnable = 4 Then
                    ORpt = New MqttReport
                    With ORpt
                        .Init()
                        .Source = sTopic
                        .Payload = (-rssi).ToString
                        .PluginDevice = 1
                        .IsDirty = True
                    End With
                    Try
                        MQTTReceiveDictionaryAdd(sTopic, ORpt)
                        If Not BeaconList.Contains(sTopic) Then
                            BeaconList.Add(sTopic)
                        End If
                    Catch

                    End Try
                End If
            End If

            ' Hearing a beacon removes its restart entry, so after it goes silent again it gets
            ' another restart attempt.
            SyncLock bleRestartDictionary
                If bleRestartDictionary.ContainsKey(sTopic) Then bleRestartDictionary.Remove(sTopic)
            End SyncLock

        End If

    End Sub

End Class
