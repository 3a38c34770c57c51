' Removes receive topics together with their database rows, devices and derived Tasmota entries,
' publishes publication lists over MQTT or HTTP, and sends text or JPEG images to signs as a
' series of MQTT messages. RemoveObsolete collects matching keys from MQTTReceiveDictionary and
' hands them to ObsoleteList; each of the two pushes a -39 marker on gReceiveProtected and resets
' MQTTReceiveDictionaryLock. ObsoleteList pops its own marker and sets the lock, and
' RemoveObsolete pops the other marker after ObsoleteList returns. HTTP topics run from
' PublishPublist to SendURL to SendToURL, and SendURL feeds the HTTP response back through
' ProcessReceivedMessage as if it had arrived on broker 0. For image signs, SendToSign first calls
' MakeThumbnail, which writes the JPEG file that SendToSign then reads back in chunks.
Imports System.Text
Imports System.Threading
Imports System.Drawing.Imaging
Imports MQTTnet
Imports MQTTnet.Client
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices


Partial Friend Module MqttAppModule

    ''' <summary>
    ''' Works in three passes. It scans MQTTReceiveDictionary for matching keys and trims parent
    ''' ElevateKeys lists, then ObsoleteList deletes the rows, devices and entries, and finally
    ''' matching TasmotaDictionary entries are cleared. An empty topic returns before anything is
    ''' locked or changed.
    ''' </summary>
    Public Sub RemoveObsolete(ByVal sTopic As String, ByVal bOnlyUnassociated As Boolean, ByVal bUseLike As Boolean)
        If sTopic = "" Then Exit Sub
        Dim oDeleteList As New List(Of String)
        ' The marker pushed here is popped further down, after ObsoleteList has popped its own
        ' marker and set the lock again.
        gReceiveProtected.Push(-39)
        MQTTReceiveDictionaryLock.Reset()
        Try
            For Each oEntry In MQTTReceiveDictionary
                Dim sEntry As String = oEntry.Key
                ' A topic also takes the levels and the keys under it: "a/b" removes "a/b/c" and "a/b:x".
                If MqttMatch(sTopic & "/#", sEntry) OrElse (bUseLike AndAlso MqttLike(sTopic, sEntry)) Then
                    ' With bOnlyUnassociated set, entries whose Accept is True are kept, so only
                    ' unaccepted topics are collected. Without it, every match is collected.
                    If Not bOnlyUnassociated OrElse Not oEntry.Value.Accept Then
                        oDeleteList.Add(sEntry)
                        'take care of elevation dictionary links within their association
                        Dim i As Integer = InStr(sEntry, ":")
                        If i > 0 Then
                            ' Only children with Elevate = 1 are unlinked. The parent's
                            ' semicolon-separated ElevateKeys is rebuilt without this key and
                            ' saved. For example, "a/b:x;a/b:y" becomes "a/b:y" when "a/b:x" is
                            ' removed.
                            If oEntry.Value.Elevate = 1 Then
                                Dim sTopic2 As String = sEntry.Substring(0, i - 1)    'parent topic
                                Dim oPar As New MqttReport
                                ' TryGetValue replaces oPar with the stored parent, so the edit
                                ' and SaveReceive act on the dictionary's own entry.
                                If MQTTReceiveDictionary.TryGetValue(sTopic2, oPar) Then
                                    Dim ElevateList() As String = oPar.ElevateKeys.Split(";"c)
                                    Dim sElevate As String = ""
                                    For Each sList In ElevateList
                                        If sEntry <> sList Then  'leave all keys except this one that is about to be deleted
                                            If sElevate <> "" Then
                                                sElevate = sElevate & ";"
                                            End If
                                            sElevate = sElevate & sList
                                        End If
                                    Next
                                    oPar.ElevateKeys = sElevate
                                    Database.SaveReceive(oPar)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Catch
        End Try
        Dim sPattern As String
        ' MQTT wildcards become SQL LIKE wildcards. ":#" and "/#" are replaced before a lone "#"
        ' so the separator goes too: "home/#" gives "home%", and "home/+/t" gives "home/%/t".
        ' Only unassociated topics go key by key, so the rows of associated ones stay.
        If Not bOnlyUnassociated AndAlso (sTopic.EndsWith("#") OrElse InStr(sTopic, "+") > 0) Then
            sPattern = sTopic.Replace(":#", "%").Replace("/#", "%").Replace("#", "%").Replace("+", "%")
        Else
            ' An empty pattern makes ObsoleteList delete table rows one key at a time instead of
            ' with a single LIKE.
            sPattern = ""
        End If
        ' This call does the deletion for every collected key, and its outcome also depends on the
        ' pattern chosen above.
        ObsoleteList(oDeleteList, sPattern)
        ' ObsoleteList pops only its own marker; this one goes here.
        If gReceiveProtected.Count > 0 Then gReceiveProtected.Pop()

        'also get all Tasmota type devices that are derived and delete those 
        Dim oTopic() As String = Nothing
        ' The keys are copied into an array first, so TasmotaDictionary.Remove inside the loop
        ' does not change the collection being enumerated. An empty dictionary gives ReDim(-1), an
        ' empty array, and the loop is skipped.
        ReDim oTopic(TasmotaDictionary.Count - 1)
        TasmotaDictionary.Keys.CopyTo(oTopic, 0)

        For Each sT In oTopic
            Dim i As Integer
            ' Each topic has its own Try, so a failure on one Tasmota entry skips only that entry.
            Try
                ' Unlike the first scan, MqttLike is tried here whether or not bUseLike is set.
                If MqttMatch(sTopic & "/#", sT) OrElse MqttLike(sTopic, sT) Then
                    ' Only top-level keys without ":" are cleared on the broker. Publishing an
                    ' empty retained payload on every client removes the broker's retained message
                    ' for that topic.
                    If Not sT.Contains(":") Then
                        'first clear the Tasmota state
                        For i = 0 To oMQTTClient.Length - 1
                            oMQTTClient(i).Publish(sT, "", gDefaultQOS, True)
                        Next
                    End If
                    TasmotaDictionary.Remove(sT)  'remove the TasmotaDictionary item
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Deletes each key's rows in MQTT_VGP, tblTransform and MQTT_MESSAGE, its sign rows, and its
    ''' device if no other source still uses it. It then drops the key from MQTTReceiveDictionary
    ''' and ParentDictionary. Any failure in the key loop is swallowed, but the marker pop and lock
    ''' Set below still run.
    ''' </summary>
    Private Sub ObsoleteList(ByVal oList As List(Of String), Optional ByVal sPattern As String = "")
        Try
            'assumes we already have the receive lock
            gReceiveProtected.Push(-39)
            MQTTReceiveDictionaryLock.Reset()
            ' A non-empty pattern clears all three tables with one LIKE each, and the per-key
            ' deletes inside the loop are skipped.
            Dim bPattern As Boolean = sPattern <> "" 'was item deleted by pattern match?
            Dim sList As String
            If bPattern Then
                ' Single and double quotes in the value are replaced with ^1 and ^2 before the
                ' value is wrapped in single quotes. For example, it's becomes 'it^1s'.
                sList = "'" & Replace(Replace(sPattern, "'", "^1"), """", "^2") & "'"
                Database.ExecuteCommand("DELETE FROM MQTT_VGP WHERE SOURCE Like " & sList)
                Database.ExecuteCommand("DELETE FROM tblTransform WHERE SOURCE Like " & sList)
                Database.ExecuteCommand("DELETE FROM MQTT_MESSAGE WHERE SOURCE Like " & sList)
            End If
            ' Stays True for every DeleteDeviceAndParentLink call made by this method.
            Dim bInit As Boolean = True 'initial call on physical?
            Try
                For Each sKey In oList
                    If Not bPattern Then
                        sList = "'" & Replace(Replace(sKey, "'", "^1"), """", "^2") & "'"
                        Database.ExecuteCommand("DELETE FROM MQTT_VGP WHERE SOURCE =" & sList)
                        Database.ExecuteCommand("DELETE FROM tblTransform WHERE SOURCE =" & sList)
                        Database.ExecuteCommand("DELETE FROM MQTT_MESSAGE WHERE SOURCE =" & sList)
                    End If
                    ' Item needs the key to exist. If it is missing, the exception reaches the
                    ' Catch below and ends the loop, so later keys in the list stay.
                    Dim oEntry = MQTTReceiveDictionary.Item(sKey)
                    ' A Ref of -1 marks an entry without a device, so the sign, device and
                    ' ref-dictionary steps are skipped for it.
                    If oEntry.Ref <> -1 Then
                        Database.ExecuteCommand("DELETE FROM tblSign WHERE Ref =" & oEntry.Ref.ToString)
                        If hs.DoesRefExist(oEntry.Ref) Then
                            'first count how many topic Refs still exist for this device
                            Dim bOKToDelete As Boolean = True
                            Try
                                ' The device is deleted only if no other entry with a different
                                ' Source shares the Ref. The entry being removed is still in the
                                ' dictionary here and matches itself, but its Source is equal. For
                                ' example, two topics on Ref 42 keep device 42 until the second
                                ' topic goes.
                                For Each oCount In MQTTReceiveDictionary.Values
                                    If oCount.Ref = oEntry.Ref Then
                                        If oCount.Source <> oEntry.Source Then
                                            bOKToDelete = False
                                            Exit For
                                        End If
                                    End If
                                Next
                            Catch
                            End Try
                            If bOKToDelete Then
                                DeleteDeviceAndParentLink(oEntry.Ref, bInit)
                            End If
                        End If
                        'also remove device link from MQTTReceiveRefDictionary
                        If MQTTReceiveRefDictionary.ContainsKey(oEntry.Ref) Then
                            RemoveFromMQTTRefDictionary(oEntry.Ref, oEntry.Source)
                        End If
                    End If
                    ' Removal comes after the device check, so the check above still sees this
                    ' entry but never blocks on it.
                    MQTTReceiveDictionary.Remove(sKey)
                    If ParentDictionary.ContainsKey(sKey) Then ParentDictionary.Remove(sKey)
                Next
            Catch
            End Try
            ' Sets the same -39 marker value here before this method's own stack marker is popped
            ' and the lock is set.
            gReceiveProtected2 = -39
            If gReceiveProtected.Count > 0 Then gReceiveProtected.Pop()
            MQTTReceiveDictionaryLock.Set()
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "RemoveObsoleteList", ex)
        End Try
    End Sub

    Public Sub SendURL(ByVal sTopic As String, ByVal sPayload As String)
        Dim sResult As String = SendToURL(sTopic, sPayload, True)
        Dim iSlash As Integer = InStr(sTopic, "/")
        ' InStr is 1-based, so Substring(iSlash) keeps everything after the first slash, dropping
        ' the "POST/" or "GET/" prefix.
        Dim sURL As String = sTopic.Substring(iSlash)
        Dim iType As String = ""
        For Each oURL In HttpURLDictionary.Values
            If sURL.StartsWith(oURL.HttpIPRaw) Then
                If oURL.HttpProtocol = HTTP_POST Then
                    iType = "POST"
                ElseIf oURL.HttpProtocol = HTTP_GET Then
                    iType = "GET"
                Else
                    iType = "PUT"
                End If
                Dim j As Integer = InStr(oURL.HttpIPRaw, "//")
                ' An HttpIPRaw containing "//" ends the search. Without "//", the loop keeps
                ' going, so a later matching entry can still replace the topic.
                If j > 0 Then
                    sTopic = "URL/" & oURL.HttpIPRaw.Substring(j + 1).Replace(":", "-") & "." & iType
                    Exit For
                Else
                    sTopic = "URL/" & oURL.HttpIPRaw.Replace(":", "-") & "." & iType
                End If
            End If
        Next
        ' The response becomes a message from broker 0 and goes through the normal receive path,
        ' so receive topics such as "URL/lamp-8080.POST" can handle it.
        Dim oAppMsg As MQTTnet.MqttApplicationMessage = New MQTTnet.MqttApplicationMessageBuilder().WithTopic(sTopic).WithPayload(sResult).Build()
        Dim oArgs As New ReceiveQueueArgs With {
            .EventArg = oAppMsg,
            .Broker = 0
        }
        ProcessReceivedMessage(oArgs)
    End Sub


    ''' <summary>
    ''' Each entry is "topic=payload", and "\=" escapes an equal sign inside either part. An entry
    ''' without "=" is published with an empty payload. Returns "" on success, or a message for a
    ''' Nothing list or an exception.
    ''' </summary>
    Public Function PublishPublist(ByVal arrPubList() As String) As String
        'this can be called directly initially before the MQTTClients are set up
        'in that case a publish has to be done initially to insure publication
        'lists are sent when a system is booted, reset, the client connects to the broker, 
        'or BRANELOR EnablePublist is run.  
        Try
            hsCommon.hsWritelog(PLUGIN_DEBUG, "PublishPublist Nothing " & (arrPubList Is Nothing).ToString)
            If arrPubList Is Nothing Then
                Return "No items in Publication List file " & gPublistSelect
            End If
            Dim x As Integer
            For Each sPubList In arrPubList
                ' "\=" is replaced by two characters, so positions in sTemp match sPubList and
                ' escaped signs are not taken as the separator. For "a\=b=on", x is 5, the topic
                ' becomes "a=b" and the payload "on".
                Dim sTemp As String = Replace(sPubList, "\=", "||")
                x = InStr(sTemp, "=")
                Dim sPayload As String
                Dim sTopic As String
                If x > 0 Then
                    sPayload = sPubList.Substring(x)
                    sTopic = sPubList.Substring(0, x - 1)
                Else
                    sPayload = ""
                    sTopic = sPubList
                End If
                sTopic = Replace(sTopic, "\=", "=")
                sPayload = Replace(sPayload, "\=", "=")
                hsCommon.hsWritelog(PLUGIN_DEBUG, "PublishPublist Topic=Payload " & sTopic & "=" & sPayload)
                ' HTTP topics bypass the brokers. Every other topic is registered in the send list
                ' and published on every client with the default QOS and retain, and StatPublish
                ' runs once per client.
                If IsHTTP(sTopic) Then
                    SendURL(sTopic, sPayload)
                Else
                    AddToMQTTSendTopicList(sTopic)
                    For x = 0 To oMQTTClient.Length - 1
                        oMQTTClient(x).Publish(sTopic, sPayload, gDefaultQOS, gDefaultRetain)
                        StatPublish(sTopic, sPayload, False)
                    Next
                End If
            Next
            Return ""  'PublishPublist
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_DEBUG, "PublishPublist", ex)
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Prefix checks are case-sensitive, so "url/..." is treated as an MQTT topic.
    ''' </summary>
    Public Function IsHTTP(ByVal sURL As String) As Boolean
        If sURL.StartsWith("URL/") Then Return True
        If sURL.StartsWith("GET/") Then Return True
        If sURL.StartsWith("POST/") Then Return True
        If sURL.StartsWith("PUT/") Then Return True
        Return False
    End Function

    ''' <summary>
    ''' "POST/" is five characters and "URL/", "GET/" and "PUT/" are four, so the Substring calls
    ''' leave the bare URL. A "URL/" prefix gives type -1.
    ''' </summary>
    Private Function SendToURL(ByVal sURLin As String, ByVal sPayload As String, Optional ByVal bReturnResult As Boolean = False) As String
        'we get a message sent to a URL send it and return result
        Dim iType As Integer
        Dim sURL As String
        If sURLin.StartsWith("POST/") Then
            iType = HTTP_POST
            sURL = sURLin.Substring(5)
        Else
            sURL = sURLin.Substring(4)
            If sURLin.StartsWith("GET/") Then
                iType = HTTP_GET
            ElseIf sURLin.StartsWith("PUT/") Then
                iType = HTTP_PUT
            Else
                iType = -1
            End If
        End If
        'see if this URL is in the HTTP collection
        For Each oURL In HttpURLDictionary
            Dim sIP As String = oURL.Value.HttpIP
            Dim sIPRaw As String
            Dim i As Integer = InStr(sIP, "//")
            If i > 0 Then
                sIPRaw = sIP.Substring(i + 1)
            Else
                sIPRaw = sIP
            End If
            sIPRaw = sIPRaw.Replace(":", "-")
            Dim sResult As String = ""
            ' The first HttpURLDictionary entry whose HttpIP prefixes the URL handles the send and
            ' returns. If "URL/" plus the host with ":" changed to "-" is a receive topic, the
            ' payload is expanded and the response is requested as asked. Otherwise the raw
            ' payload is sent without asking for a result.
            If sURL.StartsWith(sIP) Then
                Dim oResult As New MqttReport
                If MQTTReceiveDictionary.TryGetValue("URL/" & sIPRaw, oResult) Then
                    sResult = oURL.Value.SendText(ExpandedPayload(sPayload, oResult, "", 0, sPayload), sURL, iType, bReturnResult)
                Else
                    sResult = oURL.Value.SendText(sPayload, sURL, iType, False)
                End If
                Return sResult
            End If
        Next
        'If we get here, no entry is in the HttpURLDictionary
        Dim ohttpURL As New HttpURL
        ohttpURL.HttpIPRaw = sURL
        ' Only this fallback turns type -1 into POST. The dictionary path above passes -1 on
        ' unchanged.
        If iType = -1 Then iType = HTTP_POST
        Dim sError As String = ohttpURL.SendText(sPayload, sURL, iType, False) 'no save, no HTTP_URLs entry
        ' A response starting with "~" is treated as an error text. It is logged without the "~"
        ' and an empty result is returned.
        If sError.StartsWith("~") Then
            hsCommon.hsWritelog(PLUGIN_NAME, "Error response " & sError.Substring(1) & " when sending to URL " & sURL)
            Return ""
        End If
        Return sError
    End Function

    ''' <summary>
    ''' Adds a topic only once, and only if it is a receive topic with a device (Ref not -1) whose
    ''' property 35 value has bit 4096 clear. Empty or unknown topics are ignored.
    ''' </summary>
    Public Sub AddToMQTTSendTopicList(ByVal sTopic As String)
        If sTopic = "" Then Exit Sub
        If MQTTSendTopicList.Contains(sTopic) Then Exit Sub
        If MQTTReceiveDictionary.ContainsKey(sTopic) Then
            Dim oRec As MqttReport = MQTTReceiveDictionary.Item(sTopic)
            If oRec.Ref = -1 Then Exit Sub
            Dim bShown As Boolean = (hs.GetPropertyByRef(oRec.Ref, CType(35, EProperty)) And CType(4096, EMiscFlag)) = 0
            If bShown Then
                MQTTSendTopicList.Add(sTopic)
                hsCommon.hsWritelog(PLUGIN_DEBUG, "Added to Publish Topic List that will not be processed if received")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the topic it published to, or the same topic when the client is Nothing or on an
    ''' exception. Text ending in ".jpg" (any case) is treated as an image path, and a path that
    ''' does not exist sends nothing.
    ''' </summary>
    Public Function SendToSign(ByVal iBroker As Integer, ByVal sTopic As String, ByVal oSign As Sign) As String
        Try
            If oMQTTClient(iBroker) Is Nothing Then Return sTopic 'not running yet
            Dim sResponse As String = sTopic 'now is original topic
            'handle image sends
            Dim sText As String = oSign.Text
            If sText IsNot Nothing AndAlso sText.Length > 4 AndAlso sText.Substring(sText.Length - 4).ToLower = ".jpg" Then
                If System.IO.File.Exists(sText) Then
                    MakeThumbnail(sText, oSign.ImageScale)  'make thumbnail before sending
                    Dim sFile As String = gDataPath & SIGNIMAGEFILE
                    Dim oStream As System.IO.FileStream = System.IO.File.Open(sFile, IO.FileMode.Open)
                    Try
                    ' The 123-byte buffer holds a 3-byte header and 120 bytes of data. Byte 0 is 2
                    ' for data messages, byte 1 is the fragment counter and byte 2 is the byte
                    ' count of that read.
                    Dim oBuffer(122) As Byte   '120 bytes send buffer
                    Dim iFragment As Byte = 0  'message fragment counter
                    Dim iCountRead As Integer = 1
                    Dim iChunk As Integer = 1
                    Dim iTotalRead As Integer
                    ' Example for a 250-byte file: reads of 120, 120 and 10 are published as
                    ' fragments 0, 1 and 2. The zero-byte read stops the loop with byte 1 set to
                    ' 3. The closing message then carries 1, 3 and 250 (250 mod 256).
                    While iCountRead > 0
                        iChunk = iCountRead  'save count last read in this message
                        iCountRead = oStream.Read(oBuffer, 3, 120)
                        oBuffer(0) = 2  'start of image protocol
                        oBuffer(1) = iFragment
                        oBuffer(2) = iCountRead  'length of this message
                        iTotalRead += iCountRead
                        iFragment += 1
                        If iCountRead > 0 Then
                            ' Raw bytes are turned into a string with UTF8 before publishing.
                            ' SYNCTIMEOUT milliseconds pass between fragments.
                            oMQTTClient(iBroker).Publish(sResponse, System.Text.Encoding.UTF8.GetString(oBuffer), oSign.QOS, oSign.Retain)
                            Thread.Sleep(SYNCTIMEOUT)
                        End If
                    End While
                    oBuffer(0) = 1  'end of image
                    oBuffer(2) = iTotalRead Mod 256
                    oMQTTClient(iBroker).Publish(sResponse, System.Text.Encoding.UTF8.GetString(oBuffer), oSign.QOS, oSign.Retain)
                    Finally
                        oStream.Close()
                    End Try
                End If
            Else 'not an image
                Dim iMaxChars As Integer
                ' Topics containing "PTEXT" (any case) allow 80 characters, and others allow 320.
                ' The cut happens before StripHTML, so markup counts toward the limit.
                If InStr(sTopic, "PTEXT", CompareMethod.Text) = 0 Then iMaxChars = 320 Else iMaxChars = 80
                Dim sFirst As String
                If sText Is Nothing OrElse sText.Length <= iMaxChars Then
                    sFirst = sText
                Else
                    sFirst = sText.Substring(0, iMaxChars)
                End If
                sFirst = hsCommon.StripHTML(sFirst)
                Dim sMsgstart As String

                'We build a single action statement from as many individual receives that have been put together for this Sign Ref
                Dim oSB As New StringBuilder
                ' Builds a JSON prefix with row only when above 0, color only when not empty,
                ' duration always, and the TEXT-named key with an opening quote only when the text
                ' is not empty.
                oSB.Append("{")
                If oSign.Row > 0 Then
                    oSB.Append("""")
                    oSB.Append("row")
                    oSB.Append("""")
                    oSB.Append(":")
                    oSB.Append(oSign.Row.ToString)
                    oSB.Append(",")
                End If
                If oSign.Color <> "" Then
                    oSB.Append("""")
                    oSB.Append("color")
                    oSB.Append("""")
                    oSB.Append(":")
                    oSB.Append("""")
                    oSB.Append(oSign.Color)
                    oSB.Append("""")
                    oSB.Append(",")
                End If
                oSB.Append("""")
                oSB.Append("duration")
                oSB.Append("""")
                oSB.Append(":")
                oSB.Append(oSign.Duration)
                If oSign.Text <> "" Then
                    oSB.Append(",")
                    oSB.Append("""")
                    oSB.Append(TEXT)
                    oSB.Append("""")
                    oSB.Append(":")
                    oSB.Append("""")
                End If
                sMsgstart = oSB.ToString

                ' Nothing text, as when only duration or color change, closes the object and sends
                ' it as one message.
                If sFirst Is Nothing Then
                    'most likely we are only turning on/off text
                    oSB.Append("}")
                    oMQTTClient(iBroker).Publish(sResponse, oSB.ToString, oSign.QOS, oSign.Retain)
                ElseIf (sMsgstart.Length + sFirst.Length) < 125 Then
                    'all be done in a single publish
                    oSB.Append(sFirst)
                    oSB.Append("""")
                    oSB.Append("}")
                    oMQTTClient(iBroker).Publish(sResponse, oSB.ToString, oSign.QOS, oSign.Retain)
                Else
                    ' The combined string is cut at exactly 125 characters, possibly mid-word.
                    ' That part is closed with a quote and a brace and sent, and the rest goes out
                    ' as "append" messages.
                    oSB.Append(sFirst)
                    sMsgstart = oSB.ToString
                    Dim sSign As String = sMsgstart.Substring(0, 125) & """}"  'truncated for the sign
                    StatPublish(sResponse, sSign, oSign.History)
                    oMQTTClient(iBroker).Publish(sResponse, sSign, oSign.QOS, oSign.Retain)
                    sMsgstart = sMsgstart.Substring(125)  'save overage
                    Do Until sMsgstart = ""
                        oSB.Clear()
                        oSB.Append("{")
                        oSB.Append("""")
                        oSB.Append("append")
                        oSB.Append("""")
                        oSB.Append(":")
                        oSB.Append("""")
                        ' The {"append":" prefix is 11 characters, so each full append message
                        ' carries 114 text characters. For example, 205 leftover characters go as
                        ' 114 and then 91.
                        Dim iBegin As Integer = oSB.ToString.Length
                        If sMsgstart.Length + iBegin < 125 Then
                            oSB.Append(sMsgstart)
                            oSB.Append("""")
                            oSB.Append("}")
                            sMsgstart = ""
                            Dim sString As String = oSB.ToString
                            StatPublish(sResponse, sString, oSign.History)
                            oMQTTClient(iBroker).Publish(sResponse, sString, oSign.QOS, oSign.Retain)
                        Else
                            Dim iTake As Integer = Math.Min(125 - iBegin, sMsgstart.Length)
                            oSB.Append(sMsgstart.Substring(0, iTake))
                            sMsgstart = sMsgstart.Substring(iTake)
                            oSB.Append("""")
                            oSB.Append("}")
                            Dim sString As String = oSB.ToString
                            StatPublish(sResponse, sString, oSign.History)
                            oMQTTClient(iBroker).Publish(sResponse, sString, oSign.QOS, oSign.Retain)
                        End If
                    Loop
                End If
                oSB = Nothing
            End If
            Return sResponse  'SendToSign
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "SendToSign", ex)
            Return sTopic
        End Try
    End Function

    ''' <summary>
    ''' Scales an image to a height of SYNCTIMEOUT, with width 100 times the width/height ratio, and
    ''' saves it as JPEG to sFileOut. A 400x200 image gets width 200. Images shorter than
    ''' SYNCTIMEOUT keep their own size.
    ''' </summary>
    Public Sub MakeThumbnailFile(ByVal sFileIn As String, ByVal sFileOut As String)  'used by HTML included signs
        Dim g As System.Drawing.Graphics = Nothing
        Dim OSize As System.Drawing.Size
        Dim IRect As New System.Drawing.Rectangle()
        Dim SF As New System.Drawing.StringFormat()
        Try

            ' The old file is removed first because SaveBitmap opens it with OpenWrite, which does
            ' not shorten an existing file.
            If System.IO.File.Exists(sFileOut) Then System.IO.File.Delete(sFileOut)
            Using FS As New System.IO.FileStream(sFileIn, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Dim IOrig As System.Drawing.Image = System.Drawing.Image.FromStream(FS)
                Dim X As Integer = IOrig.Width
                Dim Y As Integer = IOrig.Height
                Dim Ratio As Double = X / Y
                Dim NewHeight As Integer = SYNCTIMEOUT
                Dim NewWidth As Integer = CInt(100 * Ratio)
                If Y < NewHeight Then
                    NewHeight = Y
                    NewWidth = X
                End If
                OSize.Height = NewHeight
                OSize.Width = NewWidth
                Using I As New System.Drawing.Bitmap(IOrig, OSize)
                    g = System.Drawing.Graphics.FromImage(I)
                    With g
                        .InterpolationMode = Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                        .DrawImage(IOrig, New System.Drawing.Rectangle(0, 0, NewWidth, NewHeight), New System.Drawing.Rectangle(0, 0, X, Y), System.Drawing.GraphicsUnit.Pixel)
                        .RotateTransform(90)
                    End With

                    SaveBitmap(I, sFileOut)
                    If g IsNot Nothing Then
                        g.Dispose()
                        g = Nothing
                    End If

                    If I IsNot Nothing Then
                        I.Dispose()
                    End If
                End Using
                IOrig = Nothing
                IRect = Nothing
                SF = Nothing
                If FS IsNot Nothing Then
                    FS.Close()
                End If
                FS.Dispose()
            End Using
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "MakeThumbnail " & sFileIn, ex)
            If g IsNot Nothing Then
                g.Dispose()
                g = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Encodes to memory as JPEG, then writes only the first Position bytes. GetBuffer can return a
    ''' larger array than the data written. Errors are logged and not thrown.
    ''' </summary>
    Private Sub SaveBitmap(ByVal NewBitmap As System.Drawing.Bitmap, ByVal sFileout As String)
        Try
            Dim ok As Boolean = True
            Dim ms As New System.IO.MemoryStream()
            NewBitmap.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
            Dim f As System.IO.FileStream = System.IO.File.OpenWrite(sFileout)
            f.Write(ms.GetBuffer(), 0, CInt(ms.Position))
            f.Close()
            ms.Close()
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_DEBUG, "SaveBitmap " & sFileout, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Writes the sign image to gDataPath &amp; SIGNIMAGEFILE, sized from the sign dimensions and
    ''' iSignImageScale percent. It re-encodes at 90% size until the JPEG is under the byte limit.
    ''' Exceptions are swallowed, and a Nothing size from FindSignSize returns before the old file
    ''' is deleted.
    ''' </summary>
    Public Sub MakeThumbnail(ByVal sFileIn As String, ByVal iSignImageScale As Integer)
        Dim g As System.Drawing.Graphics = Nothing
        Dim OSize As System.Drawing.Size
        Dim sFileout As String = gDataPath & SIGNIMAGEFILE
        Dim iDimensions() As Integer = hsCommon.FindSignSize()
        If iDimensions Is Nothing Then Exit Sub
        Dim x1 As Integer = iDimensions(1)  'line length
        Dim x2 As Integer = iDimensions(0)    'vertical pixels
        Dim iMaxDurationBytes As Integer = 10000  'target maximum file size in bytes
        'we don't want to spend more than about 15 seconds sending the image
        If x2 > 16 Then 'height of two lines
            iMaxDurationBytes = 9000
        End If
        Try
            If System.IO.File.Exists(sFileout) Then System.IO.File.Delete(sFileout)
            Dim ok As Boolean = True  'we will iterate reducing the resolution until the image is short enough
            Dim myImageCodecInfo As ImageCodecInfo = GetEncoderInfo("image/jpeg")
            Dim myEncoder2 = System.Drawing.Imaging.Encoder.ColorDepth 'drop size to 24 bits
            Dim myEncoderParameters = New System.Drawing.Imaging.EncoderParameters(1)

            Dim myEncoderParameter2 = New System.Drawing.Imaging.EncoderParameter(myEncoder2, 24L) 'reduces size before loop
            myEncoderParameters.Param(0) = myEncoderParameter2
            Using FS As New System.IO.FileStream(sFileIn, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Dim IOrig As System.Drawing.Image = System.Drawing.Image.FromStream(FS)

                ' Width is the line length scaled by the percentage, for example 64 at 50 gives
                ' 32. Ratio is the source-to-target width percentage, stored as an Integer.
                Dim ISize As Integer = x1 * iSignImageScale / 100

                OSize.Width = ISize
                Dim Ratio As Integer = IOrig.Width / OSize.Width * 100

                OSize.Height = IOrig.Height * SYNCTIMEOUT / Ratio
                ' If the width-based height falls below the sign height, the height is set from
                ' the sign height and scale, and the width is recomputed from it.
                If OSize.Height < x2 Then
                    OSize.Height = x2 * iSignImageScale / 100
                    Ratio = IOrig.Height / OSize.Height * 100
                    OSize.Width = IOrig.Width * SYNCTIMEOUT / Ratio
                End If
                While ok
                    Using NewBitmap As New System.Drawing.Bitmap(IOrig, OSize)
                        g = System.Drawing.Graphics.FromImage(NewBitmap)

                        NewBitmap.Save(sFileout, myImageCodecInfo, myEncoderParameters)
                        g.Dispose()
                        g = Nothing
                        If System.IO.File.Exists(sFileout) Then 'if size fits exit outer loop
                            Dim oInfo As New System.IO.FileInfo(sFileout)
                            If oInfo.Length < iMaxDurationBytes Then
                                ok = False
                            Else
                                ' Each pass shrinks both sides to 90%, with the Integer assignment
                                ' rounding the result. For example, 40x20 becomes 36x18 and then
                                ' 32x16.
                                OSize.Height = OSize.Height * 9 / 10
                                OSize.Width = OSize.Width * 9 / 10
                            End If
                        End If
                        If NewBitmap IsNot Nothing Then NewBitmap.Dispose()
                    End Using

                End While


                IOrig = Nothing
                If FS IsNot Nothing Then FS.Close()
                FS.Dispose()
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Searches the installed GDI+ encoders for an exact MIME type match, and returns Nothing if
    ''' none matches.
    ''' </summary>
    Private Function GetEncoderInfo(ByVal mimeType As String) As System.Drawing.Imaging.ImageCodecInfo
        Dim j As Integer
        Dim encoders As System.Drawing.Imaging.ImageCodecInfo()
        encoders = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders()

        For j = 0 To encoders.Length - 1
            If encoders(j).MimeType = mimeType Then Return encoders(j)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the WLED section of the INI file. Only values split by ";" into exactly two parts with
    ''' a non-empty second part are used. Keys already in WLEDIPDictionary are skipped. Each new key
    ''' is stored with the second part and its segment status refreshed.
    ''' </summary>
    Private Sub InitWLEDSegments()
        Try
            'preload segments from INI file
            Dim oSections = hs.GetIniSection("WLED", MQTT_INI_FILE)
            For Each oEntry In oSections
                Dim oValues() As String = oEntry.Value.Split(";"c)
                If oValues.Length = 2 AndAlso oValues(1) <> "" Then
                    If Not WLEDIPDictionary.ContainsKey(oEntry.Key) Then
                        WLEDIPDictionary.Add(oEntry.Key, oValues(1))
                        UpdateWLEDSegmentStatus(oEntry.Key, oValues(1))
                    End If
                End If
            Next
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "InitWLEDSegments ", ex)
        End Try
    End Sub
End Module
