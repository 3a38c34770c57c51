Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls

''' <summary>
''' A WLED light reached through its "wled/&lt;name&gt;" topic on a broker. The light publishes
''' brightness on /g, the primary colour on /c and its state as XML on /v; it takes ON, OFF or a
''' brightness on its own topic, "#RRGGBB" on /col and JSON on /api. Segments, effects, palettes,
''' scrolling text and playlists use the JSON API over HTTP when the Local page knows the light's
''' IP (WLEDIPDictionary), and /api otherwise. Sources are "wled/&lt;name&gt;/&lt;node&gt;:&lt;key&gt;",
''' segment sources "wled/&lt;name&gt;/&lt;index&gt;/&lt;node&gt;:&lt;key&gt;" for the segment of that
''' id (segment 0 is the light itself).
''' </summary>
Public Class WLED

    Private ReadOnly sTopic As String
    Private ReadOnly iBroker As Integer
    ''' <summary>
    ''' The controller topic "wled/&lt;name&gt;", the parent device's key.
    ''' </summary>
    Private ReadOnly sWLED As String = ""
    ''' <summary>
    ''' The level after the controller topic: g, c, v, status, col, api or a segment index.
    ''' </summary>
    Private ReadOnly sNode As String = ""

    ''' <summary>
    ''' The WLED effect that scrolls the segment's name.
    ''' </summary>
    Private Const SCROLLINGTEXTEFFECT As Integer = 122

    Public Sub New(ByVal topic As String, ByVal broker As Integer)
        sTopic = topic
        iBroker = broker
        Dim arrTopic() As String = topic.Split("/"c)
        If arrTopic.Length >= 2 Then sWLED = arrTopic(0) & "/" & arrTopic(1)
        If arrTopic.Length >= 3 Then sNode = arrTopic(2)
    End Sub

    ''' <summary>
    ''' Returns True when the command was handled here, so the generic device command is not sent.
    ''' On, off, brightness and colour of the whole light go out as generic commands on its topics.
    ''' </summary>
    Public Function WLEDCommand(ByVal iRef As Integer, ByVal sCommand As String) As Boolean
        Try
            Dim oMQTT As New MqttReport
            If Not MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT) Then Return False
            Dim arrTopic() As String = sTopic.Split("/"c)
            Dim sElement As String = arrTopic(arrTopic.Length - 1)
            ' A list command comes as the label of the chosen entry; its number is the entry's value.
            Dim sValue As String = sCommand
            If oMQTT.GetVGP.ContainsKey(sCommand) Then sValue = oMQTT.GetVGP(sCommand).HSValue.ToString
            Dim sSegment As String = ""
            If arrTopic.Length = 4 AndAlso IsNumeric(arrTopic(2)) Then sSegment = """id"":" & CInt(arrTopic(2)).ToString & ","

            Dim sSet As String
            Select Case sElement
                Case "Playlist"
                    SendWLEDPlaylist(sCommand)
                    Return True
                Case "ScrollingText"
                    sSet = """fx"":" & SCROLLINGTEXTEFFECT.ToString & ",""n"":" & Newtonsoft.Json.JsonConvert.ToString(sCommand)
                Case "v:ps"
                    SendJSON("{""ps"":" & sValue & "}")
                    Return True
                Case "v:fx", "v:sx", "v:ix"
                    sSet = """" & sElement.Substring(2) & """:" & sValue
                Case "v:fp"
                    sSet = """pal"":" & sValue
                Case "v:st", "g:OffOn"
                    If sSegment = "" Then Return False
                    sSet = """on"":" & If(sCommand.ToUpper = "ON" OrElse sValue = "1", "true", "false")
                Case "g:Brightness"
                    If sSegment = "" Then Return False
                    sSet = """bri"":" & sValue
                Case "c:RRGGBB"
                    If sSegment = "" Then Return False
                    Dim sHex As String = sCommand.Replace("#", "")
                    If sHex.Length < 6 Then Return False
                    sSet = """col"":[[" & Convert.ToInt32(sHex.Substring(0, 2), 16).ToString & "," & Convert.ToInt32(sHex.Substring(2, 2), 16).ToString & "," & Convert.ToInt32(sHex.Substring(4, 2), 16).ToString & "]]"
                Case Else
                    Return False
            End Select
            ' Without a segment the change goes to the selected segments.
            If sSegment = "" Then
                SendJSON("{""seg"":{" & sSet & "}}")
            Else
                SendJSON("{""seg"":[{" & sSegment & sSet & "}]}")
            End If
            Return True
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "WLEDCommand " & sTopic & "=" & sCommand, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the payload was handled here. The first message of a light creates its
    ''' parent and devices; every /g, /c and /v message updates them. The light's own command
    ''' topics and its status are claimed too, so they make no generic devices.
    ''' </summary>
    Public Function ProcessPayload(ByVal sPayload As String) As Boolean
        If sWLED = "" Then Return False
        Select Case sNode
            Case "g", "c", "v"
            Case "", "col", "api", "status"
                Return True
            Case Else
                Return False
        End Select
        Try
            Dim iParent As Integer
            If Not ParentDictionary.TryGetValue(sWLED, iParent) Then
                hsWritelog(PLUGIN_DEBUG, "New WLED " & sWLED)
                iParent = NewParent(sWLED)
                NewFeature("g:OffOn", sWLED, StatusTypes.Button, {"OFF", "ON"})
                NewFeature("g:Brightness", sWLED, StatusTypes.Slider, Nothing)
                Dim oColor As New WLED(sWLED & "/c:RRGGBB", iBroker)
                oColor.HandleColor()
                For Each sKey As String In {"v:fx", "v:fp"}
                    NewFeature(sKey, sWLED & "/api", StatusTypes.List, Nothing)
                Next
                NewFeature("v:ps", sWLED & "/api", StatusTypes.Number, Nothing)
                For Each sKey As String In {"v:sx", "v:ix"}
                    NewFeature(sKey, sWLED & "/api", StatusTypes.Slider, Nothing)
                Next
                NewFeature("v:pl", "", StatusTypes.StatusOnly, Nothing)
                HandlePlaylist(sWLED)
                HandleScrollingText(sWLED)
            End If

            Select Case sNode
                Case "g"
                    ' Brightness 0 means off.
                    If IsNumeric(sPayload) Then
                        UpdateFeature(sWLED & "/g:OffOn", If(CDbl(sPayload) > 0, "ON", "OFF"))
                        UpdateFeature(sWLED & "/g:Brightness", sPayload)
                    End If
                Case "c"
                    ' "#RRGGBB", or "#WWRRGGBB" when the light has a white channel.
                    Dim sHex As String = sPayload.Replace("#", "")
                    If sHex.Length >= 6 Then UpdateFeature(sWLED & "/c:RRGGBB", "#" & sHex.Substring(sHex.Length - 6).ToUpper)
                Case "v"
                    For Each oMatch As Match In System.Text.RegularExpressions.Regex.Matches(sPayload, "<(\w+)>([^<]*)</\1>")
                        UpdateFeature(sWLED & "/v:" & oMatch.Groups(1).Value, oMatch.Groups(2).Value)
                    Next
                    ' Segments are read back over HTTP, as are the effect and palette names while missing.
                    Dim sIP As String = ""
                    If WLEDIPDictionary.TryGetValue(sWLED, sIP) AndAlso sIP <> "" Then
                        UpdateWLEDSegmentStatus(sWLED, sIP)
                        Dim oFx As New MqttReport
                        Dim oFp As New MqttReport
                        Dim sSegments As String = hs.GetINISetting("WLED", sWLED, "0;", MQTT_INI_FILE).Split(";"c)(0)
                        If MQTTReceiveDictionary.TryGetValue(sWLED & "/v:fx", oFx) AndAlso oFx.GetVGP.Count = 0 Then GetEffects(sIP, sSegments)
                        If MQTTReceiveDictionary.TryGetValue(sWLED & "/v:fp", oFp) AndAlso oFp.GetVGP.Count = 0 Then GetPalette(sIP, sSegments)
                    End If
            End Select
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "WLED ProcessPayload " & sTopic & "=" & sPayload, ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Sends the playlist file &lt;name&gt;.wled of the data folder to the light, and shows its name
    ''' on the light's playlist device.
    ''' </summary>
    Public Sub SendWLEDPlaylist(ByVal sPlaylist As String)
        Try
            Dim sFileName As String = gDataPath & sPlaylist & ".wled"
            If Not File.Exists(sFileName) Then
                hsWritelog(PLUGIN_NAME, "WLED playlist file " & sFileName & " not found")
                Exit Sub
            End If
            Dim sProfile As String
            Using oReader As New StreamReader(sFileName, Encoding.UTF8)
                sProfile = oReader.ReadLine
            End Using
            If sProfile = "" Then Exit Sub
            SendJSON("{""playlist"":" & sProfile & "}")
            Dim oMQTT As New MqttReport
            If MQTTReceiveDictionary.TryGetValue(sWLED & "/Playlist", oMQTT) AndAlso oMQTT.GetVGP.ContainsKey(sPlaylist) Then
                If hs.DoesRefExist(oMQTT.Ref) Then hs.UpdateFeatureValueByRef(oMQTT.Ref, oMQTT.GetVGP(sPlaylist).HSValue)
            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SendWLEDPlaylist " & sPlaylist, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the playlist device of the light, a list of the playlist files, or refreshes its
    ''' list. Nothing is made while there is no playlist file (the list's first entry is blank).
    ''' </summary>
    Public Sub HandlePlaylist(ByVal sWLEDTopic As String)
        Try
            Dim oPlaylists As SortedSet(Of String) = GetPlaylists()
            If oPlaylists Is Nothing OrElse oPlaylists.Count <= 1 Then Exit Sub
            Dim oMQTT As MqttReport = NewFeature(sWLEDTopic & "/Playlist", sWLEDTopic & "/Playlist/set", StatusTypes.List, Nothing)
            If oMQTT Is Nothing Then Exit Sub
            oMQTT.ClearVGP()
            oMQTT.VgpMax = Math.Max(oMQTT.VgpMax, oPlaylists.Count)
            For Each sPlaylist As String In oPlaylists
                If sPlaylist <> "" Then oMQTT.AddVGPNew(sPlaylist, sPlaylist, "")
            Next
            UpdateDeviceProperties(oMQTT, False)
            Database.SaveReceive(oMQTT)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "HandlePlaylist " & sWLEDTopic, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the scrolling-text device of the light or of one segment ("wled/&lt;name&gt;/2"): its
    ''' text box sends the text, shown with the scrolling-text effect.
    ''' </summary>
    Public Sub HandleScrollingText(ByVal sWLEDTopic As String)
        Try
            Dim sSource As String = sWLEDTopic & "/ScrollingText"
            Dim bNew As Boolean = Not MQTTReceiveDictionary.ContainsKey(sSource)
            Dim oMQTT As MqttReport = NewFeature(sSource, sWLEDTopic & "/api", StatusTypes.Button, Nothing)
            If oMQTT Is Nothing OrElse Not bNew Then Exit Sub
            Dim oControl As New StatusControl(EControlType.TextBoxString)
            oControl.Label = "Text"
            oControl.TargetValue = 0
            hs.AddStatusControlToFeature(oMQTT.Ref, oControl)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "HandleScrollingText " & sWLEDTopic, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Makes the colour device for this "/c:RRGGBB" source, or a new one when its HomeSeer device
    ''' has gone.
    ''' </summary>
    Public Sub HandleColor()
        Try
            Dim oMQTT As New MqttReport
            If MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT) AndAlso oMQTT.Ref <> -1 AndAlso Not hs.DoesRefExist(oMQTT.Ref) Then
                If MQTTReceiveRefDictionary.ContainsKey(oMQTT.Ref) Then MQTTReceiveRefDictionary.Remove(oMQTT.Ref)
                MQTTReceiveDictionaryRemove(sTopic)
            End If
            NewFeature(sTopic, sWLED & "/col", StatusTypes.ColorPicker, Nothing)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "HandleColor " & sTopic, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Makes the device of one segment source "wled/&lt;name&gt;/&lt;index&gt;/&lt;element&gt;".
    ''' </summary>
    Public Sub CreateSegment()
        Try
            Dim arrTopic() As String = sTopic.Split("/"c)
            If arrTopic.Length <> 4 Then Exit Sub
            Dim sIP As String = ""
            Dim oMQTT As New MqttReport
            If MQTTReceiveDictionary.TryGetValue(sTopic, oMQTT) Then
                If MQTTReceiveRefDictionary.ContainsKey(oMQTT.Ref) Then MQTTReceiveRefDictionary.Remove(oMQTT.Ref)
                MQTTReceiveDictionaryRemove(sTopic)
            End If
            Select Case arrTopic(3)
                Case "c:RRGGBB"
                    NewFeature(sTopic, sWLED & "/api", StatusTypes.ColorPicker, Nothing)
                Case "v:st"
                    NewFeature(sTopic, sWLED & "/api", StatusTypes.Button, {"OFF", "ON"})
                Case "v:fx"
                    NewFeature(sTopic, sWLED & "/api", StatusTypes.List, Nothing)
                    If WLEDIPDictionary.TryGetValue(sWLED, sIP) AndAlso sIP <> "" Then GetEffects(sIP, arrTopic(2))
                Case Else
                    NewFeature(sTopic, sWLED & "/api", StatusTypes.Slider, Nothing)
            End Select
            If arrTopic(3) = "v:fx" Then HandleScrollingText(sWLED & "/" & arrTopic(2))
            ' The last element of a segment reads the segments back.
            If arrTopic(3) = "v:st" AndAlso WLEDIPDictionary.TryGetValue(sWLED, sIP) AndAlso sIP <> "" Then UpdateWLEDSegmentStatus(sWLED, sIP)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "CreateSegment " & sTopic, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the effect names from the light and makes them the choices of the effect devices of
    ''' the light and of its segments 1 to sSegments.
    ''' </summary>
    Public Sub GetEffects(ByVal sIP As String, ByVal sSegments As String)
        SetList(sIP, "/json/effects", "v:fx", sSegments)
    End Sub

    ''' <summary>
    ''' Reads the palette names from the light for its palette device.
    ''' </summary>
    Public Sub GetPalette(ByVal sIP As String, ByVal sSegments As String)
        SetList(sIP, "/json/palettes", "v:fp", "0")
    End Sub

    Private Sub SetList(ByVal sIP As String, ByVal sPath As String, ByVal sKey As String, ByVal sSegments As String)
        Try
            Dim oConnector As New RestConnector()
            Dim sResponse As String = oConnector.SubmitGet("http://" & sIP & sPath, "")
            If sResponse = "" OrElse Not sResponse.TrimStart.StartsWith("[") Then Exit Sub
            Dim aNames() As String = Newtonsoft.Json.JsonConvert.DeserializeObject(Of String())(sResponse)
            Dim lSources As New List(Of String) From {sWLED & "/" & sKey}
            If IsNumeric(sSegments) Then
                For i As Integer = 1 To CInt(sSegments)
                    lSources.Add(sWLED & "/" & i.ToString & "/" & sKey)
                Next
            End If
            For Each sSource As String In lSources
                Dim oMQTT As New MqttReport
                If MQTTReceiveDictionary.TryGetValue(sSource, oMQTT) Then
                    oMQTT.ClearVGP()
                    oMQTT.VgpMax = Math.Max(oMQTT.VgpMax, aNames.Length)
                    For i As Integer = 0 To aNames.Length - 1
                        ' Names such as "RSVD" or "-" stand for unused slots and repeat.
                        If Not oMQTT.GetVGP.ContainsKey(aNames(i)) Then oMQTT.AddVGP(New VGPItem With {.MQTTKey = aNames(i), .HSStatus = aNames(i), .HSValue = i})
                    Next
                    UpdateDeviceProperties(oMQTT, False)
                    Database.SaveReceive(oMQTT)
                End If
            Next
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "WLED " & sPath & " " & sIP, ex)
        End Try
    End Sub

    ''' <summary>
    ''' The device of sKey (an element of the light, or a full source when it holds a "/"), made
    ''' under the light's parent when it is missing. Controls publish to sCommandTopic.
    ''' </summary>
    Private Function NewFeature(ByVal sKey As String, ByVal sCommandTopic As String, ByVal eType As StatusTypes, ByVal aStates() As String) As MqttReport
        Dim sSource As String = If(sKey.Contains("/"), sKey, sWLED & "/" & sKey)
        Dim oMQTT As New MqttReport
        If MQTTReceiveDictionary.TryGetValue(sSource, oMQTT) Then Return oMQTT
        Dim iParent As Integer
        If Not ParentDictionary.TryGetValue(sWLED, iParent) Then iParent = NewParent(sWLED)
        Dim sName As String = sSource.Substring(sWLED.Length + 1)
        oMQTT = New MqttReport
        With oMQTT
            .Init()
            .Source = sSource
            .Topic = sCommandTopic
            .Template = ""
            .Broker = iBroker
            .Accept = True
            .PluginDevice = 1
            .StatusType = eType
            If aStates IsNot Nothing Then
                For Each sState As String In aStates
                    .AddVGPNew(sState, sState, "")
                Next
            End If
            .Ref = UseNextVirtualDevice(sWLED.Replace("/", "-") & "-" & sName, sSource, sName, iParent, False)
            .Misc = DEFAULTMISC Or EnumMisc.ShowValues
            MQTTReceiveDictionaryAdd(sSource, oMQTT)
            AddToMQTTRefDictionary(.Ref, sSource)
            If sCommandTopic <> "" Then AddToMQTTSendTopicList(sCommandTopic)
            Database.SaveReceive(oMQTT)
            UpdateDeviceProperties(oMQTT, False)
        End With
        Return oMQTT
    End Function

    Private Sub UpdateFeature(ByVal sSource As String, ByVal sPayload As String)
        Dim oMQTT As New MqttReport
        If Not MQTTReceiveDictionary.TryGetValue(sSource, oMQTT) Then Exit Sub
        oMQTT.Payload = sPayload
        oMQTT.IsDirty = True
        oMQTT.LastDate = Now
        If Not oMQTT.Accept OrElse Not hs.DoesRefExist(oMQTT.Ref) Then Exit Sub
        If oMQTT.GetVGP.ContainsKey(sPayload) Then
            hs.UpdateFeatureValueByRef(oMQTT.Ref, oMQTT.GetVGP(sPayload).HSValue)
        ElseIf oMQTT.StatusType = StatusTypes.List AndAlso IsNumeric(sPayload) Then
            hs.UpdateFeatureValueByRef(oMQTT.Ref, CDbl(sPayload))
        Else
            SetDeviceValueString(oMQTT)
        End If
    End Sub

    ''' <summary>
    ''' JSON for the light's state: posted to /json/state when its IP is known, the segments read
    ''' back after; published on its /api topic otherwise.
    ''' </summary>
    Private Sub SendJSON(ByVal sJSON As String)
        Dim sIP As String = ""
        If WLEDIPDictionary.TryGetValue(sWLED, sIP) AndAlso sIP <> "" Then
            Dim oConnector As New RestConnector()
            oConnector.SubmitPost("http://" & sIP & "/json/state", sJSON)
            UpdateWLEDSegmentStatus(sWLED, sIP)
        ElseIf iBroker < oMQTTClient.Length AndAlso oMQTTClient(iBroker) IsNot Nothing Then
            oMQTTClient(iBroker).Publish(sWLED & "/api", sJSON, gDefaultQOS, False)
            StatPublish(sWLED & "/api", sJSON, False)
        End If
        hsWritelog(PLUGIN_DEBUG, "WLED " & sWLED & " " & sJSON)
    End Sub

End Class
