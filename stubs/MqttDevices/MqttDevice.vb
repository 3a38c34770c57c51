' Stand-in helper: what the devices found over MQTT share, their connection to the broker, the HTTP
' answers of those with a LAN API, and the log of the commands they were sent.
Imports System.Net
Imports System.Text
Imports MQTTnet

''' <summary>
''' A device on the broker. It connects with its will set, takes every message on the topics it
''' subscribes to as a command (logged in Commands, then handed to OnMessage) and, when given an
''' address ("127.0.0.2" or "127.0.0.1:8081"; port 80 when none), answers HTTP there.
''' </summary>
Public MustInherit Class MqttDevice
    Implements IDisposable

    ''' <summary>The commands received, in order, as "&lt;topic&gt; &lt;payload&gt;" or "http &lt;path&gt; &lt;body&gt;".</summary>
    Public ReadOnly Commands As New List(Of String)
    ''' <summary>Raised after a command has changed the device, with its state as JSON.</summary>
    Public Event Changed(sender As Object, sState As String)

    Private ReadOnly oClient As MQTTnet.Client.ClientSetup
    Private oHttp As HttpListener

    Protected Sub New(sBroker As String, iBrokerPort As Integer, sClientId As String, sWillTopic As String, sWillPayload As String)
        oClient = New MQTTnet.Client.ClientSetup(sBroker, iBrokerPort, False, Nothing, Nothing, System.Security.Authentication.SslProtocols.None, MQTTnet.Formatter.MqttProtocolVersion.V311, Nothing)
        AddHandler oClient.MqttMsgPublishReceived, AddressOf Received
        Dim bCode As Byte = oClient.Connect(sClientId, "", "", True, 0, sWillTopic <> "", sWillTopic, sWillPayload, True, 60)
        If bCode <> 0 Then Throw New InvalidOperationException(sClientId & ": broker refused the connection (" & bCode & ")")
    End Sub

    ''' <summary>The device's state as JSON, for the log and the Changed event.</summary>
    Public MustOverride Function State() As String

    ''' <summary>One message on a subscribed topic; True when it changed the device.</summary>
    Protected MustOverride Function OnMessage(sTopic As String, sPayload As String) As Boolean

    ''' <summary>One HTTP request (path without query, query values, body); Nothing answers 404.</summary>
    Protected Overridable Function OnHttp(sMethod As String, sPath As String, dQuery As Dictionary(Of String, String), sBody As String) As String
        Return Nothing
    End Function

    Protected Sub Subscribe(ParamArray aTopics As String())
        oClient.Subscribe(aTopics, New Byte(aTopics.Length - 1) {})
    End Sub

    Protected Sub Publish(sTopic As String, sPayload As String, Optional bRetain As Boolean = False)
        oClient.Publish(sTopic, sPayload, 0, bRetain)
    End Sub

    Private Sub Received(sender As Object, e As MqttApplicationMessage)
        Dim sPayload As String = Encoding.UTF8.GetString(If(e.Payload, New Byte() {}))
        Dim bChanged As Boolean
        SyncLock Commands
            Commands.Add(e.Topic & " " & sPayload)
            bChanged = OnMessage(e.Topic, sPayload)
        End SyncLock
        If bChanged Then RaiseEvent Changed(Me, State())
    End Sub

    Protected Sub ServeHttp(sAddress As String)
        oHttp = New HttpListener
        oHttp.Prefixes.Add("http://" & If(sAddress.Contains(":"), sAddress, sAddress & ":80") & "/")
        oHttp.Start()
        Dim oThread As New Threading.Thread(Sub()
                                                While oHttp.IsListening
                                                    Dim oContext As HttpListenerContext
                                                    Try
                                                        oContext = oHttp.GetContext()
                                                    Catch
                                                        Exit While
                                                    End Try
                                                    Threading.ThreadPool.QueueUserWorkItem(Sub() Answer(oContext))
                                                End While
                                            End Sub) With {.IsBackground = True}
        oThread.Start()
    End Sub

    Private Sub Answer(oContext As HttpListenerContext)
        Try
            Dim sBody As String = ""
            If oContext.Request.HasEntityBody Then
                Using oReader As New IO.StreamReader(oContext.Request.InputStream, Encoding.UTF8)
                    sBody = oReader.ReadToEnd()
                End Using
            End If
            Dim dQuery As New Dictionary(Of String, String)
            Dim sQuery As String = oContext.Request.Url.Query.TrimStart("?"c)
            For Each sPair As String In sQuery.Split("&"c)
                If sPair = "" Then Continue For
                Dim i As Integer = sPair.IndexOf("="c)
                If i < 0 Then dQuery(Uri.UnescapeDataString(sPair)) = "" Else dQuery(Uri.UnescapeDataString(sPair.Substring(0, i))) = Uri.UnescapeDataString(sPair.Substring(i + 1))
            Next
            Dim sPath As String = oContext.Request.Url.AbsolutePath
            Dim sReply As String
            SyncLock Commands
                Commands.Add("http " & oContext.Request.HttpMethod & " " & sPath & If(sQuery = "", "", "?" & Uri.UnescapeDataString(sQuery)) & If(sBody = "", "", " " & sBody))
                sReply = OnHttp(oContext.Request.HttpMethod, sPath, dQuery, sBody)
            End SyncLock
            oContext.Response.StatusCode = If(sReply Is Nothing, 404, 200)
            oContext.Response.ContentType = "application/json"
            Dim aReply() As Byte = Encoding.UTF8.GetBytes(If(sReply, ""))
            oContext.Response.ContentLength64 = aReply.Length
            oContext.Response.OutputStream.Write(aReply, 0, aReply.Length)
            oContext.Response.Close()
        Catch
        End Try
    End Sub

    ''' <summary>"on", "true", "1" as True, "off", "false", "0" as False; "toggle" flips bNow.</summary>
    Protected Shared Function OnOff(sValue As String, bNow As Boolean) As Boolean
        Select Case sValue.Trim(""""c).ToLower
            Case "on", "true", "1" : Return True
            Case "off", "false", "0" : Return False
            Case "toggle" : Return Not bNow
            Case Else : Return bNow
        End Select
    End Function

    Protected Shared Function Lower(b As Boolean) As String
        Return b.ToString.ToLower
    End Function

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Try
            oClient.Disconnect()
        Catch
        End Try
        If oHttp IsNot Nothing Then oHttp.Close()
    End Sub

End Class
