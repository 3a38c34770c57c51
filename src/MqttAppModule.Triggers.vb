' Matches incoming MQTT topics and payloads against stored trigger definitions, and keeps the
' topic-to-device dictionaries consistent when devices or rejected topics are removed.
' ActOnMessageForTrigger runs once per received message. It tests each Trigger1SourceList entry
' with an exact compare or MqttMatch plus a payload filter and fires matching HomeSeer triggers,
' then restarts timers for matching Trigger2SourceList entries through gMe. MQTTReceiveDictionary
' and MQTTSendDictionary are shared by a marker protocol: code that enumerates a dictionary pushes
' a marker onto a stack and resets an event, and the Add/Remove helpers wait for an empty stack
' before changing the dictionary. DeleteDeviceAndParentLink and RemoveReject delete devices, then
' unlink receive entries, ParentDictionary keys and the ref reverse map.
Imports System.Text.RegularExpressions
Imports System.Threading
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Identification
Imports Newtonsoft.Json

Partial Module MqttAppModule


	''' <summary>
	''' Held as Object, so the RestartTrigger2Timer call in ActOnMessageForTrigger is late bound and
	''' resolved at run time. If it is still Nothing when a Trigger2 entry matches, the call throws,
	''' and the exception is caught and logged by ActOnMessageForTrigger's handler.
	''' </summary>
	Public gMe As Object
    'Possible combinations ----------------------------
    '1. Payload = "" (No payload required)
    '2. Payload = "||" (Strings are OR'd)
    '3. Payload = "&&" (All strings must be present)
    '4. Payload = "<<Regex(....)>> (Regex expression)
    '5. Payload = any string (that exact string)


	Public Function GetPairs(sPayload As String) As String()
		' Returns a two-element array whose slot 0 is always the
		' off/closed/here/offline/inactive/disarmed/false state and slot 1 its opposite.
		' Exact-case pairs listed here return fixed spellings. For example, "Open" gives
		' {"Closed","Open"}.
		Select Case sPayload
			Case "OPEN", "CLOSED"
				Return New String() {"CLOSED", "OPEN"}
			Case "ON", "OFF"
				Return New String() {"OFF", "ON"}
			Case "Open", "Closed"
				Return New String() {"Closed", "Open"}
			Case "On", "Off"
				Return New String() {"Off", "On"}
			Case HERE, AWAY
				Return New String() {HERE, AWAY}
			Case "ONLINE", "OFFLINE"
				Return New String() {"OFFLINE", "ONLINE"}
			Case ONLINE, "Offline"
				Return New String() {"Offline", ONLINE}
			Case "INACTIVE", "ACTIVE"
				Return New String() {"INACTIVE", "ACTIVE"}
            Case "DISARMED", "ARMED"
                Return New String() {"DISARMED", "ARMED"}
            Case "Disarmed", "Armed"
                Return New String() {"Disarmed", "Armed"}
            Case "False", "True"
                Return New String() {"False", "True"}
			Case "FALSE", "TRUE"
				Return New String() {"FALSE", "TRUE"}
			Case "false", "true"
				Return New String() {"false", "true"}

			Case Else
				' Values that did not match an exact-case pair are compared upper-cased, so
				' "closed" lands on "CLOSED" and returns {"closed","open"}. The input keeps its
				' own casing in its slot and the partner is lowercase.
				Dim sUP As String = UCase(sPayload)
				Select Case sUP
					Case "OFF"
                        Return New String() {sPayload, "on"}
                    Case "ON"
                        Return New String() {"off", sPayload}
                    Case "HERE"
                        Return New String() {sPayload, "away"}
                    Case "AWAY"
                        Return New String() {"here", sPayload}
                    Case "INACTIVE"
                        Return New String() {sPayload, "active"}
                    Case "ACTIVE"
                        Return New String() {"inactive", sPayload}
                    Case "CLOSED"
                        Return New String() {sPayload, "open"}
                    Case "OPEN"
                        Return New String() {"closed", sPayload}
                    Case "ONLINE"
                        Return New String() {"offline", sPayload}
                    Case "OFFLINE"
                        Return New String() {sPayload, "online"}
                    Case "DISARMED"
                        Return New String() {sPayload, "armed"}
                    Case "ARMED"
                        Return New String() {"disarmed", sPayload}
                    Case "FALSE"
                        Return New String() {sPayload, "true"}
                    Case "TRUE"
                        Return New String() {"false", sPayload}
                    Case Else
                        ' Any unknown value gets a synthetic opposite, e.g. "Dim" gives
                        ' {"Dim","Not Dim"}.
                        Return New String() {sPayload, "Not " & sPayload}
                End Select
		End Select

	End Function

	''' <summary>
	''' IsMatch checks a topic against an MQTT style filter with '+' and '#' wildcards
	''' </summary>
	Public Function IsMatch(topic As String, filter As String) As Boolean
		' The scan walks filter and topic one character at a time, advancing both while the
		' characters match and handling '+' and '#' only where they differ from the topic.
		If String.IsNullOrEmpty(topic) Then Return False
		If String.IsNullOrEmpty(filter) Then Return False
		Dim filterPos As Integer = 0
		Dim filterLen As Integer = filter.Length
		Dim topicPos As Integer = 0
		Dim topicLen As Integer = topic.Length
		While filterPos < filterLen AndAlso topicPos < topicLen
			If filter(filterPos) = topic(topicPos) Then
				If topicPos = topicLen - 1 Then
					' Lets "a/#" match the parent topic "a". On the last topic character the
					' filter must have exactly "/#" left.
					If filterPos = filterLen - 3 AndAlso filter(filterPos + 1) = "/"c AndAlso filter(filterPos + 2) = "#"c Then Return True
				End If
				filterPos += 1
				topicPos += 1
				If filterPos = filterLen AndAlso topicPos = topicLen Then Return True
				' An empty final level still matches a trailing '+'. Topic "a/" against filter
				' "a/+" ends here with filterPos 2 of length 3 and returns True.
				If topicPos = topicLen AndAlso filterPos = filterLen - 1 AndAlso filter(filterPos) = "+"c Then
					If filterPos > 0 AndAlso filter(filterPos - 1) <> "/"c Then Return False
					Return True
				End If
			Else
				' A '+' must fill a whole level, so it must follow '/' (or start the filter) and
				' be followed by '/' (or end it). The topic then skips to its next '/'. For
				' example, "a/b" against "a/+" consumes "b", both positions reach their ends, and
				' the result is True.
				If filter(filterPos) = "+"c Then
					If filterPos > 0 AndAlso filter(filterPos - 1) <> "/"c Then Return False
					If filterPos < filterLen - 1 AndAlso filter(filterPos + 1) <> "/"c Then Return False
					filterPos += 1
					While topicPos < topicLen AndAlso topic(topicPos) <> "/"c
						topicPos += 1
					End While
					If topicPos = topicLen AndAlso filterPos = filterLen Then Return True
				ElseIf filter(filterPos) = "#"c Then
					If filterPos > 0 AndAlso filter(filterPos - 1) <> "/"c Then Return False
					If filterPos + 1 <> filterLen Then Return False
					Return True
				Else
					If filterPos > 0 AndAlso filterPos + 2 = filterLen AndAlso topicPos = topicLen AndAlso filter(filterPos - 1) = "+"c AndAlso filter(filterPos) = "/"c AndAlso filter(filterPos + 1) = "#"c Then Return True
					Return False
				End If
			End If
		End While
		' Reached when one string runs out before the other without a wildcard rule firing. For
		' example, topic "a/b" against filter "a/b/c" exits the loop with filterPos 3 of 5.
		Return False
	End Function

	''' <summary>
	''' MqttLike checks the source against a pattern with a '*' wildcard
	''' </summary>
	Public Function MqttLike(sPattern As String, sSource As String) As Boolean
		' InStr is 1-based, so I1 is one past the length of the prefix before '*'. A pattern
		' without '*' never matches, and text after the '*' is ignored.
		Dim I1 As Integer = InStr(sPattern, "*")
		If I1 = 0 Then Return False
		If sSource.Length >= I1 AndAlso sSource.Substring(0, I1 - 1) = sPattern.Substring(0, I1 - 1) Then Return True
		Return False
	End Function

	''' <summary>
	''' MqttMatch check the source and pattern with a Mqtt style filter
	''' In the pattern, 
	'''    '+' equate to any single value in that field
	'''    '#' equate to any or no values in the rest of the pattern until the end
	''' </summary>
	Public Function MqttMatch(sTrigger As String, sSource As String) As Boolean
		If sTrigger Is Nothing Then Return False
		Dim i As Integer

		' Colons are split like slashes, so a "topic:payload" string is compared level by level
		' with the payload as one more level.
		Dim Trg() As String = Split(Replace(sTrigger, ":", "/"), "/")
		Dim Src() As String = Split(Replace(sSource, ":", "/"), "/")

		Dim ub As Integer = UBound(Trg)
		For i = 0 To ub
			If Trg(i) = "#" Then Return True
			' The '+' check comes before the length check, so a '+' also matches a missing level.
			' For example, "a/+" accepts "a", because Src.Length 1 is not greater than ub+1 = 2.
			If Trg(i) = "+" Then Continue For
			If Src.Length <= i Then Return False
			' Levels beyond the end of the trigger fail the match, so "a/b" does not match "a/b/c". '#'
			' ends the match at any level, not only the last.
			If Src(i).ToLower <> Trg(i).ToLower Then Return False
		Next
		If Src.Length > ub + 1 Then Return False
		Return True
	End Function

    Public Sub ActOnMessageForTrigger(sTopic As String, sPayload As String)
        'This subroutine looks in to the Trigger1SourceList variable to determine
        'the holding topic entries.
        'If the incoming Topic or Topic/Payload matches the holding topic then the 
        'associated trigger is fired.
        '-------------------------
        If Trigger1SourceList Is Nothing Then Exit Sub
        Dim bFound As Boolean = False
        Dim s As String
        Dim bTriggered As Boolean = False
        Try
            '--Debugging----
            Dim bLog As Boolean = False
            ' When cloud topics are excluded, the payload is logged only if the topic's first
            ' level is not in CloudTopicList. Otherwise, and for an empty topic, only the topic
            ' and queue size are logged.
            If gDebugLog Then
                If Not gDebugExcludeCloud Then
                    bLog = True
                ElseIf (sTopic <> "") Then
                    Dim stlist() As String = sTopic.Split("/"c)
                    If (Not CloudTopicList.Contains(stlist(0))) Then
                        bLog = True
                    End If
                End If
                If gDebugLog Then
                    If bLog Then hsCommon.hsWritelog(PLUGIN_DEBUG, "ActOnMessageForTrigger QueueSize=" & gReceiveQueueSize.ToString & " ,Topic " & sTopic & ",Payload " & sPayload) _
                    Else hsCommon.hsWritelog(PLUGIN_DEBUG, "ActOnMessageForTrigger QueueSize=" & gReceiveQueueSize.ToString & " ,Topic " & sTopic)
                End If
            End If

            If Trigger1SourceList.Count > 0 Then
                ' Each entry holds the topic filter at index 0, the payload filter at index 1 and
                ' an encoded trigger id at index 2.
                For Each TopicElements As String() In Trigger1SourceList
                    s = TopicElements(0)
                    ' Topics without '#' or '+' are compared exactly and case-sensitively. Only
                    ' wildcard filters go through MqttMatch.
                    If InStr(s, "#") = 0 AndAlso InStr(s, "+") = 0 Then
                        bFound = (sTopic = s) 'added 2.11.11.1
                    Else
                        bFound = MqttMatch(s, sTopic)
                    End If '2.10.29.1

                    If bFound Then
                        bTriggered = False
                        Dim sPayloadFilter As String = TopicElements(1)
                        If sPayloadFilter = "" Then
                            bTriggered = True
                        Else
                            ' Both splits are taken up front. The "||" form is tested first, so a
                            ' filter containing both "||" and "&&" is treated as OR, with "&&"
                            ' left as literal text. The OR and AND tests use case-sensitive
                            ' Contains, and an empty piece such as the one in "on||" is contained
                            ' in every payload.
                            Dim OrList As String() = Split(sPayloadFilter, "||") 'added 2.11.14/15
                            Dim AndList As String() = Split(sPayloadFilter, "&&") 'added 2.11.14/15
                            If OrList.Length > 1 Then 'OR
                                For Each o As String In OrList
                                    If (sPayload.Contains(o)) Then
                                        bTriggered = True
                                        Exit For
                                    End If
                                Next
                            ElseIf AndList.Length > 1 Then 'AND
                                bTriggered = True
                                For Each o As String In AndList
                                    If (Not sPayload.Contains(o)) Then
                                        bTriggered = False
                                        Exit For
                                    End If
                                Next
                            ElseIf sPayloadFilter.StartsWith("<<") AndAlso sPayloadFilter.EndsWith(">>") Then
                                ' The slice drops the surrounding "<<" and ">>". An optional
                                ' Regex( ) wrapper is then stripped by removing its first six
                                ' characters and the final one. For example, "<<Regex(^on$)>>"
                                ' becomes "^on$", which goes through ExpandedPayload before being
                                ' compiled.
                                Dim payloadre = sPayloadFilter.Substring(2, sPayloadFilter.Length - 4).Trim
                                If (payloadre.ToUpper.StartsWith("REGEX(")) Then
                                    payloadre = payloadre.Substring(6, payloadre.Length - 7)
                                End If
                                Dim newRegexPattern = ExpandedPayload(payloadre, Nothing, "", 0, "")
                                Dim oRegExpression As New Regex(newRegexPattern)
                                ' A new Regex is built for every message that reaches this entry.
                                ' An invalid pattern throws into the outer handler and stops
                                ' processing of the remaining entries for this message.
                                bTriggered = (oRegExpression.Matches(sPayload).Count > 0)
                            ElseIf (sPayloadFilter.ToUpper.StartsWith("REGEX(")) Then 'add 2.13.2
                                Dim payloadre = sPayloadFilter.Substring(6, sPayloadFilter.Length - 7)
                                Dim newRegexPattern = ExpandedPayload(payloadre, Nothing, "", 0, "")
                                Dim oRegExpression As New Regex(newRegexPattern)
                                bTriggered = (oRegExpression.Matches(sPayload).Count > 0)
                            Else 'if not '||','&&','<<','>>' or REGEX() then just a simple payload 'add 2.13.2
                                ' The plain filter is a case-insensitive substring test, so "on"
                                ' also fires for "ONLINE".
                                If InStr(sPayload, sPayloadFilter, CompareMethod.Text) > 0 Then 'add 2.11.11.1 change Instr 
                                    bTriggered = True
                                ElseIf sPayloadFilter.ToLower = "change" Then 'add 2.13.2
                                    Dim s2 As String = ""
                                    If LastTriggerStringDictionary.TryGetValue(sTopic, s2) Then 'added 2.11.11.1
                                        bTriggered = (sPayload <> s2)
                                        LastTriggerStringDictionary.Remove(sTopic)
                                    End If
                                    LastTriggerStringDictionary.Add(sTopic, sPayload)
                                End If
                            End If
                        End If
                        If bTriggered Then
                            ' The id packs the event ref and trigger UID as UID + evRef*10000. For
                            ' example, evRef 12 with UID 3 is stored as 120003. Every type-1
                            ' trigger of this plugin is scanned for that value.
                            Dim uid As Integer = CInt(TopicElements(2))
                            Dim TriggerList() As HomeSeer.PluginSdk.Events.TrigActInfo = hs.GetTriggersByType(PLUGIN_NAME, 1)
                            For Each tact As HomeSeer.PluginSdk.Events.TrigActInfo In TriggerList
                                If uid = tact.UID + (tact.evRef * 10000) Then
                                    hs.TriggerFire(PLUGIN_NAME, tact)
                                    hsCommon.hsWritelog(PLUGIN_DEBUG, "Trigger Fired for Event Ref " & tact.evRef.ToString & " UID " & uid.ToString)
                                End If
                            Next
                        End If
                    End If
                Next
            End If
            '---------------------------
            bFound = False
            If Trigger2SourceList.Count > 0 Then
                For Each s In Trigger2SourceList
                    ' Entries are "topic" or "topic:payload". Only the text between the first and
                    ' second colon is compared, exactly, against the whole payload.
                    Dim sTopicPayload() As String = s.Split(CChar(":"))
                    If InStr(sTopicPayload(0), "#") = 0 AndAlso InStr(sTopicPayload(0), "+") = 0 Then 'added 2.11.11.1
                        bFound = (sTopicPayload(0) = sTopic) 'added 2.11.11.1
                        If bFound AndAlso sTopicPayload.Length > 1 Then bFound = (sTopicPayload(1) = sPayload) 'add 2.11.14/15
                    Else
                        bFound = MqttMatch(sTopicPayload(0), sTopic)
                        If bFound AndAlso sTopicPayload.Length > 1 Then bFound = (sTopicPayload(1) = sPayload)
                    End If
                    If bFound Then
                        ' The whole entry string, not just its topic, is passed to identify which
                        ' timer to restart.
                        gMe.RestartTrigger2Timer(s)
                    End If
                Next
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_DEBUG, "ActOnMessage", ex)
        End Try

    End Sub

	''' <summary>
	''' Returns the parent device ref found for iRefx, or -1 when there is none or a failure happens
	''' before the lookup. It handles two cases: iRefx is a feature with a parent device, or iRefx
	''' is itself a plugin device.
	''' </summary>
	Public Function DeleteDeviceAndParentLink(iRefx As Integer, Optional bUnprotected As Boolean = False) As Integer
		Dim iRefy As Integer = -1
		Dim key As String
		Try
			If hs.DoesRefExist(iRefx) Then
				If hs.GetPropertyByRef(iRefx, EProperty.Interface) = PLUGIN_NAME Then
					iRefy = hsCommon.GetDeviceRefWithFeature(iRefx)
					If iRefy <> -1 Then
						If hs.DoesRefExist(iRefy) Then
							' When the feature is the parent's only associated device, the parent
							' is removed as well. Every receive entry mapped to the parent is
							' detached (Ref -1, Accept False), persisted, and dropped from
							' ParentDictionary.
							If hs.GetPropertyByRef(iRefy, EProperty.AssociatedDevices).Count = 1 Then 'Delete the device
								hs.DeleteFeature(iRefx) '2.11.0.8
								key = ""
								If MQTTReceiveRefDictionary.ContainsKey(iRefy) Then
									Dim parts() As String = MQTTReceiveRefDictionary(iRefy)
									For Each key In parts
										Dim oMQTTRef As New MqttReport
										If MQTTReceiveDictionary.TryGetValue(key, oMQTTRef) Then
											oMQTTRef.Ref = -1
											oMQTTRef.Accept = False
											Database.SaveReceive(oMQTTRef)
										End If
										If key <> "" AndAlso ParentDictionary.ContainsKey(key) Then ParentDictionary.Remove(key)
									Next
								End If
								hs.DeleteDevice(iRefy)
							Else '2.11.0.8
								hs.DeleteFeature(iRefx)
							End If
						Else
							hs.DeleteFeature(iRefx) 'add 2.11.14.1
						End If
					Else
						' Only the first ParentDictionary entry pointing at iRefx is removed. Exit
						' For also stops the enumeration immediately after the Remove, so the loop
						' never continues over a changed dictionary.
						For Each kvp As KeyValuePair(Of String, Integer) In ParentDictionary
							If kvp.Value = iRefx Then 'delete all other connections too
								ParentDictionary.Remove(kvp.Key)
								Exit For
							End If
						Next

						' The marker makes MQTTReceiveDictionaryAdd/Remove wait while the receive
						' entries are enumerated. Passing bUnprotected skips both pushing and
						' popping it.
						If Not bUnprotected Then gReceiveProtected.Push(-36) : MQTTReceiveDictionaryLock.Reset()
						Try
							For Each kvp As KeyValuePair(Of String, MqttReport) In MQTTReceiveDictionary
								If kvp.Value.Ref = iRefx Then
									kvp.Value.Ref = -1
								End If
							Next
						Catch : End Try
						If Not bUnprotected Then
							' Records the marker of the last section to release, and the event is
							' set again so waiting Add/Remove calls can proceed.
							gReceiveProtected2 = -36
							If gReceiveProtected.Count > 0 Then gReceiveProtected.Pop()
							MQTTReceiveDictionaryLock.Set()
						End If
						MQTTReceiveRefDictionary.Remove(iRefx)
						hs.DeleteDevice(iRefx)
					End If
				End If
			End If
		Catch ex As Exception
			hsCommon.hsWritelogEx(PLUGIN_NAME, "DeleteDeviceAndParentLink", ex)
		End Try
		Return iRefy
	End Function


    ''' <summary>
    ''' Removes the whole device's reverse-map entry, not just this topic's, and then deletes the
    ''' topic through the guarded remove.
    ''' </summary>
    Public Sub RemoveExistingSource(ByVal sSource As String)
        If MQTTReceiveDictionary.ContainsKey(sSource) Then ' check if the topic raised before
            Dim RefDevice As Integer = MQTTReceiveDictionary(sSource).Ref
            If MQTTReceiveRefDictionary.ContainsKey(RefDevice) Then MQTTReceiveRefDictionary.Remove(RefDevice)
            MQTTReceiveDictionaryRemove(sSource)
        End If
    End Sub
    ''' <summary>
    ''' Polls up to one second at a time while any marker is on the stack. After 20 seconds it
    ''' clears the stack, logs the top marker, and removes anyway, so a marker left behind cannot
    ''' block changes forever.
    ''' </summary>
    Public Sub MQTTReceiveDictionaryRemove(ByVal sSource As String)
        Dim dlo As Date = DateAndTime.DateAdd(DateInterval.Second, 20, Now)
        While gReceiveProtected.Count > 0
            MQTTReceiveDictionaryLock.WaitOne(1000, False)
            If Date.Compare(Now, dlo) > 0 Then
                Dim str As String
                If gReceiveProtected.Count > 0 Then str = gReceiveProtected.Peek.ToString Else str = "null"
                gReceiveProtected.Clear()
                hsCommon.hsWritelog(PLUGIN_DEBUG, "MQTTReceiveDictionaryRemove Receive Timeout " & str)
            End If
        End While
        MQTTReceiveDictionary.Remove(sSource)
    End Sub
    ''' <summary>
    ''' Same wait as the remove helper. Dictionary.Add still throws if sSource is already a key.
    ''' </summary>
    Public Sub MQTTReceiveDictionaryAdd(ByVal sSource As String, ByVal oMQTT As MqttReport)
        Dim dlo As Date = DateAndTime.DateAdd(DateInterval.Second, 20, Now)
        While gReceiveProtected.Count > 0
            MQTTReceiveDictionaryLock.WaitOne(1000, False)
            If Date.Compare(Now, dlo) > 0 Then
                Dim str As String
                If gReceiveProtected.Count > 0 Then str = gReceiveProtected.Peek.ToString Else str = "null"
                gReceiveProtected.Clear()
                hsCommon.hsWritelog(PLUGIN_DEBUG, "MQTTReceiveDictionaryAdd Receive Timeout " & str)
            End If
        End While
        MQTTReceiveDictionary.Add(sSource, oMQTT)
    End Sub
    ' A copy of the keys, taken under a marker so that a topic added on another thread waits
    ' instead of outgrowing the array between Count and CopyTo.
    Public Function MQTTReceiveDictionaryKeys() As String()
        gReceiveProtected.Push(-79)
        MQTTReceiveDictionaryLock.Reset()
        ' An empty dictionary gives an upper bound of -1, which yields a zero-length array.
        Dim arrKeys(MQTTReceiveDictionary.Count - 1) As String
        MQTTReceiveDictionary.Keys.CopyTo(arrKeys, 0)
        gReceiveProtected2 = -79
        If gReceiveProtected.Count > 0 Then gReceiveProtected.Pop()
        MQTTReceiveDictionaryLock.Set()
        Return arrKeys
    End Function
    ''' <summary>
    ''' Send keys are integers parsed from sSource, and a non-numeric string throws
    ''' InvalidCastException. The wait mirrors the receive side using gSendProtected and
    ''' MQTTSendDictionaryLock.
    ''' </summary>
    Public Sub MQTTSendDictionaryRemove(ByVal sSource As String)
        Dim dlo As Date = DateAndTime.DateAdd(DateInterval.Second, 20, Now)
        While gSendProtected.Count > 0
            MQTTSendDictionaryLock.WaitOne(1000, False)
            If Date.Compare(Now, dlo) > 0 Then
                Dim str As String
                If gSendProtected.Count > 0 Then str = gSendProtected.Peek.ToString Else str = "null"
                gSendProtected.Clear()
                hsCommon.hsWritelog(PLUGIN_DEBUG, "MQTTSendDictionaryRemove Send Timeout " & str)
            End If
        End While
        MQTTSendDictionary.Remove(CInt(sSource))
    End Sub
    Public Sub MQTTSendDictionaryAdd(ByVal sSource As String, ByVal oMQTT As MqttReport)
        Dim dlo As Date = DateAndTime.DateAdd(DateInterval.Second, 20, Now)
        While gSendProtected.Count > 0
            MQTTSendDictionaryLock.WaitOne(1000, False)
            If Date.Compare(Now, dlo) > 0 Then
                Dim str As String
                If gSendProtected.Count > 0 Then str = gSendProtected.Peek.ToString Else str = "null"
                gSendProtected.Clear()
                hsCommon.hsWritelog(PLUGIN_DEBUG, "MQTTSendDictionaryAdd Send Timeout " & str)
            End If
        End While
        MQTTSendDictionary.Add(CInt(sSource), oMQTT)
    End Sub
    Public Sub RemoveReject()
        Try
            Dim ToBeRemovedList As New List(Of String)
            ' Keys are copied under the marker so the loop below can remove entries without
            ' enumerating the live dictionary. The marker is released before that loop, because
            ' MQTTReceiveDictionaryRemove waits for an empty stack and would otherwise stall for
            ' 20 seconds on this method's own marker.
            gReceiveProtected.Push(-38) : MQTTReceiveDictionaryLock.Reset()

            Try
                For Each key As String In MQTTReceiveDictionary.Keys
                    ToBeRemovedList.Add(key)
                Next
            Catch : End Try

            gReceiveProtected2 = -38 : If gReceiveProtected.Count > 0 Then gReceiveProtected.Pop()
            MQTTReceiveDictionaryLock.Set()

            For Each sKey As String In ToBeRemovedList
                ' The topic is the key up to its first colon, e.g. "a/b:on" gives "a/b". The full
                ' key is what is tested against the reject filters.
                Dim position As Integer = InStr(sKey, ":")
                Dim sTopic As String 'Extract topic
                If position > 0 Then
                    sTopic = sKey.Substring(0, position - 1)
                Else
                    sTopic = sKey
                End If
                For Each str As String In RejectList
                    If IsMatch(sKey, str) Then
                        Database.DeleteFromDatabase(-1, sTopic)
                        Dim oMQTT As MqttReport = MQTTReceiveDictionary(sKey)

                        Dim MappedDevice As Integer = oMQTT.Ref
                        ' Unlinks the mapped device. The HomeSeer device is deleted only when the
                        ' entry is marked as a plugin device (PluginDevice not 0).
                        If MappedDevice <> -1 Then
                            If MQTTReceiveRefDictionary.ContainsKey(MappedDevice) Then MQTTReceiveRefDictionary.Remove(MappedDevice)
                            If oMQTT.PluginDevice <> 0 Then hs.DeleteDevice(MappedDevice)
                        End If
                        MQTTReceiveDictionaryRemove(sKey)
                        If ParentDictionary.ContainsKey(sTopic) Then ParentDictionary.Remove(sTopic)
                        ' Stops at the first matching reject filter, since the entry has already
                        ' been removed.
                        Exit For
                    End If
                Next
            Next
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "RemoveReject", ex)
        End Try
    End Sub
End Module
