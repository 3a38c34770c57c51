' Stand-in for MQTTnet, whose served versions have no net48 build: the ClientSetup wrapper VALNEVIA names in MQTTnet.Client, an MQTT 3.1 / 3.1.1 / 5.0 client over TCP or TLS.
Option Strict On
Option Explicit On
Imports System.Collections.Generic
Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports MQTTnet.Formatter

Namespace MQTTnet.Client

    ''' <summary>
    ''' One connection to one broker. Connect blocks until the broker answers, returns the CONNACK
    ''' return code and throws when it cannot reach the broker. Received messages are raised on the
    ''' client's reader thread; a lost connection raises MqttBrokerConnected(False) there too. Until
    ''' Disconnect, a client that was refused, could not connect or lost its connection tries again
    ''' every few seconds with the same settings and raises MqttBrokerConnected(True) when it gets
    ''' through; it stops once a newer client connects to the same broker with the same client id.
    ''' </summary>
    Public Class ClientSetup
        Private Const TIMEOUT_MS As Integer = 10000
        Private Const RETRY_MS As Integer = 5000

        ' The newest client for each broker and client id; older ones stop retrying.
        Private Shared ReadOnly oNewest As New Dictionary(Of String, ClientSetup)

        Private ReadOnly sHost As String
        Private ReadOnly iPort As Integer
        Private ReadOnly bTls As Boolean
        Private ReadOnly oCaCert As X509Certificate2
        Private ReadOnly oClientCert As X509Certificate2
        Private ReadOnly eSslProtocols As SslProtocols
        Private ReadOnly eVersion As MqttProtocolVersion
        Private ReadOnly fValidate As Func(Of Object, X509Certificate2, X509Chain, SslPolicyErrors, Boolean)

        Private oTcp As TcpClient
        Private oStream As Stream
        Private ReadOnly oWriteLock As New Object
        Private oReaderThread As Thread
        Private oKeepAliveTimer As Timer
        Private iKeepAlive As Integer
        Private lLastSentTicks As Long
        Private lPingSentTicks As Long
        Private iPacketId As Integer
        Private bConnected As Boolean
        Private bClosing As Boolean
        Private sClientId As String = ""
        Private sUserName As String
        Private sUserPassword As String
        Private bWillRetainFlag As Boolean
        Private bWillQosLevel As Byte
        Private bWillFlagSet As Boolean
        Private sWillTopicName As String
        Private sWillPayload As String
        Private bCleanStart As Boolean
        Private oRetryTimer As Timer
        Private ReadOnly oRetryLock As New Object
        Private ReadOnly oTimerLock As New Object

        Public Event MqttMsgPublishReceived(sender As Object, e As MqttApplicationMessage)
        Public Event MqttBrokerConnected(sender As Object, connected As Boolean)

        ''' <summary>
        ''' TLS is used when bCertInstalled is set or a protocol is given. oCaCert, when given, is
        ''' accepted as the root of the broker's chain; oClientCert is offered to the broker. The
        ''' callback gets the last word on the broker's certificate.
        ''' </summary>
        Public Sub New(sBroker As String, iBrokerPort As Integer, bCertInstalled As Boolean, oCaCertificate As X509Certificate2,
                       oClientCertificate As X509Certificate2, eProtocols As SslProtocols, eProtocolVersion As MqttProtocolVersion,
                       fCertificateValidation As Func(Of Object, X509Certificate2, X509Chain, SslPolicyErrors, Boolean))
            sHost = sBroker
            iPort = iBrokerPort
            bTls = bCertInstalled OrElse eProtocols <> SslProtocols.None
            oCaCert = oCaCertificate
            oClientCert = oClientCertificate
            eSslProtocols = eProtocols
            eVersion = If(eProtocolVersion = MqttProtocolVersion.Unknown, MqttProtocolVersion.V311, eProtocolVersion)
            fValidate = fCertificateValidation
        End Sub

        Public ReadOnly Property BrokerIP As String
            Get
                Return sHost
            End Get
        End Property

        Public ReadOnly Property BrokerPort As Integer
            Get
                Return iPort
            End Get
        End Property

        Public ReadOnly Property ClientId As String
            Get
                Return sClientId
            End Get
        End Property

        Public ReadOnly Property isConnected As Boolean
            Get
                Return bConnected
            End Get
        End Property

        ''' <summary>
        ''' Opens the connection and sends CONNECT; returns the broker's return code, 0 when
        ''' accepted. An empty user name sends no credentials. The will is sent only when bWillFlag
        ''' is set and the topic is not empty.
        ''' </summary>
        Public Function Connect(sId As String, sUser As String, sPassword As String, bWillRetain As Boolean, bWillQos As Byte,
                           bWillFlag As Boolean, sWillTopic As String, sWillMessage As String, bCleanSession As Boolean, iKeepAlivePeriod As Integer) As Byte
            If bConnected Then Disconnect()
            sClientId = If(sId, "")
            iKeepAlive = Math.Max(0, Math.Min(iKeepAlivePeriod, 65535))
            sUserName = sUser
            sUserPassword = sPassword
            bWillRetainFlag = bWillRetain
            bWillQosLevel = bWillQos
            bWillFlagSet = bWillFlag
            sWillTopicName = sWillTopic
            sWillPayload = sWillMessage
            bCleanStart = bCleanSession
            bClosing = False
            SyncLock oNewest
                oNewest(NewestKey()) = Me
            End SyncLock
            Try
                Dim bCode As Byte = Open()
                If bCode <> 0 Then StartRetry()
                Return bCode
            Catch
                StartRetry()
                Throw
            End Try
        End Function

        Private Function NewestKey() As String
            Return sHost & ":" & iPort.ToString & "|" & sClientId
        End Function

        ''' <summary>
        ''' One connection attempt with the settings Connect stored.
        ''' </summary>
        Private Function Open() As Byte
            Dim bV5 As Boolean = eVersion = MqttProtocolVersion.V500
            Dim bWill As Boolean = bWillFlagSet AndAlso Not String.IsNullOrEmpty(sWillTopicName)
            Dim bUser As Boolean = Not String.IsNullOrEmpty(sUserName)
            Dim bPassword As Boolean = bUser AndAlso sUserPassword IsNot Nothing

            oTcp = New TcpClient()
            Try
                Dim ar As IAsyncResult = oTcp.BeginConnect(sHost, iPort, Nothing, Nothing)
                If Not ar.AsyncWaitHandle.WaitOne(TIMEOUT_MS) Then Throw New TimeoutException("No answer from " & sHost & ":" & iPort.ToString)
                oTcp.EndConnect(ar)
                oTcp.NoDelay = True
                oTcp.SendTimeout = TIMEOUT_MS
                oStream = oTcp.GetStream()
                If bTls Then
                    Dim oSsl As New SslStream(oStream, False, AddressOf ValidateServerCertificate)
                    Dim oCerts As New X509CertificateCollection()
                    If oClientCert IsNot Nothing Then oCerts.Add(oClientCert)
                    oSsl.AuthenticateAsClient(sHost, oCerts, TlsProtocols(eSslProtocols), False)
                    oStream = oSsl
                End If

                Dim bFlags As Integer = 0
                If bCleanStart Then bFlags = bFlags Or &H2
                If bWill Then bFlags = bFlags Or &H4 Or ((bWillQosLevel And 3) << 3) Or If(bWillRetainFlag, &H20, 0)
                If bPassword Then bFlags = bFlags Or &H40
                If bUser Then bFlags = bFlags Or &H80
                Dim oBody As New MqttWriter()
                oBody.Str(If(eVersion = MqttProtocolVersion.V310, "MQIsdp", "MQTT")).Byte1(CInt(eVersion)).Byte1(bFlags).UInt16(iKeepAlive)
                ' No CONNECT properties are ever written under MQTT 5, so each one takes its
                ' protocol default, whereas MQTTnet sends those set in its client options.
                If bV5 Then oBody.Properties(Nothing)
                oBody.Str(sClientId)
                If bWill Then
                    If bV5 Then oBody.Properties(Nothing)
                    oBody.Str(sWillTopicName).Str(sWillPayload)
                End If
                If bUser Then oBody.Str(sUserName)
                If bPassword Then oBody.Str(sUserPassword)
                Send(PacketType.Connect, 0, oBody.ToArray())

                oTcp.ReceiveTimeout = TIMEOUT_MS
                Dim oAck As MqttPacket = MqttPacket.Read(oStream)
                oTcp.ReceiveTimeout = 0
                If oAck Is Nothing OrElse oAck.Type <> PacketType.ConnAck Then Throw New IOException("Broker " & sHost & " sent no CONNACK")
                Dim oAckReader As New MqttReader(oAck.Body)
                oAckReader.Byte1()
                Dim bCode As Byte = oAckReader.Byte1()
                If bCode <> 0 Then
                    Close()
                    Return bCode
                End If
            Catch
                Close()
                Throw
            End Try

            bConnected = True
            lPingSentTicks = 0
            oReaderThread = New Thread(AddressOf ReadLoop) With {.IsBackground = True, .Name = "MQTT client " & sHost}
            oReaderThread.Start()
            If iKeepAlive > 0 Then oKeepAliveTimer = New Timer(AddressOf KeepAlive, Nothing, 1000, 1000)
            RaiseEvent MqttBrokerConnected(Me, True)
            Return 0
        End Function

        Private Sub StartRetry()
            SyncLock oTimerLock
                If bClosing OrElse oRetryTimer IsNot Nothing Then Return
                oRetryTimer = New Timer(AddressOf Retry, Nothing, RETRY_MS, RETRY_MS)
            End SyncLock
        End Sub

        Private Sub StopRetry()
            SyncLock oTimerLock
                If oRetryTimer IsNot Nothing Then oRetryTimer.Dispose()
                oRetryTimer = Nothing
            End SyncLock
        End Sub

        Private Sub Retry(state As Object)
            If Not Monitor.TryEnter(oRetryLock) Then Return
            Try
                Dim bNewest As Boolean
                SyncLock oNewest
                    bNewest = oNewest(NewestKey()) Is Me
                End SyncLock
                If bClosing OrElse bConnected OrElse Not bNewest Then
                    StopRetry()
                ElseIf Open() = 0 Then
                    StopRetry()
                    If bClosing Then Disconnect()
                End If
            Catch
                ' Still unreachable; the timer tries again.
            Finally
                Monitor.Exit(oRetryLock)
            End Try
        End Sub

        ''' <summary>
        ''' Sends DISCONNECT, closes and stops retrying. No MqttBrokerConnected event follows.
        ''' </summary>
        Public Sub Disconnect()
            bClosing = True
            StopRetry()
            If bConnected Then
                Try
                    Send(PacketType.Disconnect, 0, New Byte() {})
                Catch
                End Try
            End If
            bConnected = False
            Close()
        End Sub

        ''' <summary>
        ''' Sends one message. QoS 1 and 2 are sent with a packet id and not waited for; the
        ''' reader thread answers the broker's acknowledgements.
        ''' </summary>
        Public Sub Publish(sTopic As String, sPayload As String, bQos As Byte, bRetain As Boolean)
            If Not bConnected Then Throw New InvalidOperationException("Not connected to broker " & sHost)
            Dim iQos As Integer = Math.Min(CInt(bQos), 2)
            Dim oBody As New MqttWriter()
            oBody.Str(sTopic)
            ' MQTTnet's PublishAsync, by contrast, completes only after the broker's PUBACK for
            ' QoS 1 or PUBCOMP for QoS 2.
            If iQos > 0 Then oBody.UInt16(NextPacketId())
            If eVersion = MqttProtocolVersion.V500 Then oBody.Properties(Nothing)
            oBody.Raw(System.Text.Encoding.UTF8.GetBytes(If(sPayload, "")))
            Send(PacketType.Publish, CByte((iQos << 1) Or If(bRetain, 1, 0)), oBody.ToArray())
        End Sub

        ''' <summary>
        ''' Subscribes to every topic filter with the QoS at the same index.
        ''' </summary>
        Public Sub Subscribe(aTopics As String(), aQos As Byte())
            If Not bConnected Then Throw New InvalidOperationException("Not connected to broker " & sHost)
            Dim oBody As New MqttWriter()
            oBody.UInt16(NextPacketId())
            If eVersion = MqttProtocolVersion.V500 Then oBody.Properties(Nothing)
            For i As Integer = 0 To aTopics.Length - 1
                If String.IsNullOrEmpty(aTopics(i)) Then Continue For
                Dim bQos As Byte = If(aQos IsNot Nothing AndAlso i < aQos.Length, aQos(i), CByte(0))
                oBody.Str(aTopics(i)).Byte1(Math.Min(CInt(bQos), 2))
            Next
            ' SUBACK is neither waited for here nor read by ReadLoop, so a filter the broker
            ' refuses goes unreported, unlike MQTTnet's SubscribeAsync, which waits for the SUBACK
            ' and returns its result codes.
            Send(PacketType.Subscribe, 2, oBody.ToArray())
        End Sub

        Public Sub UnSubscribe(aTopics As String())
            If Not bConnected Then Throw New InvalidOperationException("Not connected to broker " & sHost)
            Dim oBody As New MqttWriter()
            oBody.UInt16(NextPacketId())
            If eVersion = MqttProtocolVersion.V500 Then oBody.Properties(Nothing)
            For Each sTopic As String In aTopics
                If Not String.IsNullOrEmpty(sTopic) Then oBody.Str(sTopic)
            Next
            Send(PacketType.Unsubscribe, 2, oBody.ToArray())
        End Sub

        Private Function NextPacketId() As Integer
            Dim i As Integer = Interlocked.Increment(iPacketId)
            Return ((i - 1) Mod 65535) + 1
        End Function

        Private Sub Send(eType As PacketType, bFlags As Byte, aBody As Byte())
            Dim oOut As Stream = oStream
            If oOut Is Nothing Then Throw New InvalidOperationException("Not connected to broker " & sHost)
            SyncLock oWriteLock
                MqttPacket.Write(oOut, eType, bFlags, aBody)
            End SyncLock
            Interlocked.Exchange(lLastSentTicks, DateTime.UtcNow.Ticks)
        End Sub

        ''' <summary>
        ''' Sends PINGREQ when nothing was sent for the keep-alive period, and drops the
        ''' connection when the broker has not answered a ping within that period.
        ''' </summary>
        Private Sub KeepAlive(state As Object)
            If Not bConnected Then Return
            Dim lNow As Long = DateTime.UtcNow.Ticks
            Dim lPeriod As Long = TimeSpan.TicksPerSecond * iKeepAlive
            Try
                Dim lPing As Long = Interlocked.Read(lPingSentTicks)
                If lPing <> 0 AndAlso lNow - lPing > lPeriod Then
                    Close()
                ElseIf lPing = 0 AndAlso lNow - Interlocked.Read(lLastSentTicks) >= lPeriod Then
                    Interlocked.Exchange(lPingSentTicks, lNow)
                    Send(PacketType.PingReq, 0, New Byte() {})
                End If
            Catch
                Close()
            End Try
        End Sub

        Private Sub ReadLoop()
            Dim bV5 As Boolean = eVersion = MqttProtocolVersion.V500
            Try
                Do
                    Dim oPacket As MqttPacket = MqttPacket.Read(oStream)
                    If oPacket Is Nothing Then Exit Do
                    Dim oReader As New MqttReader(oPacket.Body)
                    Select Case oPacket.Type
                        Case PacketType.Publish
                            Dim iQos As Integer = (oPacket.Flags >> 1) And 3
                            Dim oMessage As New MqttApplicationMessage With {.Topic = oReader.Str(), .QualityOfServiceLevel = CByte(iQos), .Retain = (oPacket.Flags And 1) = 1}
                            Dim iId As Integer = If(iQos > 0, oReader.UInt16(), 0)
                            ' MQTT 5 properties of received messages are skipped, so user
                            ' properties, content type and the like are lost, whereas MQTTnet's
                            ' MqttApplicationMessage keeps them.
                            If bV5 Then oReader.SkipProperties()
                            oMessage.Payload = oReader.Rest()
                            If iQos = 1 Then Send(PacketType.PubAck, 0, New MqttWriter().UInt16(iId).ToArray())
                            If iQos = 2 Then Send(PacketType.PubRec, 0, New MqttWriter().UInt16(iId).ToArray())
                            RaiseEvent MqttMsgPublishReceived(Me, oMessage)
                        Case PacketType.PubRec
                            Send(PacketType.PubRel, 2, New MqttWriter().UInt16(oReader.UInt16()).ToArray())
                        Case PacketType.PubRel
                            Send(PacketType.PubComp, 0, New MqttWriter().UInt16(oReader.UInt16()).ToArray())
                        Case PacketType.PingResp
                            Interlocked.Exchange(lPingSentTicks, 0)
                        Case PacketType.Disconnect
                            Exit Do
                    End Select
                Loop
            Catch
                ' A read failure is a lost connection; it is reported below.
            End Try
            Dim bWasConnected As Boolean = bConnected
            bConnected = False
            Close()
            If bWasConnected AndAlso Not bClosing Then
                RaiseEvent MqttBrokerConnected(Me, False)
                StartRetry()
            End If
        End Sub

        Private Sub Close()
            Dim oTimer As Timer = oKeepAliveTimer
            oKeepAliveTimer = Nothing
            If oTimer IsNot Nothing Then oTimer.Dispose()
            Try
                If oStream IsNot Nothing Then oStream.Close()
            Catch
            End Try
            Try
                If oTcp IsNot Nothing Then oTcp.Close()
            Catch
            End Try
        End Sub

        Private Function ValidateServerCertificate(sender As Object, oCertificate As X509Certificate, oChain As X509Chain, eErrors As SslPolicyErrors) As Boolean
            Dim oCert2 As X509Certificate2 = If(TryCast(oCertificate, X509Certificate2), If(oCertificate Is Nothing, Nothing, New X509Certificate2(oCertificate)))
            ' A chain that ends at the given CA certificate counts as trusted.
            If oCaCert IsNot Nothing AndAlso oCert2 IsNot Nothing AndAlso (eErrors And SslPolicyErrors.RemoteCertificateChainErrors) <> 0 Then
                Dim oOwnChain As New X509Chain()
                oOwnChain.ChainPolicy.ExtraStore.Add(oCaCert)
                oOwnChain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck
                oOwnChain.ChainPolicy.VerificationFlags = X509VerificationFlags.AllowUnknownCertificateAuthority
                If oOwnChain.Build(oCert2) Then
                    Dim oRoot As X509Certificate2 = oOwnChain.ChainElements(oOwnChain.ChainElements.Count - 1).Certificate
                    If oRoot.Thumbprint = oCaCert.Thumbprint Then
                        eErrors = eErrors And Not SslPolicyErrors.RemoteCertificateChainErrors
                        oChain = oOwnChain
                    End If
                End If
            End If
            If fValidate IsNot Nothing Then Return fValidate(Me, oCert2, oChain, eErrors)
            Return eErrors = SslPolicyErrors.None
        End Function
    End Class

End Namespace
