' Stand-in for the Windows Runtime Bluetooth LE API, which cannot run under Mono: a watcher that hears only the advertisements a host hands it. Only the types and members VALNEVIA calls.
Option Strict On
Option Explicit On

Namespace Windows.Foundation

    Public Delegate Sub TypedEventHandler(Of TSender, TResult)(sender As TSender, args As TResult)

End Namespace

Namespace Windows.Devices.Bluetooth

    ''' <summary>
    ''' Unset thresholds let every advertisement through.
    ''' </summary>
    Public Class BluetoothSignalStrengthFilter
        Public Property InRangeThresholdInDBm As Short?
        Public Property OutOfRangeThresholdInDBm As Short?
        Public Property OutOfRangeTimeout As TimeSpan?
    End Class

End Namespace

Namespace Windows.Devices.Bluetooth.Advertisement

    Public Class BluetoothLEManufacturerData
        Public Property CompanyId As UShort
        Public Property Data As Windows.Storage.Streams.IBuffer = New Windows.Storage.Streams.Buffer(0)

        Public Sub New()
        End Sub

        Public Sub New(companyId As UShort, data As Windows.Storage.Streams.IBuffer)
            Me.CompanyId = companyId
            Me.Data = data
        End Sub
    End Class

    Public Class BluetoothLEAdvertisement
        Public ReadOnly Property ManufacturerData As IList(Of BluetoothLEManufacturerData) = New List(Of BluetoothLEManufacturerData)
    End Class

    Public Class BluetoothLEAdvertisementReceivedEventArgs
        Public ReadOnly Property BluetoothAddress As ULong
        Public ReadOnly Property RawSignalStrengthInDBm As Short
        Public ReadOnly Property Advertisement As BluetoothLEAdvertisement

        Public Sub New(bluetoothAddress As ULong, rawSignalStrengthInDBm As Short, advertisement As BluetoothLEAdvertisement)
            Me.BluetoothAddress = bluetoothAddress
            Me.RawSignalStrengthInDBm = rawSignalStrengthInDBm
            Me.Advertisement = If(advertisement, New BluetoothLEAdvertisement)
        End Sub
    End Class

    Public Class BluetoothLEAdvertisementWatcherStoppedEventArgs
    End Class

    ''' <summary>
    ''' No radio is reached. A started watcher raises Received for each advertisement a host hands
    ''' to Advertise that passes its in-range threshold; Stop raises Stopped.
    ''' </summary>
    Public Class BluetoothLEAdvertisementWatcher
        Private Shared ReadOnly oStarted As New List(Of BluetoothLEAdvertisementWatcher)

        Public Property SignalStrengthFilter As New Windows.Devices.Bluetooth.BluetoothSignalStrengthFilter

        Public Event Received As Windows.Foundation.TypedEventHandler(Of BluetoothLEAdvertisementWatcher, BluetoothLEAdvertisementReceivedEventArgs)
        Public Event Stopped As Windows.Foundation.TypedEventHandler(Of BluetoothLEAdvertisementWatcher, BluetoothLEAdvertisementWatcherStoppedEventArgs)

        ''' <summary>
        ''' Start only joins a shared list that Advertise walks; unlike the Windows watcher, it
        ''' starts no radio scan.
        ''' </summary>
        Public Sub Start()
            SyncLock oStarted
                If Not oStarted.Contains(Me) Then oStarted.Add(Me)
            End SyncLock
        End Sub

        Public Sub [Stop]()
            SyncLock oStarted
                oStarted.Remove(Me)
            End SyncLock
            RaiseEvent Stopped(Me, New BluetoothLEAdvertisementWatcherStoppedEventArgs)
        End Sub

        ''' <summary>
        ''' Hands one advertisement to every started watcher, as the radio would.
        ''' </summary>
        Public Shared Sub Advertise(args As BluetoothLEAdvertisementReceivedEventArgs)
            Dim oWatchers As BluetoothLEAdvertisementWatcher()
            SyncLock oStarted
                oWatchers = oStarted.ToArray
            End SyncLock
            For Each oWatcher As BluetoothLEAdvertisementWatcher In oWatchers
                oWatcher.Hear(args)
            Next
        End Sub

        Private Sub Hear(args As BluetoothLEAdvertisementReceivedEventArgs)
            ' Only the in-range threshold is applied. OutOfRangeThresholdInDBm and
            ' OutOfRangeTimeout are ignored here, while the Windows watcher uses them to judge
            ' when a device leaves range.
            Dim iThreshold As Short? = SignalStrengthFilter.InRangeThresholdInDBm
            If Not iThreshold.HasValue OrElse args.RawSignalStrengthInDBm >= iThreshold.Value Then
                RaiseEvent Received(Me, args)
            End If
        End Sub
    End Class

End Namespace

Namespace Windows.Devices.Enumeration

    Public Class DeviceInformation
        Public Property Id As String = ""
        Public Property Name As String = ""
    End Class

    Public Class DeviceInformationUpdate
        Public Property Id As String = ""
    End Class

    ''' <summary>
    ''' This stub's class is empty; the Windows DeviceWatcher has Start, Stop and device events.
    ''' </summary>
    Public Class DeviceWatcher
    End Class

End Namespace
