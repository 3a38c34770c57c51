' Stand-in for Broadlink.NET, which no registry serves: a plain Broadlink hub that lets VALNEVIA run without one. Only the types and members VALNEVIA calls.
Option Strict On
Option Explicit On
Imports System.Net
Imports System.Runtime.CompilerServices
Imports System.Threading.Tasks

Namespace Broadlink.NET

    ''' <summary>
    ''' One hub on the network. The stand-in talks to nothing: authorization is answered at once,
    ''' and the identity it reports is what was set on it.
    ''' </summary>
    Public Class BroadlinkDevice
        Public Property EndPoint As IPEndPoint
        Public Property MacAddress As Byte() = New Byte(5) {}
        Public Property DeviceId As Byte() = New Byte(3) {}
        Public Property EncryptionKey As Byte() = New Byte(15) {}
        Public Property DeviceType As Short
        ''' <summary>
        ''' The model name that ToString reports. Empty until a host names the device.
        ''' </summary>
        Public Property Name As String = ""

        ''' <summary>
        ''' The network credentials of the last SetupAsync call, as a host or test reads them back.
        ''' </summary>
        Public Shared Property LastSetup As Tuple(Of String, String, Integer)

        Public Event OnDeviceReady(sender As Object, e As EventArgs)

        ''' <summary>
        ''' "AA:BB:CC:DD:EE:FF" from MacAddress.
        ''' </summary>
        Public ReadOnly Property MacAddressStr As String
            Get
                If MacAddress Is Nothing Then Return ""
                Return String.Join(":", Array.ConvertAll(MacAddress, Function(b) b.ToString("X2")))
            End Get
        End Property

        ''' <summary>
        ''' A real hub answers with its id and session key. Here the device keeps what it holds and
        ''' raises OnDeviceReady.
        ''' </summary>
        Public Function AuthorizeAsync() As Task
            RaiseEvent OnDeviceReady(Me, EventArgs.Empty)
            Return Task.FromResult(0)
        End Function

        ''' <summary>
        ''' A real hub in AP mode would be sent the WiFi credentials. Nothing can be reached here,
        ''' so they are only kept in LastSetup.
        ''' </summary>
        Public Shared Function SetupAsync(ssid As String, password As String, securityMode As Integer) As Task
            LastSetup = Tuple.Create(ssid, password, securityMode)
            Return Task.FromResult(0)
        End Function

        Public Overrides Function ToString() As String
            If Name <> "" Then Return Name
            Return "Broadlink 0x" & CUShort(DeviceType And &HFFFF).ToString("X4")
        End Function
    End Class

    ''' <summary>
    ''' An RM remote. Learning hands back the code a host gives it through ReceiveCode,
    ''' SendRemoteCommandAsync records what was sent, and the temperature and humidity are the
    ''' values the device holds.
    ''' </summary>
    Public Class RMDevice
        Inherits BroadlinkDevice

        Public Enum LearningMode
            None
            IR
            RFFrequency
            RFCode
        End Enum

        Private ReadOnly oSent As New List(Of Byte())

        Public Event OnTemperature(sender As Object, temperature As Single)
        Public Event OnHumidity(sender As Object, humidity As Single)
        Public Event OnRawData(sender As Object, data As Byte())
        Public Event OnRawRFDataFirst(sender As Object, data As Byte())
        Public Event OnRawRFDataSecond(sender As Object, data As Byte())

        ''' <summary>
        ''' The RF variant the device was made with (2 or 4).
        ''' </summary>
        Public ReadOnly Property RFType As Short
        Public Property Temperature As Single
        Public Property Humidity As Single
        Public ReadOnly Property Mode As LearningMode = LearningMode.None

        Public Sub New(rfType As Short)
            Me.RFType = rfType
        End Sub

        ''' <summary>
        ''' The codes sent so far, oldest first.
        ''' </summary>
        Public ReadOnly Property SentCommands As List(Of Byte())
            Get
                SyncLock oSent
                    Return New List(Of Byte())(oSent)
                End SyncLock
            End Get
        End Property

        Public Function GetTemperatureAsync() As Task
            RaiseEvent OnTemperature(Me, Temperature)
            RaiseEvent OnHumidity(Me, Humidity)
            Return Task.FromResult(0)
        End Function

        Public Function SendRemoteCommandAsync(data As Byte()) As Task
            SyncLock oSent
                oSent.Add(data)
            End SyncLock
            Return Task.FromResult(0)
        End Function

        Public Function EnterIRLearningModeAsync() As Task
            _Mode = LearningMode.IR
            Return Task.FromResult(0)
        End Function

        Public Function EnterRFLearningModeAsync() As Task
            _Mode = LearningMode.RFFrequency
            Return Task.FromResult(0)
        End Function

        Public Function EnterRFLearningCodeModeAsync() As Task
            _Mode = LearningMode.RFCode
            Return Task.FromResult(0)
        End Function

        Public Function ExitLearningModeAsync() As Task
            _Mode = LearningMode.None
            Return Task.FromResult(0)
        End Function

        ''' <summary>
        ''' What the hub hears from a remote, as a host or test hands it in. In IR learning it
        ''' raises OnRawData; in RF frequency learning OnRawRFDataFirst; in RF code learning
        ''' OnRawRFDataSecond and then OnRawData. Learning then ends. Outside learning the code
        ''' is ignored and False is returned.
        ''' </summary>
        Public Function ReceiveCode(data As Byte()) As Boolean
            Select Case _Mode
                Case LearningMode.IR
                    _Mode = LearningMode.None
                    RaiseEvent OnRawData(Me, data)
                Case LearningMode.RFFrequency
                    _Mode = LearningMode.None
                    RaiseEvent OnRawRFDataFirst(Me, data)
                Case LearningMode.RFCode
                    _Mode = LearningMode.None
                    RaiseEvent OnRawRFDataSecond(Me, data)
                    RaiseEvent OnRawData(Me, data)
                Case Else
                    Return False
            End Select
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Discovery. No network is probed: the devices a host has added with AddDevice are the ones
    ''' found.
    ''' </summary>
    Public Class Client
        Implements IDisposable

        Private Shared ReadOnly oNetwork As New List(Of BroadlinkDevice)
        Private bDisposed As Boolean

        Public Event DeviceHandler(sender As Object, device As BroadlinkDevice)

        ''' <summary>
        ''' Puts a device on the stand-in network, so that discovery finds it.
        ''' </summary>
        Public Shared Sub AddDevice(device As BroadlinkDevice)
            SyncLock oNetwork
                oNetwork.Add(device)
            End SyncLock
        End Sub

        Public Shared Sub RemoveDevice(device As BroadlinkDevice)
            SyncLock oNetwork
                oNetwork.Remove(device)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Raises DeviceHandler once for each device on the network. The address names the local
        ''' interface a real client would probe from; it does not narrow the search.
        ''' </summary>
        Public Function DiscoverAsync(Optional localAddress As String = "") As Task
            If bDisposed Then Throw New ObjectDisposedException("Client")
            Dim oFound As BroadlinkDevice()
            SyncLock oNetwork
                oFound = oNetwork.ToArray
            End SyncLock
            For Each oDevice As BroadlinkDevice In oFound
                RaiseEvent DeviceHandler(Me, oDevice)
            Next
            Return Task.FromResult(0)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            bDisposed = True
        End Sub
    End Class

    Public Module ByteArrayExtensions
        ''' <summary>
        ''' Two uppercase hex digits per byte, no separators.
        ''' </summary>
        <Extension>
        Public Function ByteToHex(data As Byte()) As String
            If data Is Nothing Then Return ""
            Dim sb As New Text.StringBuilder(data.Length * 2)
            For Each b As Byte In data
                sb.Append(b.ToString("X2"))
            Next
            Return sb.ToString
        End Function

        ''' <summary>
        ''' The bytes of a hex string, two digits each; spaces, dashes and colons between pairs are
        ''' skipped. Throws on a character that is no hex digit or an odd count of digits.
        ''' </summary>
        <Extension>
        Public Function HexToBytes(hex As String) As Byte()
            If hex Is Nothing Then Return New Byte() {}
            Dim sDigits As String = hex.Replace(" ", "").Replace("-", "").Replace(":", "")
            If sDigits.Length Mod 2 <> 0 Then Throw New FormatException("Odd number of hex digits")
            Dim bytes(sDigits.Length \ 2 - 1) As Byte
            For i As Integer = 0 To bytes.Length - 1
                bytes(i) = Convert.ToByte(sDigits.Substring(i * 2, 2), 16)
            Next
            Return bytes
        End Function
    End Module

End Namespace
