' Handles settings-page edits for Daikin units and WLED topics and renders that page. In-memory
' dictionaries are kept in step with the DAIKIN and WLED sections of the MQTT ini file. Each
' Daikin edit finds its row by counting dictionary keys in enumeration order, changes that entry,
' then clears and rewrites the whole DAIKIN section as "protocol;key;header" lines. WLED edits
' store "segments;address" strings per "wled/" topic, rebuild WLEDIPDictionary, then create or
' delete per-segment topics through ConfirmSegments. Page requests flow from GetPagePlugin through
' MqttPage to Local_ASP.
Imports System.Text

Imports Newtonsoft.Json

Partial Friend Class LocalASP

    ''' <summary>
    ''' Replaces the address at position sRow and carries over that entry's protocol, key and
    ''' header. If sRow is past the last row, nothing is removed and a new entry is added with
    ''' protocol 0 and an empty key and header. An empty sValue just deletes the row.
    ''' </summary>
    Private Sub AcceptDaikinEntry(ByVal sRow As String, ByVal sValue As String)
        Dim iRow As Integer = CInt(sRow)
        Dim ipcounter As Integer = 0
        Dim iProtocol As Integer = 0
        Dim sKey As String = ""
        Dim sHeader As String = ""

        ' If the new address is already listed at any row, the edit stops and nothing changes.
        If DaikinDictionary.ContainsKey(sValue) Then
            Exit Sub
        End If
        For Each sIP As String In DaikinDictionary.Keys
            If (sIP = sValue) Then
                Exit Sub
            End If

            If ipcounter = iRow Then
                With DaikinDictionary.Item(sIP)
                    iProtocol = .Protocol
                    sKey = .Key
                    sHeader = .Header
                End With

                ' The dictionary is changed while it is being enumerated, so the loop must exit at
                ' once; continuing to iterate would make the enumerator throw.
                DaikinDictionary.Remove(sIP)
                Exit For
            End If
            ipcounter += 1
        Next

        If sValue <> "" Then
            DaikinDictionary.Add(sValue, New Daikin(sValue, iProtocol, sKey, sHeader))
        End If
        ' Clearing the section first means removed or renamed addresses leave no stale lines in
        ' the ini file.
        hs.ClearIniSection("DAIKIN", MQTT_INI_FILE)
        For Each sIP As String In DaikinDictionary.Keys
            hs.SaveINISetting("DAIKIN", sIP, DaikinDictionary.Item(sIP).Protocol.ToString & ";" & DaikinDictionary.Item(sIP).Key & ";" & DaikinDictionary.Item(sIP).Header, MQTT_INI_FILE)
        Next

        ' The key passed back is the one taken from the replaced row, and it is empty when a new
        ' row was added.
        AjaxUpdate("DaikinIPDiv" & sRow, DaikinIPEntry(iRow, sValue, sKey))

    End Sub
    ''' <summary>
    ''' Only the exact string "true" gives protocol 1; any other value gives 0. An out-of-range row
    ''' changes nothing, but the section is still rewritten.
    ''' </summary>
    Private Sub AcceptDaikinProtocolEntry(ByVal sRow As String, ByVal sValue As String)
        Dim iRow As Integer = CInt(sRow)
        Dim ipcounter As Integer = 0
        Dim iProtocol As Integer = 0

        If sValue = "true" Then ' Is true/false even if node.value = "on/off"
            iProtocol = 1
        End If

        For Each sIP As String In DaikinDictionary.Keys
            If ipcounter = iRow Then
                DaikinDictionary.Item(sIP).Protocol = iProtocol
                Exit For
            End If
            ipcounter += 1
        Next

        hs.ClearIniSection("DAIKIN", MQTT_INI_FILE)
        For Each sIP As String In DaikinDictionary.Keys
            hs.SaveINISetting("DAIKIN", sIP, DaikinDictionary.Item(sIP).Protocol.ToString & ";" & DaikinDictionary.Item(sIP).Key & ";" & DaikinDictionary.Item(sIP).Header, MQTT_INI_FILE)
        Next

    End Sub
    Private Sub AcceptDaikinKeyEntry(ByVal sRow As String, ByVal sValue As String)
        Dim iRow As Integer = CInt(sRow)
        Dim ipcounter As Integer = 0

        ' A key of any other length shows a popup, and the dictionary and ini are left untouched.
        If sValue.Length <> 13 Then
            AjaxUpdate("PAGE_popmessage", sValue & " Daikin key must be 13 characters")
            Exit Sub
        End If

        For Each sIP As String In DaikinDictionary.Keys
            If ipcounter = iRow Then
                With DaikinDictionary.Item(sIP)
                    .Key = sValue
                    ' A new key always gets a freshly registered header, so an older header for
                    ' that address is dropped.
                    .Header = RegisterKey(sIP, sValue)
                End With

                Exit For
            End If
            ipcounter += 1
        Next

        hs.ClearIniSection("DAIKIN", MQTT_INI_FILE)
        For Each sIP As String In DaikinDictionary.Keys
            hs.SaveINISetting("DAIKIN", sIP, DaikinDictionary.Item(sIP).Protocol.ToString & ";" & DaikinDictionary.Item(sIP).Key & ";" & DaikinDictionary.Item(sIP).Header, MQTT_INI_FILE)
        Next

    End Sub

    ''' <summary>
    ''' Builds a header from a new GUID with its hyphens removed (32 hex characters) and sends it
    ''' with a GET to sIP followed by "/common/register_terminal?key=". The response is only logged,
    ''' and the header is returned whatever the device answered.
    ''' </summary>
    Public Function RegisterKey(ByVal sIP As String, ByVal sKey As String) As String

        Dim newId As Guid = Guid.NewGuid()
        Dim sNewID As String = newId.ToString.Replace("-", "")
        Dim sHeader As String = "X-Daikin-uuid: " & sNewID
        Dim sUrl As String = sIP & "/common/register_terminal?key=" & sKey
        Dim oRest As New RestConnector
        Dim sResult As String = oRest.SubmitGet(sUrl, sHeader)
        hsWritelog("branelorMQTT Debug", "Register Daikin Key response " & sResult)
        Return sHeader
    End Function
    ''' <summary>
    ''' Rows count only ParentDictionary topics starting with "wled/". iCounter starts at -1, so the
    ''' first such topic is row 0. With bSegment the value sets field 0 (segment count); otherwise
    ''' it sets field 1 (address).
    ''' </summary>
    Private Sub AcceptWLEDEntry(ByVal sRow As String, ByVal sValue As String, bSegment As Boolean)
        Dim iRow As Integer = CInt(sRow)
        Dim iCounter As Integer = -1
        Dim TempWLEDDictionary As New Dictionary(Of String, String)


        For Each sTopic As String In ParentDictionary.Keys
            If sTopic.StartsWith("wled/") Then
                iCounter += 1
                Dim sNewValue As String = hs.GetINISetting("WLED", sTopic, "0;", MQTT_INI_FILE)
                If iCounter = iRow Then
                    Dim aryValue As String() = sNewValue.Split(";"c)
                    ' Forces exactly two fields, so a stored "0" becomes {"0",""} and any extra
                    ' fields are dropped.
                    ReDim Preserve aryValue(1)
                    Dim iMaxSegments As Integer
                    If bSegment = True Then
                        If IsNumeric(sValue) Then
                            iMaxSegments = CInt(sValue)
                        Else
                            iMaxSegments = 0
                        End If
                        ' Values of 10 or more, like non-numeric input, are stored as 0. For
                        ' example "12" becomes "0;address", and ConfirmSegments then deletes
                        ' segments 1 to 10.
                        If iMaxSegments >= 10 Then
                            iMaxSegments = 0 ' Delete segments
                        End If
                        aryValue(0) = iMaxSegments.ToString
                    Else
                        aryValue(1) = sValue
                    End If

                    sNewValue = Join(aryValue, ";")
                    TempWLEDDictionary.Add(sTopic, sNewValue) ' add new entry
                Else
                    TempWLEDDictionary.Add(sTopic, sNewValue) ' copy old values
                End If
                hs.SaveINISetting("WLED", sTopic, sNewValue, MQTT_INI_FILE)
            End If
        Next

        ' After this clear, only topics still present in ParentDictionary are written back, so
        ' entries for vanished topics leave the ini file.
        hs.ClearIniSection("WLED", MQTT_INI_FILE)
        WLEDIPDictionary.Clear()

        For Each de As KeyValuePair(Of String, String) In TempWLEDDictionary
            Dim aryValue As String() = de.Value.Split(";"c)
            hs.SaveINISetting("WLED", de.Key, de.Value, MQTT_INI_FILE)
            If aryValue.Length > 1 Then
                If aryValue(1) <> "" Then
                    ' Only topics with a non-empty address get an entry, so WLEDIPDictionary is
                    ' rebuilt from scratch each time.
                    WLEDIPDictionary.Add(de.Key, aryValue(1))
                End If
            End If
        Next
        BuildWLEDSegmentTopics(TempWLEDDictionary)

    End Sub
    Private Sub BuildWLEDSegmentTopics(WLEDList As Dictionary(Of String, String))
        For Each sTopic As String In WLEDList.Keys
            Dim aryValues As String() = WLEDList(sTopic).Split(";"c)
            ' Topics without an address are skipped, so their existing segment devices are neither
            ' created nor deleted.
            If IsNumeric(aryValues(0)) AndAlso aryValues.Length > 1 Then
                If aryValues(1) <> "" Then ' Create segments
                    ConfirmSegments(sTopic, CInt(aryValues(0)))
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Segments 1 to iMaxSegmentIndex are created for each of the six element suffixes when the
    ''' topic is unknown or has Ref -1. Segments above that, up to 10, are deleted. For example, max
    ''' 2 creates "wled/x/1/c:RRGGBB" and "wled/x/2/c:RRGGBB" among others, and removes segments 3
    ''' to 10.
    ''' </summary>
    Private Sub ConfirmSegments(sWLEDTopic As String, iMaxSegmentIndex As Integer)
        Dim WLEDElements As New List(Of String) From {"g:Brightness", "c:RRGGBB", "v:fx", "v:sx", "v:ix", "v:st"}
        Dim wd As WLED
        If iMaxSegmentIndex > 0 Then
            For Each sElement As String In WLEDElements
                For i As Integer = 1 To iMaxSegmentIndex
                    Dim sNewTopic As String = sWLEDTopic & "/" & i.ToString & "/" & sElement
                    If Not MQTTReceiveDictionary.ContainsKey(sNewTopic) OrElse MQTTReceiveDictionary.Item(sNewTopic).Ref = -1 Then
                        wd = New WLED(sNewTopic, 0)
                        wd.CreateSegment()
                    End If
                Next
            Next
        End If
        For Each sElement As String In WLEDElements
            For i As Integer = iMaxSegmentIndex + 1 To 10 ' Segment space reserved to 10
                Dim sNewTopic As String = sWLEDTopic & "/" & i.ToString & "/" & sElement
                If MQTTReceiveDictionary.ContainsKey(sNewTopic) Then
                    Dim iRef As Integer = MQTTReceiveDictionary.Item(sNewTopic).Ref
                    If iRef <> -1 Then
                        If hs.DoesRefExist(iRef) Then
                            hs.DeleteDevice(iRef)
                        End If
                        If MQTTReceiveRefDictionary.ContainsKey(iRef) Then
                            MQTTReceiveRefDictionary.Remove(iRef)
                        End If
                    End If
                    ' The source record is removed even when the topic never had a device (Ref
                    ' -1).
                    Database.DeleteSourceRecord(sNewTopic)
                End If
            Next i
        Next
    End Sub


    ''' <summary>
    ''' pageName, user and userRights are not used; every request gets the same page.
    ''' </summary>
    Public Function GetPagePlugin(pageName As String, user As String, userRights As Integer, queryString As Dictionary(Of String, String)) As String
        Return MqttPage(queryString)
    End Function
    Private Function MqttPage(ByVal sQueryString As Dictionary(Of String, String)) As String

        Try

            Return Local_ASP()

        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "LOCAL_PAGE", ex)
            ' A rendering failure is logged, and a short error text is returned as the page body.
            Return " Oops " & ex.Message
        End Try

    End Function

    Private Function Local_ASP() As String
        Try
            Dim stb As New StringBuilder

            ' FormatScreen writes the whole page into the builder. On failure this function
            ' returns an empty string, so MqttPage only catches exceptions raised outside it.
            FormatScreen(stb)

            Dim sCode As String = stb.ToString()
            stb = Nothing
            Return sCode
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "Local_ASP", ex)
            Return ""
        End Try
    End Function

End Class
