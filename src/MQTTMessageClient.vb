' Provides an asynchronous TCP client that connects to one remote host, sends text or raw bytes,
' and reports received data and connection changes through events. HostInfo identifies the remote
' endpoint, and the event-argument classes carry that host, plus the decoded text and raw bytes of
' each received batch. MessageClient stores the host at construction. Connect starts an
' asynchronous connect, and its callback opens the stream and starts a read loop in which each
' Read call re-arms the next one. Sends go through the stream, which is only assigned in that
' callback, so they work only after the connection is accepted.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text


Public Structure HostInfo
    Private ReadOnly _hostName As String
    Private ReadOnly _port As Integer

    Public Sub New(hostName As String, port As Integer)
        _hostName = hostName
        _port = port
    End Sub

    Public ReadOnly Property HostName() As String
        Get
            Return _hostName
        End Get
    End Property
    Public ReadOnly Property Port() As Integer
        Get
            Return _port
        End Get
    End Property
    ''' <summary>
    ''' Host names compare case-insensitively under the current culture and ports compare exactly,
    ''' so "Broker" with 1883 equals "broker" with 1883.
    ''' </summary>
    Public Overloads Function Equals(host As HostInfo) As Boolean
        Return (Me.HostName.Equals(host.HostName, StringComparison.CurrentCultureIgnoreCase) AndAlso Me.Port = host.Port)
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Anything that is not a HostInfo, including Nothing, compares as False.
        Return If(TypeOf obj Is HostInfo, Me.Equals(CType(obj, HostInfo)), False)
    End Function

    Public Overrides Function ToString() As String
        ' A host of "broker" with port 1883 gives "broker:1883".
        Return Me._hostName & ":" & CStr(Me._port)
    End Function
End Structure

Public Class ConnectionEventArgs
    Inherits EventArgs
    Private ReadOnly _host As HostInfo

    Public Sub New(host As HostInfo)
        Me._host = host
    End Sub

    Public ReadOnly Property Host() As HostInfo
        Get
            Return Me._host
        End Get
    End Property
End Class


Public Class MessageReceivedEventArgs
    Inherits ConnectionEventArgs

    Private ReadOnly _message As String
    Private ReadOnly _bytes As Byte()

    Public Sub New(host As HostInfo, message As String, bytes As Byte())
        MyBase.New(host)
        Me._message = message
        Me._bytes = bytes
    End Sub

    Public ReadOnly Property Message() As String
        Get
            Return Me._message
        End Get
    End Property

    Public ReadOnly Property Bytes() As Byte()
        Get
            Return Me._bytes
        End Get
    End Property
End Class


Public Class MessageClient
    Inherits MessageClientServerBase
    Private ReadOnly client As New TcpClient()
    Private isDisposed As Boolean = False
    Private _localPort As Integer
    Private server As HostInfo
    Private stream As NetworkStream
    Private errorCount As Integer = 0

    Public Sub New(hostName As String, remotePort As Integer, oCallback As Object)
        Me.Initialise(hostName, remotePort)
    End Sub

    Public Sub New(hostName As String, remotePort As Integer, bufferSize As Integer)
        MyBase.New(bufferSize)
        Me.Initialise(hostName, remotePort)
    End Sub

    Public Sub New(hostName As String, remotePort As Integer, encoding As Encoding)
        MyBase.New(encoding)
        Me.Initialise(hostName, remotePort)
    End Sub

    Public Sub New(hostName As String, remotePort As Integer, bufferSize As Integer, encoding As Encoding)
        MyBase.New(bufferSize, encoding)
        Me.Initialise(hostName, remotePort)
    End Sub

    Public Event ConnectionFailed As ConnectionEventHandler

    Public Sub Connect()
        ' Returns at once, and the outcome arrives later on the callback thread as either the
        ' accepted event or ConnectionFailed.
        client.BeginConnect(server.HostName, server.Port, AddressOf Connect, Nothing)
    End Sub

    Public Sub Close()
        client.Close()
    End Sub

    Public Sub Send(message As String)
        ' Uses the inherited Encoding, which is the same one Read uses to decode incoming bytes.
        Dim bytes As Byte() = Encoding.GetBytes(message)
        Try
            ' Completion is handled in Write; a synchronous exception here, such as one raised
            ' when the stream has not been opened yet, is logged and reported as a connection
            ' failure.
            stream.BeginWrite(bytes, 0, bytes.Length, AddressOf Write, Nothing)
            hsCommon.hsWritelog("branelorMQTT Debug", "SentTCP " & message)
        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "SendTCP " & message & ", Error", ex)
            OnConnectionFailed(New ConnectionEventArgs(server))
        End Try
    End Sub
    Public Sub Send(buffer As Byte())
        Try
            stream.BeginWrite(buffer, 0, buffer.Length, AddressOf Write, Nothing)
        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "SendTCP , Error", ex)
            OnConnectionFailed(New ConnectionEventArgs(server))
        End Try
    End Sub

    Public ReadOnly Property LocalPort() As Integer
        Get
            Return _localPort
        End Get
    End Property

    ''' <summary>
    ''' The flag keeps a second call from closing anything again, while the base Dispose still runs
    ''' on every call.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If Not Me.isDisposed Then
            If disposing Then
                If stream IsNot Nothing Then
                    stream.Close()
                End If
                client.Close()
            End If

            stream = Nothing
        End If
        MyBase.Dispose(disposing)
        isDisposed = True
    End Sub

    ''' <summary>
    ''' Overridable, so a derived class can act before subscribers see the failure.
    ''' </summary>
    Protected Overridable Sub OnConnectionFailed(e As ConnectionEventArgs)
        RaiseEvent ConnectionFailed(Me, e)
    End Sub

    Private Sub Connect(ar As IAsyncResult)
        Try
            ' The callback can arrive after the client is closed, and in that case it ends
            ' silently without raising any event.
            If ar Is Nothing OrElse (client Is Nothing OrElse client.Client Is Nothing) Then
                Return
            End If
            ' EndConnect rethrows any connect error, which the handlers below turn into
            ' ConnectionFailed.
            client.EndConnect(ar)
            _localPort = CType(client.Client.LocalEndPoint, IPEndPoint).Port
            stream = client.GetStream()
            ' The buffer is passed as the async state so that Read works on the same array that
            ' BeginRead filled.
            Dim buffer As Byte() = New Byte(BufferSize - 1) {}

            ' begin reading the stream
            stream.BeginRead(buffer, 0, BufferSize, AddressOf Read, buffer)
            errorCount = 0
            OnConnectionAccepted(New ConnectionEventArgs(server))
        Catch SocketEx As SocketException
            OnConnectionFailed(New ConnectionEventArgs(server))
        Catch ex As Exception
            OnConnectionFailed(New ConnectionEventArgs(server))
        End Try
    End Sub

    Private Sub Initialise(hostName As String, remotePort As Integer)
        Me.server = New HostInfo(hostName, remotePort)
    End Sub

    Private Sub RaiseConnectionFailed(e As [Object])
        RaiseEvent ConnectionFailed(Me, DirectCast(e, ConnectionEventArgs))
    End Sub

    ''' <summary>
    ''' Handles each completed read, gathers any further bytes already waiting, re-arms the next
    ''' read, and then raises a single message event.
    ''' </summary>
    Private Sub Read(ar As IAsyncResult)
        Try
            If stream IsNot Nothing Then
                If Not stream.CanRead Then
                    OnConnectionClosed(New ConnectionEventArgs(server))
                    Return
                End If

                Dim buffer As Byte() = DirectCast(ar.AsyncState, Byte())
                Dim count As Integer = stream.EndRead(ar)
                ' Copies exactly the bytes read; with a BufferSize of 1024 and 300 bytes arriving,
                ' the array holds 300 bytes.
                Dim bytes As Byte() = New Byte(count - 1) {}
                System.Buffer.BlockCopy(buffer, 0, bytes, 0, count)

                ' Zero bytes means the remote side closed, and since no new BeginRead is issued,
                ' the loop ends here.
                If count = 0 Then
                    OnConnectionClosed(New ConnectionEventArgs(server))
                Else
                    Dim message As New StringBuilder(Encoding.GetString(buffer, 0, count))

                    ' Drains data that is already queued synchronously and appends it; a further
                    ' 200 bytes after the first 300 grows the array to 500, with the copy starting
                    ' at index 300.
                    While stream.DataAvailable
                        count = stream.Read(buffer, 0, BufferSize)
                        Dim idx As Integer
                        idx = bytes.Length
                        ReDim Preserve bytes(bytes.Length + count - 1)
                        Try
                            System.Buffer.BlockCopy(buffer, 0, bytes, idx, count)
                        Catch ex As Exception
                            hsCommon.hsWritelog("branelorMQTT Debug", "MessageClient BlockCopy bytecount " + count.ToString() + ", start " + idx.ToString)
                            OnConnectionFailed(New ConnectionEventArgs(server))
                        End Try
                        message.Append(Encoding.GetString(buffer, 0, count))
                    End While

                    ' The next read reuses the buffer, which is safe because the event receives
                    ' the separate bytes array.
                    stream.BeginRead(buffer, 0, BufferSize, AddressOf Read, buffer)
                    ' The whole accumulated array is decoded at once, so multibyte characters
                    ' split across chunks still decode correctly.
                    OnMessageReceived(New MessageReceivedEventArgs(server, Encoding.GetString(bytes), bytes))
                End If
            End If
        Catch IOEx As IO.IOException
            ' IO errors from EndRead or from the synchronous reads are reported as a connection
            ' failure.
            OnConnectionFailed(New ConnectionEventArgs(server))
        End Try
    End Sub

    Private Sub Write(ar As IAsyncResult)
        Try
            ' EndWrite surfaces any error from the asynchronous write so that it can be reported
            ' as a connection failure.
            stream.EndWrite(ar)
        Catch ex As Exception
            OnConnectionFailed(New ConnectionEventArgs(server))
        End Try
    End Sub

End Class
