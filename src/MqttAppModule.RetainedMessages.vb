' Loads the broker's retained MQTT messages from a JSON file under the data path, or deletes that
' file when retention is off, and maps a numeric setting to an SslProtocols value.
Imports System.IO
Imports MQTTnet.Protocol
Imports MQTTnet.Formatter
Imports MQTTnet.Packets
Imports MQTTnet.Implementations
Imports MQTTnet.Diagnostics
Imports MQTTnet.Exceptions
Imports MQTTnet.Server
Imports MQTTnet
Imports MQTTnet.Client
Imports System.Collections.Generic
Imports System.Security.Authentication
Imports WebSocketSharp.Server
Imports WebSocketSharp
Imports Newtonsoft.Json

Partial Module MqttAppModule

    Public Sub MqttGetRetainedMessages(sender As Object, eventArg As LoadingRetainedMessagesEventArgs)
        Dim lstMessages As List(Of MQTTnet.MqttApplicationMessage)

        ' Only the value 1 enables retention; any other value yields an empty list and removes the
        ' saved file, so previously retained messages are discarded.
        If gMQTTBrokerRetain = 1 Then
            If IO.File.Exists(gDataPath & RETAINFILENAME) Then
                'load file 
                Dim thtm = IO.File.ReadAllText(gDataPath & RETAINFILENAME)
                lstMessages = JsonConvert.DeserializeObject(Of List(Of MqttApplicationMessage))(thtm)
            Else
                lstMessages = New List(Of MqttApplicationMessage)
            End If
        Else
            lstMessages = New List(Of MqttApplicationMessage)
            If IO.File.Exists(gDataPath & RETAINFILENAME) Then
                IO.File.Delete(gDataPath & RETAINFILENAME)
            End If
        End If

        'will accept new retained messages
        gMQTTInternalBroker.RetainedAvailable = True

        ' The event args carry the chosen list back to the server as its initial retained set.
        eventArg.LoadedRetainedMessages = lstMessages

    End Sub

    ''' <summary>
    ''' Numbers outside 1 to 4 fall back to SslProtocols.None; for example, 4 gives Tls12.
    ''' </summary>
    Private Function GetSSL(iSSL As Integer)

        Select Case iSSL
            Case 1
                Return SslProtocols.Ssl3
            Case 2
                Return SslProtocols.Tls
            Case 3
                Return SslProtocols.Tls11
            Case 4
                Return SslProtocols.Tls12
            Case Else
                Return SslProtocols.None
        End Select

    End Function

End Module
