' Stand-in for MQTTnet, whose served versions have no net48 build: the ServerSetup wrapper VALNEVIA names in MQTTnet.Server (an MQTT 3.1 / 3.1.1 / 5.0 broker), its client status and the retained-message event args.
Option Strict On
Option Explicit On
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports MQTTnet.Formatter

Namespace MQTTnet.Server

    Public Class LoadingRetainedMessagesEventArgs
        Inherits EventArgs
        ''' <summary>
        ''' The handler sets the retained messages the broker starts with.
        ''' </summary>
        Public Property LoadedRetainedMessages As List(Of MqttApplicationMessage)
    End Class

    ''' <summary>
    ''' This stub gives only the whole retained set after a change, unlike MQTTnet, whose
    ''' RetainedMessageChangedEventArgs also carries the changed message (ChangedRetainedMessage)
    ''' and the publishing client's id (ClientId), so a handler here cannot tell which topic changed
    ''' or who changed it.
    ''' </summary>
    Public Class RetainedMessageChangedEventArgs
        Inherits EventArgs
        ''' <summary>
        ''' The whole retained set after the change.
        ''' </summary>
        Public Property StoredRetainedMessages As List(Of MqttApplicationMessage)
    End Class

    ''' <summary>
    ''' A snapshot of one connected client. Times are UTC.
    ''' </summary>
    Public Class MqttClientStatus
        Public Property Id As String
        ''' <summary>
        ''' The client's address as "ip:port".
        ''' </summary>
        Public Property Endpoint As String
        Public Property ProtocolVersion As MqttProtocolVersion
        Public Property ConnectedTimestamp As DateTime
        Public Property LastPacketSentTimestamp As DateTime
        Public Property LastNonKeepAlivePacketReceivedTimestamp As DateTime
        Public Property SentApplicationMessagesCount As Long
        Public Property ReceivedApplicationMessagesCount As Long
    End Class

    ''' <summary>
    ''' The broker. Start listens on port 1883 on every address, and with SSL set and a
    ''' certificate (a PKCS#12 file without password, holding the private key) also with TLS on 8883. Sessions are not kept
    ''' across connections. Retained messages are loaded at Start through MqttGetRetainedMessages
    ''' and every change of the retained set is reported through MqttSaveRetainedMessages.
    ''' </summary>
    Public Class ServerSetup
        Private Const PLAIN_PORT As Integer = 1883
        Private Const TLS_PORT As Integer = 8883

        ''' <summary>
        ''' With both empty every client is accepted; otherwise both must match.
        ''' </summary>
        Public Property Username As String
        Public Property Password As String
        ''' <summary>
        ''' Path of the server certificate used for the TLS listener.
        ''' </summary>
        Public Property Certificate As String
        ''' <summary>
        ''' Used only when nobody handles the load or save event: the retained set is then read from
        ''' and written to this file as JSON.
        ''' </summary>
        Public Property RetainMessageFilePath As String
        Public Property SSL As SslProtocols
        ''' <summary>
        ''' Retained publishes are stored only while this is set; they are delivered either way.
        ''' </summary>
        Public Property RetainedAvailable As Boolean

        Public Event MqttGetRetainedMessages(sender As Object, e As LoadingRetainedMessagesEventArgs)
        Public Event MqttSaveRetainedMessages(sender As Object, e As RetainedMessageChangedEventArgs)

        Private ReadOnly oListeners As New List(Of TcpListener)
        Private ReadOnly oSessions As New List(Of BrokerSession)
        Private ReadOnly oRetained As New Dictionary(Of String, MqttApplicationMessage)
        Private ReadOnly oSaveLock As New Object
        Private oServerCert As X509Certificate2
        Private bRunning As Boolean

        Public Sub Start()
            If bRunning Then Return
            Dim oLoad As New LoadingRetainedMessagesEventArgs With {.LoadedRetainedMessages = New List(Of MqttApplicationMessage)}
            If MqttGetRetainedMessagesEvent IsNot Nothing Then
                RaiseEvent MqttGetRetainedMessages(Me, oLoad)
            ElseIf Not String.IsNullOrEmpty(RetainMessageFilePath) AndAlso File.Exists(RetainMessageFilePath) Then
                oLoad.LoadedRetainedMessages = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of MqttApplicationMessage))(File.ReadAllText(RetainMessageFilePath))
            End If
            SyncLock oRetained
                oRetained.Clear()
                If oLoad.LoadedRetainedMessages IsNot Nothing Then
                    For Each oMessage As MqttApplicationMessage In oLoad.LoadedRetainedMessages
                        If oMessage IsNot Nothing AndAlso Not String.IsNullOrEmpty(oMessage.Topic) AndAlso oMessage.Payload IsNot Nothing AndAlso oMessage.Payload.Length > 0 Then
                            oRetained(oMessage.Topic) = oMessage
                        End If
                    Next
                End If
            End SyncLock

            ' The certificate is loaded first, so a bad one stops Start before any port is taken.
            Dim bTls As Boolean = SSL <> SslProtocols.None AndAlso Not String.IsNullOrEmpty(Certificate)
            If bTls Then oServerCert = New X509Certificate2(Certificate)
            bRunning = True
            Listen(PLAIN_PORT, False)
            If bTls Then Listen(TLS_PORT, True)
        End Sub

        ''' <summary>
        ''' Closes the listeners and every client connection. No will is sent.
        ''' </summary>
        Public Sub [Stop]()
            bRunning = False
            SyncLock oListeners
                For Each oListener As TcpListener In oListeners
                    oListener.Stop()
                Next
                oListeners.Clear()
            End SyncLock
            For Each oSession As BrokerSession In SessionList()
                oSession.Close(True)
            Next
        End Sub

        Public Function GetClientList() As List(Of MqttClientStatus)
            Dim oList As New List(Of MqttClientStatus)
            For Each oSession As BrokerSession In SessionList()
                If oSession.Status.Id IsNot Nothing Then oList.Add(oSession.StatusCopy())
            Next
            Return oList
        End Function

        Private Sub Listen(iPort As Integer, bTls As Boolean)
            Dim oListener As New TcpListener(IPAddress.Any, iPort)
            oListener.Start()
            SyncLock oListeners
                oListeners.Add(oListener)
            End SyncLock
            Dim oThread As New Thread(Sub() AcceptLoop(oListener, bTls)) With {.IsBackground = True, .Name = "MQTT broker :" & iPort.ToString}
            oThread.Start()
        End Sub

        Private Sub AcceptLoop(oListener As TcpListener, bTls As Boolean)
            While bRunning
                Dim oTcp As TcpClient
                Try
                    oTcp = oListener.AcceptTcpClient()
                Catch
                    Exit While
                End Try
                Dim oSession As New BrokerSession(Me, oTcp)
                Dim oThread As New Thread(Sub() oSession.Run(If(bTls, oServerCert, Nothing), TlsProtocols(SSL))) With {.IsBackground = True, .Name = "MQTT broker client"}
                oThread.Start()
            End While
        End Sub

        Friend Function SessionList() As BrokerSession()
            SyncLock oSessions
                Return oSessions.ToArray()
            End SyncLock
        End Function

        Friend Function Authenticate(sUser As String, sPassword As String) As Boolean
            If String.IsNullOrEmpty(Username) AndAlso String.IsNullOrEmpty(Password) Then Return True
            Return If(sUser, "") = If(Username, "") AndAlso If(sPassword, "") = If(Password, "")
        End Function

        ''' <summary>
        ''' Adds a newly connected session; a session already holding the same client id is closed.
        ''' </summary>
        Friend Sub AddSession(oSession As BrokerSession)
            Dim oOld As BrokerSession = Nothing
            SyncLock oSessions
                For Each o As BrokerSession In oSessions
                    If o.Status.Id = oSession.Status.Id Then oOld = o
                Next
                oSessions.Add(oSession)
            End SyncLock
            If oOld IsNot Nothing Then oOld.Close(True)
        End Sub

        Friend Sub RemoveSession(oSession As BrokerSession)
            SyncLock oSessions
                oSessions.Remove(oSession)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Stores a retained message (an empty payload removes it) and hands the message to every
        ''' session with a matching subscription.
        ''' </summary>
        Friend Sub Route(oMessage As MqttApplicationMessage)
            If oMessage.Retain AndAlso RetainedAvailable Then
                Dim oStored As New MqttApplicationMessage With {.Topic = oMessage.Topic, .Payload = oMessage.Payload, .QualityOfServiceLevel = oMessage.QualityOfServiceLevel, .Retain = True}
                SyncLock oSaveLock
                    Dim oArgs As New RetainedMessageChangedEventArgs
                    SyncLock oRetained
                        If oMessage.Payload.Length = 0 Then
                            If Not oRetained.Remove(oMessage.Topic) Then oArgs = Nothing
                        Else
                            oRetained(oMessage.Topic) = oStored
                        End If
                        If oArgs IsNot Nothing Then oArgs.StoredRetainedMessages = New List(Of MqttApplicationMessage)(oRetained.Values)
                    End SyncLock
                    If oArgs IsNot Nothing Then SaveRetained(oArgs)
                End SyncLock
            End If
            For Each oSession As BrokerSession In SessionList()
                oSession.Deliver(oMessage, False)
            Next
        End Sub

        Private Sub SaveRetained(oArgs As RetainedMessageChangedEventArgs)
            Try
                If MqttSaveRetainedMessagesEvent IsNot Nothing Then
                    RaiseEvent MqttSaveRetainedMessages(Me, oArgs)
                ElseIf Not String.IsNullOrEmpty(RetainMessageFilePath) Then
                    File.WriteAllText(RetainMessageFilePath, Newtonsoft.Json.JsonConvert.SerializeObject(oArgs.StoredRetainedMessages))
                End If
            Catch
                ' A failed save must not drop the client that published.
            End Try
        End Sub

        Friend Function RetainedMatching(sFilter As String) As List(Of MqttApplicationMessage)
            Dim oList As New List(Of MqttApplicationMessage)
            SyncLock oRetained
                For Each oMessage As MqttApplicationMessage In oRetained.Values
                    If TopicMatches(sFilter, oMessage.Topic) Then oList.Add(oMessage)
                Next
            End SyncLock
            Return oList
        End Function
    End Class

    ''' <summary>
    ''' One client connection of the broker, read on its own thread.
    ''' </summary>
    Friend Class BrokerSession
        Private Const CONNECT_TIMEOUT_MS As Integer = 10000

        Private ReadOnly oServer As ServerSetup
        Private ReadOnly oTcp As TcpClient
        Private oStream As Stream
        Private ReadOnly oWriteLock As New Object
        Private ReadOnly oSubscriptions As New Dictionary(Of String, Integer)
        Private oWill As MqttApplicationMessage
        Private iPacketId As Integer
        Private bV5 As Boolean
        Private bNoWill As Boolean
        Friend ReadOnly Status As New MqttClientStatus

        Public Sub New(oOwner As ServerSetup, oClient As TcpClient)
            oServer = oOwner
            oTcp = oClient
            Status.Endpoint = oClient.Client.RemoteEndPoint.ToString()
        End Sub

        Friend Function StatusCopy() As MqttClientStatus
            SyncLock Status
                Return New MqttClientStatus With {.Id = Status.Id, .Endpoint = Status.Endpoint, .ProtocolVersion = Status.ProtocolVersion,
                    .ConnectedTimestamp = Status.ConnectedTimestamp, .LastPacketSentTimestamp = Status.LastPacketSentTimestamp,
                    .LastNonKeepAlivePacketReceivedTimestamp = Status.LastNonKeepAlivePacketReceivedTimestamp,
                    .SentApplicationMessagesCount = Status.SentApplicationMessagesCount, .ReceivedApplicationMessagesCount = Status.ReceivedApplicationMessagesCount}
            End SyncLock
        End Function

        Public Sub Run(oCert As X509Certificate2, eProtocols As SslProtocols)
            Dim bAdded As Boolean = False
            Dim bSendWill As Boolean = True
            Try
                oTcp.NoDelay = True
                oTcp.ReceiveTimeout = CONNECT_TIMEOUT_MS
                ' A client that stops reading is dropped instead of holding up the publisher.
                oTcp.SendTimeout = CONNECT_TIMEOUT_MS
                oStream = oTcp.GetStream()
                If oCert IsNot Nothing Then
                    Dim oSsl As New SslStream(oStream, False)
                    oSsl.AuthenticateAsServer(oCert, False, eProtocols, False)
                    oStream = oSsl
                End If
                If Not ReadConnect() Then Return
                bAdded = True
                oServer.AddSession(Me)
                Do
                    Dim oPacket As MqttPacket = MqttPacket.Read(oStream)
                    If oPacket Is Nothing Then Exit Do
                    If oPacket.Type = PacketType.Disconnect Then
                        ' MQTT 5 reason 4 asks for the will to be sent all the same.
                        bSendWill = bV5 AndAlso oPacket.Body.Length > 0 AndAlso oPacket.Body(0) = 4
                        Exit Do
                    End If
                    Handle(oPacket)
                Loop
            Catch
                ' A broken connection ends the session like a clean close without DISCONNECT.
            Finally
                If bAdded Then oServer.RemoveSession(Me)
                Close(False)
                If bAdded AndAlso bSendWill AndAlso Not bNoWill AndAlso oWill IsNot Nothing Then oServer.Route(oWill)
            End Try
        End Sub

        ''' <summary>
        ''' Reads CONNECT and answers CONNACK. False when the client was refused.
        ''' </summary>
        Private Function ReadConnect() As Boolean
            Dim oPacket As MqttPacket = MqttPacket.Read(oStream)
            If oPacket Is Nothing OrElse oPacket.Type <> PacketType.Connect Then Return False
            Dim r As New MqttReader(oPacket.Body)
            Dim sProtocol As String = r.Str()
            Dim iLevel As Integer = r.Byte1()
            Dim iFlags As Integer = r.Byte1()
            Dim iKeepAlive As Integer = r.UInt16()
            If (sProtocol <> "MQTT" AndAlso sProtocol <> "MQIsdp") OrElse iLevel < 3 OrElse iLevel > 5 Then
                Send(PacketType.ConnAck, 0, New Byte() {0, 1})
                Return False
            End If
            bV5 = iLevel = 5
            If bV5 Then r.SkipProperties()
            Dim sId As String = r.Str()
            If (iFlags And &H4) <> 0 Then
                If bV5 Then r.SkipProperties()
                oWill = New MqttApplicationMessage With {.Topic = r.Str(), .Payload = r.Binary(), .QualityOfServiceLevel = CByte((iFlags >> 3) And 3), .Retain = (iFlags And &H20) <> 0}
            End If
            Dim sUser As String = If((iFlags And &H80) <> 0, r.Str(), Nothing)
            Dim sPassword As String = If((iFlags And &H40) <> 0, r.Str(), Nothing)

            Dim oProps As New MqttWriter()
            If Not oServer.Authenticate(sUser, sPassword) Then
                Send(PacketType.ConnAck, 0, If(bV5, New MqttWriter().Byte1(0).Byte1(&H86).Properties(Nothing).ToArray(), New Byte() {0, 4}))
                Return False
            End If
            If sId = "" Then
                sId = "auto-" & Guid.NewGuid().ToString("N")
                oProps.Byte1(&H12).Str(sId)
            End If
            If Not oServer.RetainedAvailable Then oProps.Byte1(&H25).Byte1(0)
            SyncLock Status
                Status.Id = sId
                Status.ProtocolVersion = CType(iLevel, MqttProtocolVersion)
                Status.ConnectedTimestamp = DateTime.UtcNow
                Status.LastNonKeepAlivePacketReceivedTimestamp = Status.ConnectedTimestamp
            End SyncLock
            ' A client is dropped after one and a half keep-alive periods without a packet.
            oTcp.ReceiveTimeout = If(iKeepAlive > 0, iKeepAlive * 1500, 0)
            Send(PacketType.ConnAck, 0, If(bV5, New MqttWriter().Byte1(0).Byte1(0).Properties(oProps).ToArray(), New Byte() {0, 0}))
            Return True
        End Function

        Private Sub Handle(oPacket As MqttPacket)
            Dim r As New MqttReader(oPacket.Body)
            If oPacket.Type <> PacketType.PingReq Then
                SyncLock Status
                    Status.LastNonKeepAlivePacketReceivedTimestamp = DateTime.UtcNow
                End SyncLock
            End If
            Select Case oPacket.Type
                Case PacketType.Publish
                    Dim iQos As Integer = (oPacket.Flags >> 1) And 3
                    Dim oMessage As New MqttApplicationMessage With {.Topic = r.Str(), .QualityOfServiceLevel = CByte(Math.Min(iQos, 2)), .Retain = (oPacket.Flags And 1) = 1}
                    Dim iId As Integer = If(iQos > 0, r.UInt16(), 0)
                    If bV5 Then r.SkipProperties()
                    oMessage.Payload = r.Rest()
                    SyncLock Status
                        Status.ReceivedApplicationMessagesCount += 1
                    End SyncLock
                    If oMessage.Topic <> "" AndAlso Not oMessage.Topic.Contains("+") AndAlso Not oMessage.Topic.Contains("#") Then oServer.Route(oMessage)
                    If iQos = 1 Then Send(PacketType.PubAck, 0, New MqttWriter().UInt16(iId).ToArray())
                    If iQos = 2 Then Send(PacketType.PubRec, 0, New MqttWriter().UInt16(iId).ToArray())
                Case PacketType.PubRec
                    Send(PacketType.PubRel, 2, New MqttWriter().UInt16(r.UInt16()).ToArray())
                Case PacketType.PubRel
                    Send(PacketType.PubComp, 0, New MqttWriter().UInt16(r.UInt16()).ToArray())
                Case PacketType.Subscribe
                    Dim iId As Integer = r.UInt16()
                    If bV5 Then r.SkipProperties()
                    Dim oAck As New MqttWriter()
                    oAck.UInt16(iId)
                    If bV5 Then oAck.Properties(Nothing)
                    Dim oNew As New List(Of KeyValuePair(Of String, Integer))
                    While r.Remaining > 0
                        Dim sFilter As String = r.Str()
                        Dim iOptions As Integer = r.Byte1()
                        Dim iGranted As Integer = Math.Min(iOptions And 3, 2)
                        If Not IsValidFilter(sFilter) Then
                            oAck.Byte1(&H80)
                            Continue While
                        End If
                        Dim bExisted As Boolean
                        SyncLock oSubscriptions
                            bExisted = oSubscriptions.ContainsKey(sFilter)
                            oSubscriptions(sFilter) = iGranted
                        End SyncLock
                        oAck.Byte1(iGranted)
                        ' MQTT 5 retain handling: 1 sends retained messages only for a new
                        ' subscription, 2 never.
                        Dim iRetainHandling As Integer = If(bV5, (iOptions >> 4) And 3, 0)
                        If iRetainHandling = 0 OrElse (iRetainHandling = 1 AndAlso Not bExisted) Then oNew.Add(New KeyValuePair(Of String, Integer)(sFilter, iGranted))
                    End While
                    Send(PacketType.SubAck, 0, oAck.ToArray())
                    For Each kvp As KeyValuePair(Of String, Integer) In oNew
                        For Each oMessage As MqttApplicationMessage In oServer.RetainedMatching(kvp.Key)
                            SendPublish(oMessage, Math.Min(kvp.Value, oMessage.QualityOfServiceLevel), True)
                        Next
                    Next
                Case PacketType.Unsubscribe
                    Dim iId As Integer = r.UInt16()
                    If bV5 Then r.SkipProperties()
                    Dim oAck As New MqttWriter()
                    oAck.UInt16(iId)
                    If bV5 Then oAck.Properties(Nothing)
                    While r.Remaining > 0
                        Dim bRemoved As Boolean
                        SyncLock oSubscriptions
                            bRemoved = oSubscriptions.Remove(r.Str())
                        End SyncLock
                        If bV5 Then oAck.Byte1(If(bRemoved, 0, &H11))
                    End While
                    Send(PacketType.UnsubAck, 0, oAck.ToArray())
                Case PacketType.PingReq
                    Send(PacketType.PingResp, 0, New Byte() {})
            End Select
        End Sub

        ''' <summary>
        ''' Sends a routed message once, at the highest QoS of the matching subscriptions but no
        ''' higher than the message's own.
        ''' </summary>
        Friend Sub Deliver(oMessage As MqttApplicationMessage, bRetain As Boolean)
            Dim iQos As Integer = -1
            SyncLock oSubscriptions
                For Each kvp As KeyValuePair(Of String, Integer) In oSubscriptions
                    If kvp.Value > iQos AndAlso TopicMatches(kvp.Key, oMessage.Topic) Then iQos = kvp.Value
                Next
            End SyncLock
            If iQos < 0 Then Return
            Try
                SendPublish(oMessage, Math.Min(iQos, oMessage.QualityOfServiceLevel), bRetain)
            Catch
                Close(False)
            End Try
        End Sub

        Private Sub SendPublish(oMessage As MqttApplicationMessage, iQos As Integer, bRetain As Boolean)
            Dim oBody As New MqttWriter()
            oBody.Str(oMessage.Topic)
            If iQos > 0 Then oBody.UInt16(((Interlocked.Increment(iPacketId) - 1) Mod 65535) + 1)
            If bV5 Then oBody.Properties(Nothing)
            oBody.Raw(oMessage.Payload)
            Send(PacketType.Publish, CByte((iQos << 1) Or If(bRetain, 1, 0)), oBody.ToArray())
            SyncLock Status
                Status.SentApplicationMessagesCount += 1
            End SyncLock
        End Sub

        Private Sub Send(eType As PacketType, bFlags As Byte, aBody As Byte())
            SyncLock oWriteLock
                MqttPacket.Write(oStream, eType, bFlags, aBody)
            End SyncLock
            SyncLock Status
                Status.LastPacketSentTimestamp = DateTime.UtcNow
            End SyncLock
        End Sub

        ''' <summary>
        ''' Closes the connection; with bSuppressWill (broker stop, client id taken over) the will
        ''' is not sent.
        ''' </summary>
        Friend Sub Close(bSuppressWill As Boolean)
            If bSuppressWill Then bNoWill = True
            Try
                If oStream IsNot Nothing Then oStream.Close()
            Catch
            End Try
            Try
                oTcp.Close()
            Catch
            End Try
        End Sub
    End Class

End Namespace
