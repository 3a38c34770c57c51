' Builds the HTML rows of the association page and the topic/JSON filter pulldowns from shared
' MQTT state. BuildAssociationTableReverse gathers MqttReport entries, first from
' MQTTReceiveDictionary and then from MQTTSendDictionary, into one SortedDictionary whose string
' keys come from the column named in sSort. It then walks that ordered set and writes one "<tr>"
' string per report into arrAssociationTable, a "~"-separated descriptor into arrIndex, and
' row-number lookups into ReceiveRowDictionary and SendRowDictionary. While each shared dictionary
' is enumerated, its protect stack gets a marker pushed and its lock is Reset; the marker is
' popped and the lock Set again after the pass. FilterAssociationTable emits two rows of six
' pulldowns, and each pulldown is built by FilterPulldown under gSegmentProtected and
' SegmentDictionaryLock.
Option Strict Off
Option Explicit On
Imports System.Text

Partial Friend Class MQTTASP


#Region "Build the Association Table for the Association page"
#Disable Warning IDE0079 ' Remove unnecessary suppression
#Disable Warning BC40000 ' Type or member is obsolete
    ''' <summary>
    ''' Works in two phases. First it collects and orders the reports, with a receive pass and then
    ''' a send pass. Then it renders every ordered report as one table row. The results are left in
    ''' arrIndex, arrAssociationTable, ReceiveRowDictionary and SendRowDictionary. iAssocTableSize
    ''' serves as a running key suffix during collection and is left at -1 on every exit path.
    ''' </summary>
    Private Sub BuildAssociationTableReverse()

        Try
            ' Becomes True only when the receive pass throws. In that case the send pass is
            ' skipped and the table is built from whatever the receive pass had already added.
            Dim bR As Boolean = False


            ' Keys must be unique, because SortedDictionary.Add throws on a duplicate key. Every
            ' sort except the Source default appends the running counter to make them unique. For
            ' example, Accept False with a counter of 3 gives "False3".
            Dim _sortedDictionary As New SortedDictionary(Of String, MqttReport)(New classes.ReverseSortComparer)
            Dim MR As MqttReport

            ' The receive side is read only when it holds entries and at least one of
            ' gShowOnlyAccepted or gShowMQTTSourced is set. Otherwise only sent items can appear.
            If MQTTReceiveDictionary.Count > 0 AndAlso (gShowOnlyAccepted OrElse gShowMQTTSourced) Then

                ' The -2 marker is pushed and the lock is Reset before enumerating. Both are
                ' undone after the Try, so they are released even when the pass throws.
                gReceiveProtected.Push(-2)
                MQTTReceiveDictionaryLock.Reset()
                Try

                    If sSort = "Accept" Then
                        For Each MR In MQTTReceiveDictionary.Values
                            ' ContainsValue scans every value already collected, so a report
                            ' object is never added twice. A report must also pass all three Fill
                            ' checks before it is considered.
                            If Not _sortedDictionary.ContainsValue(MR) Then
                                If FillSortRecord(MR) Then
                                    If FillDeviceRecord(MR) Then
                                        If FillSearchRecord(MR) Then
                                            ' Receive-side reports whose Ref is in
                                            ' NonPluginSubscriptionList are left out here. The
                                            ' send pass has no such filter.
                                            If NonPluginSubscriptionList.Contains(MR.Ref) Then
                                                'Nothing
                                            Else
                                                ' The counter is incremented before it is used.
                                                ' Because the method ends by setting it to -1, the
                                                ' first suffix of the next build is 0.
                                                iAssocTableSize += 1
                                                _sortedDictionary.Add(MR.Accept.ToString & iAssocTableSize.ToString, MR)
                                            End If

                                        End If
                                    End If
                                End If

                            End If
                        Next
                    ElseIf sSort = "History" Then
                        For Each MR In MQTTReceiveDictionary.Values
                            If Not _sortedDictionary.ContainsValue(MR) Then
                                If FillSortRecord(MR) Then
                                    If FillDeviceRecord(MR) Then
                                        If FillSearchRecord(MR) Then
                                            If NonPluginSubscriptionList.Contains(MR.Ref) Then
                                                'Nothing
                                            Else
                                                iAssocTableSize += 1
                                                _sortedDictionary.Add(MR.History.ToString & iAssocTableSize.ToString, MR)
                                            End If
                                        End If

                                    End If
                                End If
                            End If
                        Next
                    ElseIf sSort = "Chart" Then
                        For Each MR In MQTTReceiveDictionary.Values
                            If Not _sortedDictionary.ContainsValue(MR) Then
                                If FillSortRecord(MR) Then
                                    If FillDeviceRecord(MR) Then
                                        If FillSearchRecord(MR) Then
                                            If NonPluginSubscriptionList.Contains(MR.Ref) Then
                                                'Nothing
                                            Else
                                                iAssocTableSize += 1
                                                _sortedDictionary.Add(MR.Chart.ToString & iAssocTableSize.ToString, MR)
                                            End If
                                        End If

                                    End If
                                End If
                            End If
                        Next
                    ElseIf sSort = "InfluxDB" Then
                        For Each MR In MQTTReceiveDictionary.Values
                            If Not _sortedDictionary.ContainsValue(MR) Then
                                If FillSortRecord(MR) Then
                                    If FillDeviceRecord(MR) Then
                                        If FillSearchRecord(MR) Then
                                            If NonPluginSubscriptionList.Contains(MR.Ref) Then
                                                'Nothing
                                            Else
                                                iAssocTableSize += 1
                                                _sortedDictionary.Add(MR.InfluxDB.ToString & iAssocTableSize.ToString, MR)
                                            End If
                                        End If

                                    End If
                                End If
                            End If
                        Next
                    ElseIf sSort = "Reject" Then
                        For Each MR In MQTTReceiveDictionary.Values
                            If Not _sortedDictionary.ContainsValue(MR) Then
                                If FillSortRecord(MR) Then
                                    If FillDeviceRecord(MR) Then
                                        If FillSearchRecord(MR) Then
                                            If NonPluginSubscriptionList.Contains(MR.Ref) Then
                                                'Nothing
                                            Else
                                                iAssocTableSize += 1
                                                _sortedDictionary.Add(MR.Reject.ToString & iAssocTableSize.ToString, MR)
                                            End If
                                        End If

                                    End If
                                End If

                            End If
                        Next
                    ElseIf sSort = "Express" Then
                        For Each MR In MQTTReceiveDictionary.Values
                            If Not _sortedDictionary.ContainsValue(MR) Then
                                If FillSortRecord(MR) Then
                                    If FillDeviceRecord(MR) Then
                                        If FillSearchRecord(MR) Then
                                            If NonPluginSubscriptionList.Contains(MR.Ref) Then
                                                'Nothing
                                            Else
                                                iAssocTableSize += 1
                                                _sortedDictionary.Add(MR.Express.ToString & iAssocTableSize.ToString, MR)
                                            End If
                                        End If

                                    End If
                                End If
                            End If
                        Next
                    ElseIf sSort = "Ref" Then
                        For Each MR In MQTTReceiveDictionary.Values
                            If Not _sortedDictionary.ContainsValue(MR) Then
                                If FillSortRecord(MR) Then
                                    If FillDeviceRecord(MR) Then
                                        If FillSearchRecord(MR) Then
                                            If NonPluginSubscriptionList.Contains(MR.Ref) Then
                                                'Nothing
                                            Else
                                                iAssocTableSize += 1
                                                ' Adding 1000000 gives refs below 9000000 the same
                                                ' number of digits, so their text order follows
                                                ' numeric order. For example, ref 42 becomes
                                                ' "1000042" and ref 1234 becomes "1001234", before
                                                ' the counter suffix is appended.
                                                _sortedDictionary.Add((1000000 + MR.Ref).ToString & iAssocTableSize.ToString, MR)
                                            End If
                                        End If
                                    End If

                                End If
                            End If
                        Next

                    ElseIf sSort = "Payload" Then
                        For Each MR In MQTTReceiveDictionary.Values
                            If Not _sortedDictionary.ContainsValue(MR) Then
                                If FillSortRecord(MR) Then
                                    If FillDeviceRecord(MR) Then
                                        If FillSearchRecord(MR) Then
                                            If NonPluginSubscriptionList.Contains(MR.Ref) Then
                                                'Nothing
                                            Else
                                                iAssocTableSize += 1
                                                ' A report with no Payload is left out of the table
                                                ' under this sort, although the counter has already
                                                ' advanced.
                                                If MR.Payload IsNot Nothing Then
                                                    _sortedDictionary.Add(MR.Payload.ToString & iAssocTableSize.ToString, MR)
                                                End If

                                            End If
                                        End If

                                    End If
                                End If
                            End If
                        Next
                    ElseIf sSort = "LastDate" Then
                        For Each MR In MQTTReceiveDictionary.Values
                            If Not _sortedDictionary.ContainsValue(MR) Then
                                If FillSortRecord(MR) Then
                                    If FillDeviceRecord(MR) Then
                                        If FillSearchRecord(MR) Then
                                            If NonPluginSubscriptionList.Contains(MR.Ref) Then
                                                'Nothing
                                            Else
                                                ' Example: an OADate of 45000.5 becomes 1045000.5,
                                                ' which is formatted as "1045000.5000000000", and
                                                ' the counter is then appended.
                                                iAssocTableSize += 1
                                                ' The same offset and a fixed format are applied to
                                                ' the OLE Automation date, so its text has a fixed
                                                ' width before the counter suffix is appended.
                                                _sortedDictionary.Add((1000000 + MR.LastDate.ToOADate).ToString("0000000.0000000000") & iAssocTableSize.ToString, MR)
                                            End If
                                        End If
                                    End If

                                End If
                            End If
                        Next
                    Else
                        ' Under the default sort the key is the Source text itself, with no
                        ' suffix. A second report with the same Source makes Add throw, which ends
                        ' the pass in the Catch. An empty or missing Source falls back to the
                        ' counter, for example "7".
                        For Each MR In MQTTReceiveDictionary.Values
                            If Not _sortedDictionary.ContainsValue(MR) Then
                                If FillSortRecord(MR) Then
                                    If FillDeviceRecord(MR) Then
                                        If FillSearchRecord(MR) Then
                                            If NonPluginSubscriptionList.Contains(MR.Ref) Then
                                                'Nothing
                                            Else
                                                iAssocTableSize += 1
                                                Dim s As String
                                                If MR.Source Is Nothing OrElse MR.Source = "" Then
                                                    s = iAssocTableSize.ToString
                                                Else
                                                    s = MR.Source
                                                End If
                                                _sortedDictionary.Add(s, MR)
                                            End If
                                        End If

                                    End If
                                End If
                            End If
                        Next
                    End If

                Catch ex As Exception
                    bR = True
                    ' A failure is logged and the lock is still released below. Rows collected
                    ' before the exception are kept.
                    hsWritelogEx("branelorMQTT Debug", "BuildAssociationTable Receive", ex)
                End Try

                ' This is set to -2 after every receive pass, whether it completed or threw.
                gReceiveProtected2 = -2
                ' The Count check keeps Pop from being called on an empty stack.
                If gReceiveProtected.Count > 0 Then
                    gReceiveProtected.Pop()
                End If
                ' Set is reached on both the success and the exception paths, so waiters on the
                ' receive lock are released.
                MQTTReceiveDictionaryLock.Set()
            End If

            ' The send pass runs when the receive pass was skipped or completed. It is skipped
            ' only when the receive pass threw.
            If Not bR Then

                ' The send side uses its own stack and lock, with a -5 marker.
                gSendProtected.Push(-5)
                MQTTSendDictionaryLock.Reset()
                Try


                    If sSort = "Accept" Then
                        For Each MR In MQTTSendDictionary.Values
                            ' A report object already added by the receive pass is skipped here,
                            ' so it gets only one row.
                            If Not _sortedDictionary.ContainsValue(MR) Then
                                If FillSortRecord(MR) Then
                                    If FillDeviceRecord(MR) Then
                                        If FillSearchRecord(MR) Then
                                            ' Unlike the receive pass, the send pass does not
                                            ' filter on NonPluginSubscriptionList.
                                            iAssocTableSize += 1
                                            _sortedDictionary.Add(MR.Accept.ToString & iAssocTableSize.ToString, MR)
                                        End If
                                    End If

                                End If
                            End If
                        Next
                    ElseIf sSort = "History" Then
                        For Each MR In MQTTSendDictionary.Values
                            If Not _sortedDictionary.ContainsValue(MR) Then
                                If FillSortRecord(MR) Then
                                    If FillDeviceRecord(MR) Then
                                        If FillSearchRecord(MR) Then
                                            iAssocTableSize += 1
                                            _sortedDictionary.Add(MR.History.ToString & iAssocTableSize.ToString, MR)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    ElseIf sSort = "Reject" Then
                        For Each MR In MQTTSendDictionary.Values
                            If Not _sortedDictionary.ContainsValue(MR) Then
                                If FillSortRecord(MR) Then
                                    If FillDeviceRecord(MR) Then
                                        If FillSearchRecord(MR) Then
                                            iAssocTableSize += 1
                                            _sortedDictionary.Add(MR.Reject.ToString & iAssocTableSize.ToString, MR)
                                        End If
                                    End If

                                End If
                            End If
                        Next
                    ElseIf sSort = "Express" Then
                        For Each MR In MQTTSendDictionary.Values
                            If Not _sortedDictionary.ContainsValue(MR) Then
                                If FillSortRecord(MR) Then
                                    If FillDeviceRecord(MR) Then
                                        If FillSearchRecord(MR) Then
                                            iAssocTableSize += 1
                                            _sortedDictionary.Add(MR.Express.ToString & iAssocTableSize.ToString, MR)
                                        End If
                                    End If

                                End If
                            End If
                        Next
                    ElseIf sSort = "Ref" Then
                        For Each MR In MQTTSendDictionary.Values
                            If Not _sortedDictionary.ContainsValue(MR) Then
                                If FillSortRecord(MR) Then
                                    If FillDeviceRecord(MR) Then
                                        If FillSearchRecord(MR) Then
                                            iAssocTableSize += 1
                                            _sortedDictionary.Add((1000000 + MR.Ref).ToString & iAssocTableSize.ToString, MR)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    ElseIf sSort = "Chart" Then
                        For Each MR In MQTTSendDictionary.Values
                            If Not _sortedDictionary.ContainsValue(MR) Then
                                If FillSortRecord(MR) Then
                                    If FillDeviceRecord(MR) Then
                                        If FillSearchRecord(MR) Then
                                            iAssocTableSize += 1
                                            _sortedDictionary.Add(MR.Chart.ToString & iAssocTableSize.ToString, MR)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    ElseIf sSort = "InfluxDB" Then
                        For Each MR In MQTTSendDictionary.Values
                            If Not _sortedDictionary.ContainsValue(MR) Then
                                If FillSortRecord(MR) Then
                                    If FillDeviceRecord(MR) Then
                                        If FillSearchRecord(MR) Then
                                            iAssocTableSize += 1
                                            _sortedDictionary.Add(MR.InfluxDB.ToString & iAssocTableSize.ToString, MR)
                                        End If
                                    End If
                                End If
                            End If
                        Next

                    ElseIf sSort = "Payload" Then
                        For Each MR In MQTTSendDictionary.Values
                            If Not _sortedDictionary.ContainsValue(MR) Then
                                If FillSortRecord(MR) Then
                                    If FillDeviceRecord(MR) Then
                                        If FillSearchRecord(MR) Then
                                            ' A missing Payload or a duplicate key throws inside
                                            ' this local Try. The report is then skipped silently
                                            ' instead of aborting the whole send pass, and the
                                            ' counter has still advanced.
                                            Try
                                                iAssocTableSize += 1
                                                _sortedDictionary.Add(MR.Payload.ToString & iAssocTableSize.ToString, MR)
                                            Catch

                                            End Try

                                        End If
                                    End If
                                End If
                            End If
                        Next

                    ElseIf sSort = "LastDate" Then
                        For Each MR In MQTTSendDictionary.Values
                            If Not _sortedDictionary.ContainsValue(MR) Then
                                If FillSortRecord(MR) Then
                                    If FillDeviceRecord(MR) Then
                                        If FillSearchRecord(MR) Then
                                            iAssocTableSize += 1
                                            _sortedDictionary.Add((1000000 + MR.LastDate.ToOADate).ToString("0000000.0000000000") & iAssocTableSize.ToString, MR)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    Else
                        ' Uses the same Source-or-counter keying as the receive default. A
                        ' duplicate Source is likewise caught by the outer Catch of this pass.
                        For Each MR In MQTTSendDictionary.Values
                            If Not _sortedDictionary.ContainsValue(MR) Then
                                If FillSortRecord(MR) Then
                                    If FillDeviceRecord(MR) Then
                                        If FillSearchRecord(MR) Then
                                            iAssocTableSize += 1
                                            Dim s As String
                                            If MR.Source Is Nothing OrElse MR.Source = "" Then
                                                s = iAssocTableSize.ToString
                                            Else
                                                s = MR.Source
                                            End If
                                            _sortedDictionary.Add(s, MR)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If

                Catch ex As Exception
                    bR = True
                    ' The failure is logged, and the pop and Set that follow still run.
                    hsWritelogEx("branelorMQTT Debug", "BuildAssociationTable Send2", ex)
                End Try
                If gSendProtected.Count > 0 Then
                    gSendProtected.Pop()
                End If
                MQTTSendDictionaryLock.Set()
            End If

            ' ReDim with an upper bound of Count allocates Count+1 slots. Rows fill slots 0 to
            ' Count-1, and the last slot stays Nothing.
            Dim iTableSize As Integer = _sortedDictionary.Count
            ReDim arrIndex(iTableSize)
            ReDim arrAssociationTable(iTableSize)

            Dim StringBuilderTD As New StringBuilder

            Dim iCurrentRow As Integer = 0

            Dim Style As String
            Dim sTopic As String = ""
            Dim sPayload As String = ""
            Dim bDoneWithTemp As Boolean
            ' Both lookups are replaced on every build. Received rows are keyed by Source and sent
            ' rows by Ref, and each maps to the zero-based row index text.
            SendRowDictionary = New Dictionary(Of Integer, String)
            ReceiveRowDictionary = New Dictionary(Of String, String)

            Dim StringBuilder As New StringBuilder
            Dim lListToRemember As New List(Of String)


            If _sortedDictionary.Count > 0 Then
                hsWritelog("branelorMQTT Debug", "Sort > 0 ")
                ' Rows are emitted in the order given by the sorted dictionary's comparer, so the
                ' row number reflects the chosen sort.
                For Each MR In _sortedDictionary.Values

                    StringBuilder.Clear()
                    StringBuilder.Append("<tr>")

                    ' sIndex holds the zero-based row number taken before the increment. After the
                    ' increment iCurrentRow is one-based, which is why the arrays below are
                    ' written at iCurrentRow - 1.
                    Dim sIndex As String = iCurrentRow.ToString()
                    iCurrentRow += 1
                    ' A PluginDevice of 0 sends the report down the sent-item branch. Any other
                    ' value is rendered as a received topic.
                    bDoneWithTemp = (MR.PluginDevice = 0)

                    Dim sRef As String = MR.Ref.ToString
                    Dim iRef As Integer = MR.Ref

                    Dim iColon As Integer


                    ' InStr returns 0 when there is no colon, including for an empty or Nothing
                    ' Source. iColon then selects the arrPluginStyle entry and becomes the last
                    ' field of the row descriptor.
                    If InStr(MR.Source, ":") = 0 Then
                        iColon = 0
                    Else
                        iColon = 1
                    End If

                    If NonPluginSubscriptionList.Contains(MR.Ref) Then
                        ' Alternating styles use the one-based row number, so the first row takes
                        ' element 1 and the second takes element 0.
                        Style = arrHistoryStyle(iCurrentRow Mod 2)
                    Else
                        If bDoneWithTemp = False Then ' temp source devices are null
                            Style = arrPluginStyle(iColon)
                        Else
                            Style = arrNonPluginStyle(iCurrentRow Mod 2)
                        End If
                    End If

                    ' The descriptor has the form Source~Ref~true/false~flag. For example, Source
                    ' "home/temp" with Ref 57 and PluginDevice 1 gives "home/temp~57~false~0".
                    ' With PluginDevice 2 the flag is "Parent" instead.
                    arrIndex(iCurrentRow - 1) = MR.Source & "~" & sRef & "~" & bDoneWithTemp.ToString.ToLower & "~"
                    If MR.PluginDevice = 2 Then
                        arrIndex(iCurrentRow - 1) = arrIndex(iCurrentRow - 1) & "Parent"
                    Else
                        arrIndex(iCurrentRow - 1) = arrIndex(iCurrentRow - 1) & iColon.ToString
                    End If


                    ' Every column helper receives sIndex, so the controls it produces are tied to
                    ' this row number.
                    StringBuilder.Append(FormatCell(SequenceColumn(sIndex, MR), Style, "1", "Center"))

                    ' When gRandOcheckboxes is set, two extra leading columns are added to every
                    ' row, both received and sent.
                    If gRandOcheckboxes Then
                        StringBuilder.Append(FormatCell(ObsoleteColumn(sIndex, False, True), Style, "1", "Center"))

                        StringBuilder.Append(FormatCell(RejectColumn(sIndex, MR), Style, "1", "Center"))

                    End If

                    StringBuilder.Append(FormatCell(ExpressColumn(sIndex, MR), Style, "1", "Center"))

                    If bDoneWithTemp = False Then ' temp source devices are null
                        ' Add throws if two received rows share a Source. The outer Catch would
                        ' then stop rendering, leaving the later slots empty.
                        ReceiveRowDictionary.Add(MR.Source, sIndex)

                        StringBuilder.Append(FormatCell(AcceptColumn(sIndex, MR, "Check to associate new HS Device with MQTT Topic.  If Topic is to be associated with existing HS Device then use the Ref box to the right to enter the non-plugin Device Reference."), Style, "1", "Center"))

                        StringBuilder.Append(FormatCell(RefColumn(sIndex, MR), Style, "1", "Center"))
                        ' A PluginDevice 2 row shows only its HTML-encoded Source in one spanning
                        ' cell. The span of 6 or 3 equals the cells the other branch would emit:
                        ' Topic, Payload, History, Chart, Influx and Date, or just Topic, Payload
                        ' and Date.
                        If MR.PluginDevice = 2 Then
                            Dim iSpan As Integer
                            If gHandDcheckboxes Then iSpan = 6 Else iSpan = 3

                            StringBuilderTD.Clear()
                            StringBuilderTD.Append("<div id='")
                            ' The div id is "K" followed by the row index, so each row's Source
                            ' cell has a distinct id.
                            StringBuilderTD.Append("K" & sIndex)
                            StringBuilderTD.Append("'>")
                            StringBuilderTD.Append(System.Net.WebUtility.HtmlEncode(MR.Source))
                            StringBuilderTD.Append("</div>")

                            StringBuilder.Append(FormatCell(StringBuilderTD.ToString, Style, iSpan.ToString, "Left"))


                        Else

                            StringBuilder.Append(FormatCell(TopicColumn(sIndex, MR), Style, "1", "Left"))
                            StringBuilder.Append(FormatCell(PayloadColumn(sIndex, MR), Style, "1", "Left"))

                            If gHandDcheckboxes Then
                                StringBuilder.Append(FormatCell(HistoryColumn(sIndex, MR), Style, "1", "Left"))
                                ' When hs.IsRefDevice returns True, two blank cells replace the
                                ' chart and influx cells so the column count stays the same.
                                If hs.IsRefDevice(MR.Ref) Then
                                    StringBuilder.Append(FormatCell("&nbsp;", Style, "1", "Left"))

                                    StringBuilder.Append(FormatCell("&nbsp;", Style, "1", "Left"))
                                Else
                                    StringBuilder.Append(FormatCell(ChartColumn(sIndex, MR), Style, "1", "Left"))
                                    StringBuilder.Append(FormatCell(InfluxColumn(sIndex, MR), Style, "1", "Left"))
                                End If

                            End If
                            StringBuilder.Append(FormatCell(DateColumn(sIndex, MR), Style, "1", "Left"))


                        End If

                    Else ' sent item
                        ' Sent rows are looked up by Ref. A duplicate Ref would make Add throw
                        ' into the outer Catch.
                        SendRowDictionary.Add(iRef, sIndex)
                        StringBuilder.Append(FormatCell(AcceptColumn(sIndex, MR, "Check to associate the HS Device with Pub/Sub Topics.  The Topic selection boxes will appear after 'A' checked."), Style, "1", "Center"))
                        StringBuilder.Append(FormatCell(RefColumn(sIndex, MR), Style, "1", "Center"))
                        StringBuilder.Append(FormatCell(HSTopicColumn(sIndex, MR), Style, "1", "Left"))
                        StringBuilder.Append(FormatCell(PayloadColumn(sIndex, MR), Style, "1", "Left"))
                        If gHandDcheckboxes Then
                            StringBuilder.Append(FormatCell(HistoryColumn(sIndex, MR), Style, "1", "Left"))
                            StringBuilder.Append(FormatCell(ChartColumn(sIndex, MR), Style, "1", "Left"))
                            StringBuilder.Append(FormatCell(InfluxColumn(sIndex, MR), Style, "1", "Left"))
                        End If

                        StringBuilder.Append(FormatCell(DateColumn(sIndex, MR), Style, "1", "Left"))
                    End If
                    MR = Nothing

                    StringBuilder.Append("</tr>")
                    ' The finished row is stored at its zero-based position, matching the arrIndex
                    ' entry written above.
                    arrAssociationTable(iCurrentRow - 1) = StringBuilder.ToString
                Next 'MR
            End If

            ' Resetting to -1 means the next build's first key suffix is 0.
            iAssocTableSize = -1
            _sortedDictionary = Nothing
        Catch ex As Exception
            ' On a failure the arrays keep the rows already built, and the remaining slots stay
            ' Nothing.
            hsWritelogEx(PLUGIN_NAME, "BuildAssociationTableReverse ", ex)
            iAssocTableSize = -1
        End Try
    End Sub
#Enable Warning BC40000 ' Type or member is obsolete
#Enable Warning IDE0079 ' Remove unnecessary suppression

#End Region

#Region "Build the Filter Table for the action Trigger page"


#Region "Filters"

    ''' <summary>
    ''' Creates the table with the various MQTT Topic and Payload filters
    ''' </summary>
    ''' <remarks>each filter combo box onchange is converted into an array</remarks>
    Private Sub FilterAssociationTable(fsg As StringBuilder, iTab As Integer)

        ' The header and button cells span 6 columns to match the six pulldowns in each filter row
        ' below.
        fsg.Append("<p><table  align='center' frame='void'><tr>")

        Dim iJsonItem As Integer
        Dim StringBuilder As New StringBuilder

        fsg.Append(FormatCell("Filter by Mqtt Topic and JSON Payload Key", "Class=""tableheader"" ", "6", "Center"))

        fsg.Append("<tr><tr>")

        StringBuilder.Append("<center><table><tr><td>")
        ' Both button ids end with iTab, so each tab gets its own pair of controls.
        StringBuilder.Append(JuiButton(MyPageId & "ClearTopicFilter" & iTab.ToString, "Clear Filters", "Press to clear all Topic/JSON pull-down filters", ""))
        StringBuilder.Append("</td><td>")
        StringBuilder.Append(JuiButton(MyPageId & "RebuildTopicFilter" & iTab.ToString, "Rebuild Filters", "Press to reconstruct all Topic/JSON pull-down filters", ""))
        StringBuilder.Append("</td></tr></table></center>")

        fsg.Append(FormatCell(StringBuilder.ToString, "Class=""tableheader"" ", "6", "Center"))

        fsg.Append("</tr><tr>")
        Dim sTipText As String = "Filter on Topic Segment # "

        Try

            ' Items 1 to 6 are the topic segments. Each uses gFilter and SegmentDictionary at
            ' index iJsonItem - 1 and is labelled T1 to T6.
            For iJsonItem = 1 To 6
                ' AndAlso binds tighter than OrElse. A filter is therefore cleared to "" when it
                ' is Nothing, or when it is non-empty and no longer present in that segment's
                ' list, so a stale selection is dropped.
                If gFilter(iJsonItem - 1) Is Nothing OrElse gFilter(iJsonItem - 1) <> "" AndAlso Not SegmentDictionary(iJsonItem - 1).Contains(gFilter(iJsonItem - 1)) Then
                    gFilter(iJsonItem - 1) = ""
                End If
                fsg.Append(FormatCell("T" & iJsonItem & "&nbsp;" & FilterPulldown(SegmentDictionary, CShort(iJsonItem), gFilter(iJsonItem - 1), "SegmentFilter" & iTab.ToString, sTipText & iJsonItem.ToString), "Class=""tableheader"" ", "1", "Left"))
            Next iJsonItem
            fsg.Append("</tr><tr>")


            sTipText = "Filter on JSON Segment Key # "

            ' Items 7 to 12 are the JSON keys, labelled J1 to J6. For example, item 9 shows "J3",
            ' uses gFilter(8), and its dropdown is named MyPageId & "SegmentFilter" & iTab & "9".
            For iJsonItem = 7 To 12
                If gFilter(iJsonItem - 1) Is Nothing OrElse gFilter(iJsonItem - 1) <> "" AndAlso Not SegmentDictionary(iJsonItem - 1).Contains(gFilter(iJsonItem - 1)) Then
                    gFilter(iJsonItem - 1) = ""
                End If
                fsg.Append(FormatCell("J" & (iJsonItem - 6) & "&nbsp;" & FilterPulldown(SegmentDictionary, CShort(iJsonItem), gFilter(iJsonItem - 1), "SegmentFilter" & iTab.ToString, sTipText & (iJsonItem - 6).ToString), "Class=""tableheader"" ", "1", "Left"))
            Next iJsonItem
            ' The inner table is closed only when both loops complete. After an exception the
            ' markup is left open and the error is logged.
            fsg.Append("</table>")
        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "FilterAssociationTable2", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the pull down combobox with the proper drop down values for the segment index given
    ''' </summary>
    Private Function FilterPulldown(SegmentDictionary() As List(Of String), iSegment As Int16, sSelected As String, sName As String, sToolTip As String) As String
        ' Looks up the list for the one-based iSegment in the SegmentDictionary array and returns
        ' the markup of one JuiDropdown, with sSelected preselected when it is present.
        Dim SegmentList As New StringBuilder

        Dim sSegment As String
        Dim sCombo As String = ""
        Dim bFirst As Boolean = False
        ' The defaults are a single blank option at index 0. A missing or empty segment list
        ' therefore yields a dropdown with only the blank entry.
        Dim vals(0) As String
        vals(0) = ""
        Dim iSelectedItemIndex As Integer = 0

        ' The segment lock is held while the list is enumerated. It is released after the Try on
        ' both paths.
        gSegmentProtected.Push(-2)
        SegmentDictionaryLock.Reset()
        Try

            With SegmentList
                If SegmentDictionary(iSegment - 1) IsNot Nothing AndAlso SegmentDictionary(iSegment - 1).Count > 0 Then
                    ' The SortedSet removes duplicates and orders the options. The empty string
                    ' sorts before any non-empty text, so the blank option comes first.
                    Dim lR As New SortedSet(Of String)


                    lR.Add("")
                    For Each sS As String In SegmentDictionary(iSegment - 1)
                        lR.Add(sS)
                    Next

                    Dim iT As Integer = lR.Count
                    ' ReDim Preserve with an upper bound of iT gives iT+1 slots, and the last slot
                    ' stays Nothing. For example, the list {"b","a","b"} gives "", "a", "b" and
                    ' one unused slot.
                    ReDim Preserve vals(iT)

                    Dim iCounter As Integer = -1
                    For Each sSegment In lR
                        iCounter += 1
                        vals(iCounter) = sSegment
                        ' If sSelected is not among the options, the index stays 0, which is the
                        ' blank entry. With the example above, a selection of "b" gives index 2.
                        If sSelected = sSegment Then iSelectedItemIndex = iCounter
                    Next
                    If iSelectedItemIndex = -1 Then
                        ReDim Preserve vals(vals.Length)
                        vals(vals.Length - 1) = sSelected
                        iSelectedItemIndex = vals.Length - 1
                    End If

                End If
                ' The control name combines MyPageId, the caller's name and the segment number.
                ' With the caller's "SegmentFilter" & iTab, this gives a distinct name per tab and
                ' per segment.
                .Append(JuiDropdown(MyPageId & sName & iSegment.ToString, vals, iSelectedItemIndex, sToolTip & iSegment.ToString, ""))
                sCombo = .ToString

            End With
            SegmentList = Nothing
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "FilterPulldown", ex)
            ' An exception returns an empty string, so the caller's cell holds only its label.
            sCombo = ""
        End Try
        ' The pop is guarded by Count, and the Set runs whether or not the Try succeeded.
        If gSegmentProtected.Count > 0 Then gSegmentProtected.Pop()
        SegmentDictionaryLock.Set()
        Return sCombo

    End Function

#End Region


#End Region


End Class
