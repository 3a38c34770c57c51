' Turns Windows Bluetooth LE advertisements into beacon reports keyed by device address.
' BLEWindows builds a BLEBeacon and passes itself as the callback, and the BLEBeacon constructor
' starts scanning at once. Each advertisement runs on a worker task that calls back into
' BLEWindows.AdvertisementReceived with a topic of "Beacon/" plus the dotted address and the raw
' RSSI. A topic whose record in MQTTReceiveDictionary has a non-empty Topic is published straight
' to that record's MQTT broker. Other topics go on to oBLECommon. When the watcher stops, it
' restarts itself only if BeaconEnable is above zero and Shutdown has not been set.
Imports System
Imports System.Diagnostics
Imports Windows
Imports Windows.Devices.Enumeration
Imports Windows.Devices.Bluetooth
Imports Windows.Devices.Bluetooth.Advertisement
Imports Windows.Security.Cryptography
Imports Windows.Storage.Streams

Class BLEWindows

    Dim oWorker As BLEBeacon

    ''' <summary>
    ''' Scanning begins inside this constructor, so properties set afterwards, for example through
    ''' an object initializer, only take effect after the watcher is already running.
    ''' </summary>
    Sub New()
        Console.WriteLine("Starting Windows BLEScan")
        oWorker = New BLEBeacon(Me)

    End Sub
    ''' <summary>
    ''' The RSSI arrives as a negative dBm value, for example -72, and is published unchanged as the
    ''' text "-72".
    ''' </summary>
    Public Sub AdvertisementReceived(sTopic As String, rssi As Int32)
        Dim oMQR As New MqttReport

        If MQTTReceiveDictionary.TryGetValue(sTopic, oMQR) Then
            'Overrides
            Call hsWritelog("branelorMQTT Debug", "BLE Rcvd: " & sTopic & " " & rssi.ToString())
            ' A matching record with a non-empty Topic is published to the client indexed by its
            ' Broker, using that record's QOS and Retain settings, and the method returns early,
            ' so BeaconCommon never sees that beacon.
            If oMQR.Topic <> "" Then
                oMQTTClient(oMQR.Broker).Publish(sTopic, rssi.ToString(), oMQR.QOS, oMQR.Retain)
                Exit Sub   ' don't pass this to ble
            End If

        End If

        ' If there is no MQTT override, the report is forwarded to the shared beacon logic, but
        ' only once oBLECommon exists; until then, advertisements without an override are dropped.
        If Not oBLECommon Is Nothing Then
            oBLECommon.AdvertisementReceived(sTopic, rssi)
        End If

    End Sub

    Public Sub StopBleDeviceWatcher()
        oWorker.StopBleDeviceWatcher()
    End Sub

    Public WriteOnly Property BeaconEnable As Integer
        Set(ByVal value As Integer)
            oWorker.BeaconEnable = value
        End Set
    End Property
    Public WriteOnly Property Shutdown As Boolean
        Set(ByVal value As Boolean)
            oWorker.Shutdown = value
        End Set
    End Property

End Class

    ''' <summary>
    ''' Wraps a single BluetoothLEAdvertisementWatcher and reports every received advertisement
    ''' through the late-bound oCallback.
    ''' </summary>
    Public Class BLEBeacon
        Dim watcher As BluetoothLEAdvertisementWatcher
        Private WithEvents BeaconTimer As New Timers.Timer
        Private BeaconList As List(Of String)
        ''' <summary>
        ''' Held as Object, so AdvertisementReceived is resolved at run time, and the object passed
        ''' in must expose a method that accepts a String and an Int32.
        ''' </summary>
        Private oCallback As Object
        Private gShutdown As Boolean = False
        ''' <summary>
        ''' Starts at 0, and while it stays at 0 the Stopped handler never restarts the watcher.
        ''' </summary>
        Private bBeaconEnable As Integer = 0

        Public Sub New(callback As Object)
            oCallback = callback
            StartBleDeviceWatcher()
        End Sub

        Public WriteOnly Property Shutdown As Boolean
            Set(ByVal value As Boolean)
                gShutdown = value
            End Set
        End Property
        Public WriteOnly Property BeaconEnable As Integer
            Set(ByVal value As Integer)
                bBeaconEnable = value
            End Set
        End Property


        Private Function GetManufacturerData(Advertisment As BluetoothLEAdvertisement) As String
            Dim ManufacturerData As BluetoothLEManufacturerData
            Dim bData As String

            ManufacturerData = New BluetoothLEManufacturerData()
            bData = RetrieveStringFromUtf8IBuffer(ManufacturerData.Data)
            Return bData

        End Function

        ''' <summary>
        ''' Reads every byte of the buffer as UTF-8 text; the Using block disposes the reader after
        ''' the read.
        ''' </summary>
        Private Function RetrieveStringFromUtf8IBuffer(theBuffer As IBuffer) As String
            Using oReader As DataReader = DataReader.FromBuffer(theBuffer)
                oReader.UnicodeEncoding = UnicodeEncoding.Utf8  'convert character values from UTF8 into string which is default in C#
                Return oReader.ReadString(theBuffer.Length)
            End Using
        End Function

        ''' <summary>
        ''' Converts each pair of hex digits into one character, so "4142" gives "AB"; the input is
        ''' read two characters at a time from the start.
        ''' </summary>
        Shared Public Function hexToASCII(ByVal hex As String) As String
            Dim sb As String = ""
            Dim i = 0
            While i <= hex.Length() - 1
                Dim hs = hex.Substring(i, 2)
                Dim decval As Char = ChrW(Convert.ToInt32(hs, 16))   'Hex To Dec
                sb = sb & decval
                i += 2
            End While
            Return sb
        End Function
        Private Sub ReadBLE(eventArgs As BluetoothLEAdvertisementReceivedEventArgs)
            Dim scb As Text.StringBuilder
            scb = New Text.StringBuilder
            scb.Append("Advertisement Received " & eventArgs.BluetoothAddress.ToString("X2"))
            scb.Append(" ,Rssi " & eventArgs.RawSignalStrengthInDBm.ToString)
            For Each mfg In eventArgs.Advertisement.ManufacturerData
                Dim iCompany As UShort = mfg.CompanyId
                Dim mx As String
                mx = CryptographicBuffer.EncodeToHexString(mfg.Data)
                scb.Append(" ,Manf " & mx & " " & hexToASCII(mx))
                Console.WriteLine(scb.ToString)
            Next

        End Sub

        Private Function ByteArrayToString(ba As Byte()) As String
            Dim hex As New Text.StringBuilder(ba.Length * 2)
            For Each b As Byte In ba
                Call hex.AppendFormat("{0:x2}", b)
            Next
            Return hex.ToString
        End Function

        ''' <summary>
        ''' Formats a 48-bit address as six dotted pairs: &amp;HAABBCCDDEEFF gives
        ''' "AA.BB.CC.DD.EE.FF". Hex() drops leading zeros, so a shorter result is padded with
        ''' zeros back to 12 digits. Any length other than 12 returns "".
        ''' </summary>
        Public Function ToHexAddress(ByVal uL As UInt64) As String
            Dim s As String
            s = Hex(uL).PadLeft(12, "0"c)
            If s.Length = 11 Then s = "0" & s   'Sometimes leading zero dropped
            If s.Length = 12 Then Return s.Substring(0, 2) & "." & s.Substring(2, 2) & "." & s.Substring(4, 2) & "." & s.Substring(6, 2) & "." & s.Substring(8, 2) & "." & s.Substring(10, 2)
            Return ""
        End Function


        ''' <summary>
        ''' Unhooking the Received and Stopped handlers means this watcher no longer reports to the
        ''' callback and no longer restarts itself through OnAdvertisementWatcherStopped.
        ''' </summary>
        Sub StopBleDeviceWatcher()
            Console.WriteLine("Bluetoth Watcher Stop")
            watcher.Stop()
            RemoveHandler watcher.Received, AddressOf OnAdvertisementReceived
            RemoveHandler watcher.Stopped, AddressOf OnAdvertisementWatcherStopped


        End Sub


        Private Sub DeviceAdded(sender As DeviceWatcher, deviceInfo As DeviceInformation)
            Console.WriteLine("Added " & deviceInfo.Id & " " & deviceInfo.Name)

        End Sub

        Private Sub DeviceStopped(sender As DeviceWatcher, obj As Object)
            Console.WriteLine("Stopped")
        End Sub

        Private Sub DeviceRemoved(sender As DeviceWatcher, deviceInfoUpdate As DeviceInformationUpdate)
            Console.WriteLine("Removed")
        End Sub

        Private Sub DeviceEnumerationCompleted(sender As DeviceWatcher, obj As Object)
            Console.WriteLine("Completed")
        End Sub

        Private Sub DeviceUpdated(sender As DeviceWatcher, deviceInfoUpdate As DeviceInformationUpdate)
            Console.WriteLine("Updated " & deviceInfoUpdate.Id)
        End Sub

        Private Sub StartBleDeviceWatcher()

            ' Create and start the Bluetooth LE watcher
            watcher = New BluetoothLEAdvertisementWatcher()
            ' Devices are treated as in range at -100 dBm or stronger, and as out of range once
            ' they stay below -120 dBm for 2 seconds.
            watcher.SignalStrengthFilter.InRangeThresholdInDBm = -100
            watcher.SignalStrengthFilter.OutOfRangeThresholdInDBm = -120
            watcher.SignalStrengthFilter.OutOfRangeTimeout = TimeSpan.FromMilliseconds(2000)
            AddHandler watcher.Received, AddressOf OnAdvertisementReceived
            AddHandler watcher.Stopped, AddressOf OnAdvertisementWatcherStopped
            watcher.Start()
            Console.WriteLine(" BLE Device Watcher Started")


        End Sub

        ''' <summary>
        ''' The callback runs on a thread-pool task instead of the watcher's event thread, so
        ''' several reports can reach the callback at the same time.
        ''' </summary>
        Private Async Sub OnAdvertisementReceived(watcher As BluetoothLEAdvertisementWatcher, eventArgs As BluetoothLEAdvertisementReceivedEventArgs)

            Await Task.Run(Sub()
                               Dim bSignal As Int16
                               bSignal = eventArgs.RawSignalStrengthInDBm
                               ' The topic is "Beacon/" plus 17 characters such as
                               ' "00.1A.7D.DA.71.13", 24 characters in total, which is the length
                               ' BeaconCommon accepts.
                               oCallback.AdvertisementReceived("Beacon/" & ToHexAddress(eventArgs.BluetoothAddress), bSignal)
                           End Sub)

        End Sub

        ''' <summary>
        ''' The watcher can stop on its own, for example when the radio goes off. This handler
        ''' restarts it only while beaconing is enabled and no shutdown has been requested.
        ''' </summary>
        Private Async Sub OnAdvertisementWatcherStopped(watcher As BluetoothLEAdvertisementWatcher,
                                                        eventArgs As BluetoothLEAdvertisementWatcherStoppedEventArgs)

            Await Task.Run(Sub()
                               If bBeaconEnable > 0 Then
                                   If Not gShutdown Then
                                       watcher.Start()
                                   End If
                               End If
                           End Sub)

        End Sub

    End Class
