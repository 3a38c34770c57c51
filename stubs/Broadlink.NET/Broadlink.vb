' Stand-in for Broadlink.NET, which no registry serves: a plain Broadlink hub that lets VALNEVIA run without one. Only the types and members VALNEVIA calls.
' The hubs on its network are those a host adds with Client.AddDevice and those named in Config/broadlink.txt under the
' current directory (HomeSeer's folder, where HS4 runs a plugin), one a line: address, MAC, temperature, humidity and,
' optionally, the hex code the remote's button gives while a hub learns, e.g. "127.0.0.7 34:EA:34:01:02:03 21.5 48 2600060012340000".
Option Strict On
Option Explicit On
Imports System.Net
Imports System.Runtime.CompilerServices
Imports System.Threading.Tasks

Namespace Broadlink.NET

    ''' <summary>
    ''' One hub on the network. The stand-in talks to nothing: authorization is answered at once
    ''' by a hub on the stand-in network, and the identity it reports is what was set on it.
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
        ''' A real hub answers with its id and session key. Here a hub on the network at this
        ''' address gives its id and OnDeviceReady is raised; at any other address nothing answers.
        ''' </summary>
        Public Function AuthorizeAsync() As Task
            Dim oListed As BroadlinkDevice = Client.Find(EndPoint)
            If oListed IsNot Nothing Then
                DeviceId = oListed.DeviceId
                RaiseEvent OnDeviceReady(Me, EventArgs.Empty)
            End If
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
    ''' An RM remote. Learning hands back the code its line of the file names, or the one a host
    ''' gives it through ReceiveCode, SendRemoteCommandAsync records and prints what was sent, and
    ''' the temperature and humidity are the values the hub on the network at its address holds.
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
        ''' <summary>
        ''' The code the remote's button gives while the hub learns, as its line of the file names it.
        ''' </summary>
        Friend Property RemoteCode As Byte()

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
            Dim oListed As RMDevice = TryCast(Client.Find(EndPoint), RMDevice)
            If oListed IsNot Nothing Then
                RaiseEvent OnTemperature(Me, oListed.Temperature)
                RaiseEvent OnHumidity(Me, oListed.Humidity)
            End If
            Return Task.FromResult(0)
        End Function

        Public Function SendRemoteCommandAsync(data As Byte()) As Task
            SyncLock oSent
                oSent.Add(data)
            End SyncLock
            Console.WriteLine("Broadlink " & EndPoint.ToString & " sends " & data.ByteToHex)
            Return Task.FromResult(0)
        End Function

        Public Function EnterIRLearningModeAsync() As Task
            _Mode = LearningMode.IR
            Return Hear()
        End Function

        Public Function EnterRFLearningModeAsync() As Task
            _Mode = LearningMode.RFFrequency
            Return Hear()
        End Function

        Public Function EnterRFLearningCodeModeAsync() As Task
            _Mode = LearningMode.RFCode
            Return Hear()
        End Function

        ''' <summary>
        ''' The remote's button pressed at the hub: the code that its line of the file names, if any.
        ''' </summary>
        Private Function Hear() As Task
            Dim oListed As RMDevice = TryCast(Client.Find(EndPoint), RMDevice)
            If oListed IsNot Nothing AndAlso oListed.RemoteCode IsNot Nothing Then ReceiveCode(oListed.RemoteCode)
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
    ''' Discovery. No network is probed: the devices a host has added with AddDevice and those of
    ''' Config/broadlink.txt are the ones found.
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
        ''' The devices added with AddDevice, then those of Config/broadlink.txt, read anew.
        ''' </summary>
        Private Shared Function Network() As List(Of BroadlinkDevice)
            Dim oFound As List(Of BroadlinkDevice)
            SyncLock oNetwork
                oFound = New List(Of BroadlinkDevice)(oNetwork)
            End SyncLock
            Dim sFile As String = IO.Path.Combine("Config", "broadlink.txt")
            If Not IO.File.Exists(sFile) Then Return oFound
            For Each sLine As String In IO.File.ReadAllLines(sFile)
                Dim a As String() = sLine.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                If a.Length < 4 Then Continue For
                oFound.Add(New RMDevice(2) With {.EndPoint = New IPEndPoint(IPAddress.Parse(a(0)), 80), .MacAddress = a(1).HexToBytes,
                    .DeviceId = New Byte() {1, 0, 0, 0}, .Temperature = Single.Parse(a(2), Globalization.CultureInfo.InvariantCulture),
                    .Humidity = Single.Parse(a(3), Globalization.CultureInfo.InvariantCulture), .RemoteCode = If(a.Length > 4, a(4).HexToBytes, Nothing)})
            Next
            Return oFound
        End Function

        ''' <summary>
        ''' The device on the network at the address of endPoint, or Nothing.
        ''' </summary>
        Friend Shared Function Find(endPoint As IPEndPoint) As BroadlinkDevice
            Return Network().Find(Function(d) d.EndPoint.Address.Equals(endPoint.Address))
        End Function

        ''' <summary>
        ''' Raises DeviceHandler once for each device on the network. The address names the local
        ''' interface a real client would probe from; it does not narrow the search.
        ''' </summary>
        Public Function DiscoverAsync(Optional localAddress As String = "") As Task
            If bDisposed Then Throw New ObjectDisposedException("Client")
            For Each oDevice As BroadlinkDevice In Network()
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
