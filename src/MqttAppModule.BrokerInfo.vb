Imports System.Web
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports System.Net
Imports System.Net.Mail
Imports System.ServiceProcess
Imports System.Management
Imports System.Net.NetworkInformation
Imports System.IO
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls

Partial Module MqttAppModule
#Region "Constants and Variables"

#End Region

    Public Sub GetBrokerInfo() 'Add to standard code, except for GETCUSTOMBROKER and HostAlias

        Dim sTMB As String, aTMB() As String, iTMBMax As Object

        ' Quotes are stripped here and added back on every save.
        sTMB = hs.GetINISetting("General", MQTT_BROKER, "", MQTT_INI_FILE).Replace(Chr(34), "") 'ensure delimitor is semicolon only
        If sTMB = "" Then
            ReDim aTMB(0) : aTMB(0) = ""
        Else
            aTMB = sTMB.Split(";") '
            iTMBMax = aTMB.Length - 1 ''adjust for base zero
            Dim lx As Integer = 0
            ' Blank entries are shifted out and the shorter list is saved back, so "a;;b" becomes
            ' "a;b". If every entry is blank, a single blank entry is left.
            Do While lx <= iTMBMax
                If aTMB(lx) = "" Then 'compress out blank entries
                    If lx < iTMBMax Then
                        For nx As Integer = lx To (iTMBMax - 1)
                            aTMB(nx) = aTMB(nx + 1)
                        Next
                    End If
                    If iTMBMax > 0 Then
                        iTMBMax = iTMBMax - 1
                        ReDim Preserve aTMB(iTMBMax) 'reset the size of the array see Preserve docs.
                        hs.SaveINISetting("General", MQTT_BROKER, Chr(34) & Join(aTMB, ";") & Chr(34), MQTT_INI_FILE)
                    Else 'exit since we have no Brokers any more
                        Exit Do
                    End If
                Else
                    lx += 1
                End If
            Loop
        End If

        Dim irem As Integer = aTMB.Length - 1
        ' aStr and aDfl are parallel arrays, and the Select Case below matches on their index, so
        ' all three must be reordered together.
        Dim aStr As String() = {MQTTBROKERCLIENTCERTPW, MQTTBROKERPASSWORD, MQTTBROKERUSERNAME, MQTTBROKERPORT, MQTTCLIENTID, MQTTBROKERCACERT, MQTTBROKERCLIENTCERT, MQTTLWTTOPIC, MQTTBROKERSSL, MQTT_BROKER, MQTTBROKERPROTOCOL}
        Dim aDfl As String() = {"", "", "", "1883", PLUGIN_NAME & " on " & System.Net.Dns.GetHostName(), "", "", System.Net.Dns.GetHostName() & "/" & PLUGIN_NAME & "/LWT", "0", "", "0"}
        Dim aTmp() As String

        ReDim gMQTTBroker(irem), gMQTTBrokerSSL(irem), gMQTTBrokerProtocol(irem), gMQTTBrokerCaCert(irem), gMQTTBrokerClientCert(irem), gMQTTBrokerClientCertPW(irem)
        ' ReDim clears gConnectToBroker to False for every broker.
        ReDim gMQTTBrokerPassword(irem), gMQTTBrokerPort(irem), gMQTTClientID(irem), gMQTTBrokerUsername(irem), gLWTTopic(irem), gConnectToBroker(irem)
        ' i2 keeps the last broker index because irem is reused as the inner loop variable.
        Dim i2 As Integer = irem, jx As Integer

        For jx = 0 To aStr.Length - 1
            sTMB = hs.GetINISetting("General", aStr(jx), aDfl(jx), MQTT_INI_FILE).Replace(Chr(34), "")
            ' The first two keys in aStr, the client certificate password and the broker password,
            ' are stored encrypted, so this positional test depends on the order of aStr.
            If jx < 2 Then sTMB = hsCommon.DeCryptVBS(sTMB, MQTT)

            'transform the string data into the aTmp indexed array
            If (sTMB Is Nothing) OrElse (sTMB.Replace(";", "") = "") Then
                ReDim aTmp(0) : aTmp(0) = ""
            Else
                aTmp = sTMB.Split(";")
            End If

            'now have semicolon delimited fields loaded into aTmp(x) so loop through them for each Broker
            If aTmp.Length <= irem Then
                Dim cntr As Integer = aTmp.Length
                ReDim Preserve aTmp(irem)
                For kx As Integer = cntr To irem
                    aTmp(kx) = aTmp(0) 'set to the general value these should all be unique as long as they are not the value of zero
                Next
            End If

            For irem = 0 To i2
                If aTmp(irem) <> "" Then aTmp(irem) = aTmp(irem).Trim
                Select Case jx
                    Case 0 'MQTTBROKERCLIENTCERTPW
                        gMQTTBrokerClientCertPW(irem) = aTmp(irem)
                    Case 1 'MQTTBROKERPASSWORD, 
                        gMQTTBrokerPassword(irem) = aTmp(irem)
                    Case 2 'MQTTBROKERUSERNAME
                        gMQTTBrokerUsername(irem) = aTmp(irem)
                    Case 3 'MQTTBROKERPORT  
                        ' A non-numeric port makes CInt throw here; a blank port uses the default.
                        gMQTTBrokerPort(irem) = CInt(If(aTmp(irem) = "", aDfl(jx), aTmp(irem)))
                    Case 4 'MQTTCLIENTID
                        gMQTTClientID(irem) = aTmp(irem)
                    Case 5 'MQTTBROKERCACERT
                        gMQTTBrokerCaCert(irem) = aTmp(irem)
                    Case 6 'MQTTBROKERCLIENTCERT
                        gMQTTBrokerClientCert(irem) = aTmp(irem)
                    Case 7 'MQTTLWTTOPIC
                        gLWTTopic(irem) = aTmp(irem)
                    Case 8 'MQTTBrokerSSL
                        ' Only broker 0 reads the bare key; other brokers append their index, so
                        ' broker 2 reads "MQTTBrokerSSL2". The semicolon list in aTmp is not used
                        ' for SSL or protocol.
                        sTMB = hs.GetINISetting("General", aStr(jx) & irem.ToString.Replace("0", ""), aDfl(jx), MQTT_INI_FILE).Replace(Chr(34), "")
                        gMQTTBrokerSSL(irem) = CInt(sTMB)
                    Case 9 'MQTT_BROKER
                        gMQTTBroker(irem) = aTmp(irem)
                    Case 10 'MQTTBrokerProtocol
                        sTMB = hs.GetINISetting("General", aStr(jx) & irem.ToString.Replace("0", ""), aDfl(jx), MQTT_INI_FILE).Replace(Chr(34), "")
                        gMQTTBrokerProtocol(irem) = CInt(sTMB)
                End Select
            Next
        Next

        sTMB = hs.GetINISetting("General", MQTTBROKERRETAIN, "0", MQTT_INI_FILE).Replace(Chr(34), "")
        If IsNumeric(sTMB) Then gMQTTBrokerRetain = CInt(sTMB) Else gMQTTBrokerRetain = 0

        ' A retain value of 2 skips adding the local broker.
        If gMQTTBrokerRetain <> 2 Then ' gMQTTBrokerRetain = 2 then use the broker defined value and not HS
            'check internal broker ip and add if missing as first broker
            Dim iwd As Integer = GetInternalBrokerIndex()
            If iwd < 0 Then 'did not find the internal broker address so make it the first element 
                ' The local broker is added only when exactly one broker is listed. It goes into
                ' an empty slot or is appended after the existing broker.
                If gMQTTBroker.Length = 1 Then
                    If gMQTTBroker(0) = "" Then
                        gMQTTBroker(0) = "127.0.0.1" 'make this one the internal
                    Else
                        ReDim Preserve gMQTTBroker(gMQTTBroker.Length)
                        gMQTTBroker(gMQTTBroker.Length - 1) = "127.0.0.1" 'we created a new one so use that
                    End If
                    hs.SaveINISetting("General", MQTT_BROKER, Chr(34) & Join(gMQTTBroker, ";") & Chr(34), MQTT_INI_FILE)
                    GetBrokerInfo() 'reload
                End If
            End If
        End If
    End Sub

    Public Function GetInternalBrokerIndex() As Integer
        Dim bResponded As Boolean = False
        Dim ixk As Integer = -1
        For jx1 As Integer = 0 To gMQTTBroker.Length - 1 'limit broker check to one pass throuch here
            If gMQTTBroker(jx1) = "127.0.0.1" Then
                Return jx1
            End If
        Next
        ' Returns -1 when no broker is 127.0.0.1.
        Return ixk
    End Function

    Public Sub ResetMQTTClient()

        ' gConnectToBroker and gNoSubscribedReported must be at least as long as oMQTTClient.
        For ix As Integer = 0 To oMQTTClient.Length - 1
            Try
                If oMQTTClient(ix) IsNot Nothing Then
                    oMQTTClient(ix).Disconnect()
                End If
            Catch ex As Exception
                ' A failed disconnect is only logged. The client is still cleared and flagged to
                ' reconnect.
                hsCommon.hsWritelogEx(PLUGIN_DEBUG, "ResetMQTTClient " & ix.ToString, ex)
            End Try
            oMQTTClient(ix) = Nothing
            gConnectToBroker(ix) = True
            gNoSubscribedReported(ix) = False
        Next

    End Sub

End Module
