Imports System.Web
Imports Newtonsoft.Json

Partial Public Class Shelly

    Private sType As String
    Private sSubtopic As String
    Private sMode As String
    Private iIndex As Integer
    Private sEndNode As String
    Private sPayload As String
    Private sTopic As String
    Private sFullTopic As String
    Private iBroker As Integer
    Private sShellies As String
    Private iBulbStatus(8) As Integer
    Private iRGBW2Status(5) As Integer
    Private iWhiteStatus(2) As Integer
    Private PayloadList As New Dictionary(Of String, String)
    Private arrTopic() As String
    Private iSequence As Integer = 0
    Private JSONList As New Dictionary(Of String, String)
    Private arrJSONKey() As String
    Private iJSONLevel As Integer
    Private sLWTTopic As String
    Private iUseCase As Integer = 0

    ''' <summary>
    ''' Splits the topic on "/" and treats segment 0 as the root and segment 1 as the device id. For
    ''' example, "shellies/shellyht-ABC123/sensor/temperature" gives type "shellyht", mode "sensor"
    ''' and end node "temperature". A topic with fewer than two segments blanks root, subtopic and
    ''' type and returns early, so mode, end node and the online topic stay unset and no timestamp
    ''' is touched.
    ''' </summary>
    Public Sub New(sSource As String, iBrokerIndex As Integer)
        sTopic = sSource
        iBroker = iBrokerIndex
        arrTopic = sTopic.Split("/")
        If arrTopic.Length < 2 Then
            sShellies = ""
            sSubtopic = ""
            sType = ""
            Return
        End If
        sShellies = arrTopic(0)
        sSubtopic = arrTopic(1)
        ' InStrRev returns the 1-based position of the last dash, so Substring(0, Idx - 1) keeps
        ' everything before it: "shellyplug-s-ABC" yields "shellyplug-s".
        Dim Idx As Integer = InStrRev(sSubtopic, "-")
        'Type consists of characters before the dash
        If Idx > 0 Then
            sType = sSubtopic.Substring(0, Idx - 1)
        Else
            sType = sSubtopic
        End If
        ' With exactly five segments the end node is the fifth; with four it is the fourth, the
        ' same segment that feeds the index; with three it falls back to mode; with two it falls
        ' back to the subtopic.
        If arrTopic.Length > 2 Then
            sMode = arrTopic(2)
            If arrTopic.Length > 3 Then
                'Idx can be a HAP button and "simulated"
                If IsNumeric(arrTopic(3)) Then
                    ' The numeric segment string is converted implicitly to Integer.
                    iIndex = arrTopic(3)
                Else
                    iIndex = 0
                End If
                If arrTopic.Length = 5 Then
                    sEndNode = arrTopic(4)
                Else
                    sEndNode = arrTopic(3)
                End If
            Else
                sEndNode = sMode
            End If
        Else
            sEndNode = sSubtopic
        End If
        'Establish Last Will & Testament topic & update time
        If sSource.EndsWith("online") Then
            sLWTTopic = sSource
            If Not sLWTTopic.StartsWith("shellies") Then
                sLWTTopic = "shellies/" & sSource
            End If
        Else
            sLWTTopic = "shellies/" & sSubtopic & "/online"
        End If
        If ShellyLWTDictionary.ContainsKey(sLWTTopic) Then ShellyLWTDictionary(sLWTTopic) = Now
    End Sub

    ''' <summary>
    ''' Turns a Plus-style message into a JSON object for the rest of the plugin and, when the
    ''' payload carries an IP, queues script setup for that device.
    ''' </summary>
    Public Function ReformatShellyPlus(sOriginalTopic As String, sValueIn As String) As String
        hsWritelog("branelorMQTT Debug", "ShellyPlus " & sOriginalTopic & "|" & sValueIn)
        ' Payloads already containing the plugin name are passed through unchanged.
        If sValueIn.Contains(PLUGIN_NAME) Then Return sValueIn
        Dim sIP As String = GetJSONItem("ip", sValueIn)
        'In case Shelly Plus announces its status, look for IP in that array instead
        If sIP = "" OrElse sIP = "null" Then sIP = GetJSONItem("sta_ip", sValueIn)
        Dim Idx As Integer
        Dim sPayload As String
        If Not sIP = "" AndAlso Not sIP = "null" Then
            'New approach: use MQTT shellyscript.{event} or RPC to consolidate events into one JSON and post to 'event'
            'Just getting the IP addresses, though, because flying BLE approach was deprecated with 0.12
            'Add the device to ShellyScriptDictionary
            Dim sTemp() As String = sOriginalTopic.Split("/")
            ' The first topic segment is the device key; an existing entry is replaced, so a
            ' repeated announcement resets its script state.
            If ShellyModule.ShellyScriptDictionary.ContainsKey(sTemp(0)) Then _
                ShellyModule.ShellyScriptDictionary.Remove(sTemp(0))
            Dim BLUScript As New ShellyModule.BLUScript
            With BLUScript
                .DeviceId = sTemp(0)
                .PutIndex = 0
                .ScriptId = ""
                .Ip = sIP
                .Update = False
                .State = ""
            End With
            ShellyModule.ShellyScriptDictionary.Add(sTemp(0), BLUScript)
            ' ManageScript runs on a pool thread and drains every queued device, not only this
            ' one.
            Threading.ThreadPool.QueueUserWorkItem(Sub() ManageScript())
        End If
        ' iUseCase keeps its previous value when neither "switch" nor "cover" appears.
        If sValueIn.Contains("switch") OrElse sOriginalTopic.Contains("switch") Then
            iUseCase = 1
        ElseIf sOriginalTopic.Contains("cover") OrElse sValueIn.Contains("cover") Then
            iUseCase = 2
        End If
        Idx = InStr(sOriginalTopic, "/status/")
        ' Idx + 7 skips past the 8-character "/status/". Topic "x/status/switch:0" with value
        ' {"id":0} becomes "switch:0":{"id":0}, which is later wrapped in braces.
        If Idx > 0 Then sPayload = """" & sOriginalTopic.Substring(Idx + 7) & """:{" & sValueIn.Substring(1) Else sPayload = sValueIn
        Dim sPayload2 As String = sPayload
        If sPayload.StartsWith("{""src"":") Then
            Idx = InStr(sPayload, "params")
            If Idx > 0 Then
                ' Searches for the first comma after "params", so the first member inside params
                ' is discarded along with everything before it.
                Idx = InStr(Idx + 6, sPayload, ",")
                If Idx > 0 Then
                    ' Takes the text after that comma and drops the final two characters. In
                    ' {"src":"a","params":{"ts":1.5,"switch:0":{"output":true}}}, this gives
                    ' "switch:0":{"output":true}.
                    sPayload2 = sPayload.Substring(Idx, sPayload.Length - Idx - 2)
                    Idx = InStr(sPayload2, "[")
                    If Idx > 0 Then
                        Dim Idx2 As Integer = InStr(Idx, sPayload2, "]")
                        If Idx2 > Idx Then sPayload2 = sPayload2.Substring(0, Idx) & sPayload2.Substring(Idx, Idx2 - Idx - 1) & sPayload2.Substring(Idx2 - 1)
                    End If
                    ' Starts at 1 because each step looks at the previous character. Each
                    ' replacement keeps the length the same, so the indexes stay valid. A colon
                    ' inside a key such as "switch:0" becomes "switch.0", while a colon that
                    ' follows a closing quote stays as a separator.
                    For i As Integer = 1 To sPayload2.Length - 1
                        If sPayload2.Substring(i, 1) = ":" AndAlso sPayload2.Substring(i - 1, 1) <> """" Then sPayload2 = sPayload2.Substring(0, i) & "." & sPayload2.Substring(i + 1)
                    Next
                    sPayload2 = sPayload2.Replace("""pm1.", """switch.")
                End If
            End If
        End If
        ' Fragments built above lack outer braces and are wrapped so the result is always a
        ' complete object.
        If sPayload2.StartsWith("{") Then
            Return sPayload2
        Else
            Return "{" & sPayload2 & "}"
        End If
    End Function

    'Determines if Shelly device has battery inside
    Private Function BatteryOperated() As Boolean
        ' True when the type equals any of the six listed sensor types or shellybutton1.
        If Not (sType <> "shellyht" AndAlso
                sType <> "shellyplusht" AndAlso
                sType <> "shellydw" AndAlso
                sType <> "shellydw2" AndAlso
                sType <> "shellymotionsensor" AndAlso
                sType <> "shellyflood") OrElse
                sType = "shellybutton1" Then Return True
        Return False
    End Function

    ''' <summary>
    ''' For each queued device, makes sure a script named BLU2MQTT exists on it, is loaded with the
    ''' code in arrBLUScript, and is started and enabled, all through the device's HTTP RPC
    ''' interface.
    ''' </summary>
    Public Sub ManageScript()
        Try
            Dim sKeys(ShellyScriptDictionary.Keys.Count - 1) As String
            Dim sSubmit As String, id As String
            Dim iIdx As Integer, iIdx2 As Integer, iIdx3 As Integer
            Dim rc As RestConnector
            Dim sAppend As String

            ' Works on a copy of the keys because entries are removed inside the loop.
            ShellyScriptDictionary.Keys.CopyTo(sKeys, 0)
            For Each sDeviceId As String In sKeys
                Dim BLUScript As BLUScript = ShellyScriptDictionary(sDeviceId)
                ' The entry is removed before any network call, so a device that fails is not
                ' retried unless it is queued again.
                ShellyScriptDictionary.Remove(sDeviceId)
                rc = New RestConnector
                Dim rpcPage As String = "http://" & BLUScript.Ip & "/rpc"
                sSubmit = rc.SubmitGet(rpcPage & "/Script.List", "")
                'Check for newly activated devices
                If Not sSubmit = "" Then
                    ' A "(401)" in the response text means the device refused the request, and the
                    ' device is skipped.
                    If sSubmit.Contains("(401)") Then
                        hsWritelog("branelorMQTT Debug", "Not authorized to configure bluetooth gateway at " & BLUScript.Ip)
                    Else
                        iIdx = InStr(sSubmit, "BLU2MQTT")
                        id = ""
                        'Check whether BLU2MQTT already exists
                        If iIdx = 0 Then
                            'Create script
                            sSubmit = rc.SubmitGet(rpcPage & "/Script.Create?name=BLU2MQTT", "")
                            id = GetJSONItem("id", sSubmit)
                        Else
                            'Find the script id and check whether it is running
                            iIdx2 = InStrRev(sSubmit, ",", iIdx)
                            If iIdx2 > 0 Then
                                iIdx3 = InStrRev(sSubmit, ":", iIdx2)
                                If iIdx3 > 0 Then
                                    id = sSubmit.Substring(iIdx3, iIdx2 - iIdx3 - 1)
                                    'Test whether the script is running
                                    iIdx = InStr(iIdx, sSubmit, "running")
                                    ' "running" plus a quote and a colon is 8 characters past
                                    ' iIdx, so this reads the first letter of the value; "f" means
                                    ' the script is stopped.
                                    If iIdx > 0 AndAlso sSubmit.Substring(iIdx + 8, 1) = "f" Then BLUScript.Update = True
                                    If Not BLUScript.Update Then
                                        sSubmit = rc.SubmitGet(rpcPage & "/Script.SetConfig?id=" & id & "&config={""enable"":true}", "")
                                        ' A script that is already running is only enabled; its
                                        ' code is not uploaded again.
                                        Continue For
                                    Else
                                        sSubmit = rc.SubmitGet(rpcPage & "/Script.Stop?id=" & id, "")
                                    End If
                                End If
                            Else
                                hsWritelog("branelorMQTT Debug", "ShellyManageScript unable to find script Id " & sSubmit)
                                ' Ends the whole run; devices not yet reached stay in the
                                ' dictionary.
                                Exit Sub
                            End If
                        End If
                        ' The first chunk is sent with append false to replace the existing code,
                        ' and later chunks are appended. Chunks are inserted into the JSON text as
                        ' they are, so they must already be escaped for a JSON string.
                        sAppend = "false"
                        For sg As Integer = 0 To arrBLUScript.Length - 1
                            sSubmit = rc.SubmitPost(rpcPage & "/Script.PutCode",
                                    "{""id"":" & id & ",""append"":" & sAppend & ",""code"":""" & arrBLUScript(sg) & """}", Nothing)
                            sAppend = "true"
                        Next
                        ' Started only after every chunk has been uploaded.
                        sSubmit = rc.SubmitGet(rpcPage & "/Script.Start?id=" & id, "")
                        sSubmit = rc.SubmitGet(rpcPage & "/Script.SetConfig?id=" & id & "&config={""enable"":true}", "")
                    End If
                End If
            Next
        Catch ex As Exception
            ' Any exception is logged and ends processing of the remaining devices.
            hsWritelogEx("branelorMQTT Debug", "ShellyManageScript", ex)
        End Try
    End Sub

End Class
