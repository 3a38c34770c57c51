' Collects MqttReport records from the receive dictionary and the send dictionary into a
' SortedDictionary and renders them as the rows of an HTML association table. Each record must
' pass FillSortRecord, FillDeviceRecord and FillSearchRecord. Its sort key comes from the column
' named in sSort, so the key order is the row order. Each pass over a dictionary pushes a marker
' onto a protection stack and calls Reset on that dictionary's lock, then pops the marker and
' calls Set after its Catch; an exception in a pass sets bError, which skips the later passes. The
' sorted records are then turned into row HTML in arrAssociationTable, a tilde-separated
' descriptor per row in arrIndex, and index lookups in ReceiveRowDictionary and SendRowDictionary,
' with iAssocTableSize serving as the running key counter.
#Region "Imports"
Imports System.Text
Imports System.Web
Imports System.Collections.Generic
Imports MQTTnet
Imports MQTTnet.Client.Subscribing
Imports MQTTnet.Exceptions
#End Region

Partial Friend Class MQTTASP

    ''' <summary>
    ''' Rebuilds arrIndex, arrAssociationTable, ReceiveRowDictionary and SendRowDictionary from
    ''' scratch on each call, using sSort for the order and the g-prefixed option flags for which
    ''' columns appear; any exception not caught by an inner handler is logged and leaves
    ''' iAssocTableSize at -1.
    ''' </summary>
    Private Sub BuildAssociationTableForward()

        Try
            ' Build association Table.
            ' Table lines start with the Topics in MQTTReceiveDictionary followed by the HS Devices in MQTTSendDictionary.

            'arrIndex(#) = Topic~HSDeviceRef~PluginTopic~Parent or Trigger (1 when Topic contains ":")

            Dim MqttMsg As MqttReport
            ' Set by a failing pass so that later passes are skipped; the table is still rendered
            ' from whatever records were added before the failure.
            Dim bError As Boolean = False
            ' Keyed by text, so rows come out in the string order of the keys; every key carries
            ' the running counter (or, for the device order, the Source text) so records with
            ' equal column values do not collide.
            Dim sort As New SortedDictionary(Of String, MqttReport)

            '--------------------------------------------------------
            'Insert records into sort table from receive dictionary
            '--------------------------------------------------------
            If MQTTReceiveDictionary.Count > 0 AndAlso (gShowOnlyAccepted OrElse gShowMQTTSourced) Then
                ' The receive pass runs only when there are received topics and one of the two
                ' display options is on; the pushed -1 is popped after the Try, whether or not a
                ' loop threw.
                gReceiveProtected.Push(-1)
                ' Reset is called before enumerating and the matching Set comes after the Catch,
                ' so it still runs when a loop throws.
                MQTTReceiveDictionaryLock.Reset()
                Try

                    ' Every case below applies the same filters and differs only in the text the
                    ' key starts with; Case Else handles the device order and any sSort value not
                    ' listed.
                    Select Case sSort
                        Case "Accept"
                            For Each MqttMsg In MQTTReceiveDictionary.Values
                                ' ContainsValue scans all values already added, so an MqttReport
                                ' object reached a second time is listed once.
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                ' A record is added only when all three Fill checks return True;
                                ' the first False skips it without running the remaining checks.
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                ' Received records whose Ref is in NonPluginSubscriptionList are
                                ' left out of every receive ordering.
                                If NonPluginSubscriptionList.Contains(MqttMsg.Ref) Then Continue For
                                ' Incremented before use; after a previous run ends it holds -1,
                                ' so the first record added gets counter 0.
                                iAssocTableSize += 1
                                ' The counter is appended without a separator, so within one
                                ' column value ties are ordered by counter text, not number: a
                                ' value ending in counter 10 sorts before the same value ending in
                                ' counter 2.
                                sort.Add(MqttMsg.Accept.ToString & iAssocTableSize.ToString, MqttMsg)
                            Next

                        Case "History"
                            For Each MqttMsg In MQTTReceiveDictionary.Values
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                If NonPluginSubscriptionList.Contains(MqttMsg.Ref) Then Continue For
                                iAssocTableSize += 1
                                sort.Add(MqttMsg.History.ToString & iAssocTableSize.ToString, MqttMsg)
                            Next

                        Case "Chart"
                            For Each MqttMsg In MQTTReceiveDictionary.Values
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                If NonPluginSubscriptionList.Contains(MqttMsg.Ref) Then Continue For
                                iAssocTableSize += 1
                                sort.Add(MqttMsg.Chart.ToString & iAssocTableSize.ToString, MqttMsg)
                            Next

                        Case "InfluxDB"
                            For Each MqttMsg In MQTTReceiveDictionary.Values
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                If NonPluginSubscriptionList.Contains(MqttMsg.Ref) Then Continue For
                                iAssocTableSize += 1
                                sort.Add(MqttMsg.InfluxDB.ToString & iAssocTableSize.ToString, MqttMsg)
                            Next

                        Case "Reject"
                            For Each MqttMsg In MQTTReceiveDictionary.Values
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                If NonPluginSubscriptionList.Contains(MqttMsg.Ref) Then Continue For
                                iAssocTableSize += 1
                                sort.Add(MqttMsg.Reject.ToString & iAssocTableSize.ToString, MqttMsg)
                            Next

                        Case "Express"
                            For Each MqttMsg In MQTTReceiveDictionary.Values
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                If NonPluginSubscriptionList.Contains(MqttMsg.Ref) Then Continue For
                                iAssocTableSize += 1
                                sort.Add(MqttMsg.Express.ToString & iAssocTableSize.ToString, MqttMsg)
                            Next

                        Case "Ref"
                            For Each MqttMsg In MQTTReceiveDictionary.Values
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                If NonPluginSubscriptionList.Contains(MqttMsg.Ref) Then Continue For
                                iAssocTableSize += 1
                                ' Adding 1000000 gives refs from 0 to 8999999 a fixed width of
                                ' seven digits, so text order follows numeric order: Ref 42 with
                                ' counter 7 becomes 1000042 then 7, key "10000427".
                                sort.Add((1000000 + MqttMsg.Ref).ToString & iAssocTableSize.ToString, MqttMsg)
                            Next

                        Case "Payload"
                            For Each MqttMsg In MQTTReceiveDictionary.Values
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                If NonPluginSubscriptionList.Contains(MqttMsg.Ref) Then Continue For
                                iAssocTableSize += 1
                                ' A record with no Payload is not added, but it has already used a
                                ' counter value, which only leaves a gap in the tie-breaking
                                ' numbers.
                                If MqttMsg.Payload IsNot Nothing Then sort.Add(MqttMsg.Payload.ToString & iAssocTableSize.ToString, MqttMsg)
                            Next

                        Case "LastDate"
                            For Each MqttMsg In MQTTReceiveDictionary.Values
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                If NonPluginSubscriptionList.Contains(MqttMsg.Ref) Then Continue For
                                iAssocTableSize += 1
                                ' The 1000000 offset and the fixed format keep the OADate text at
                                ' a fixed width, so text comparison follows date order. The
                                ' counter then only breaks ties.
                                sort.Add((1000000.0 + MqttMsg.LastDate.ToOADate).ToString("0000000.0000000000") & iAssocTableSize.ToString, MqttMsg)
                            Next

                        ' The device order keys by the topic text itself, so rows are ordered
                        ' alphabetically by Source.
                        Case Else 'Device
                            For Each MqttMsg In MQTTReceiveDictionary.Values
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                If NonPluginSubscriptionList.Contains(MqttMsg.Ref) Then Continue For
                                iAssocTableSize += 1
                                Dim sSource As String
                                ' An empty or missing Source falls back to the counter text so the
                                ' record still gets a key.
                                If MqttMsg.Source Is Nothing OrElse MqttMsg.Source = "" Then
                                    sSource = iAssocTableSize.ToString
                                Else
                                    sSource = MqttMsg.Source
                                End If
                                ' Add throws if another record already used the same Source (or a
                                ' Source equal to a counter string); the Catch below then sets
                                ' bError and the send passes are skipped.
                                sort.Add(sSource, MqttMsg)
                            Next

                    End Select

                Catch ex As Exception
                    ' The remaining receive records are not added, and bError also stops both send
                    ' passes.
                    bError = True
                    hsCommon.hsWritelogEx("branelorMQTT Debug", "BuildAssociationTable Receive", ex)
                End Try
                ' Runs after the Try, so the flag is reset and the marker popped even when a loop
                ' threw; the Count check keeps Pop from throwing on an empty stack.
                gReceiveProtected2 = -1
                If gReceiveProtected.Count > 0 Then gReceiveProtected.Pop()
                ' Set runs on both the normal and the exception path of the receive pass.
                MQTTReceiveDictionaryLock.Set()
            End If

            '-------------------------------------------------------
            'Insert records into sort table from Send dictionary
            '-------------------------------------------------------
            If bError = False Then
                ' The send dictionary is enumerated under its own stack marker and lock, using the
                ' same Reset-then-Set pattern as the receive pass.
                gSendProtected.Push(-4)
                MQTTSendDictionaryLock.Reset()
                Try
                    ' Send records use the same key rules as receive records; apart from Case
                    ' Else, NonPluginSubscriptionList is not checked here, so send records with
                    ' those Refs are listed.
                    Select Case sSort
                        Case "Accept"
                            For Each MqttMsg In MQTTSendDictionary.Values
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                iAssocTableSize += 1
                                sort.Add(MqttMsg.Accept.ToString & iAssocTableSize.ToString, MqttMsg)
                            Next

                        Case "History"
                            For Each MqttMsg In MQTTSendDictionary.Values
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                iAssocTableSize += 1
                                sort.Add(MqttMsg.History.ToString & iAssocTableSize.ToString, MqttMsg)
                            Next

                        Case "Reject"
                            For Each MqttMsg In MQTTSendDictionary.Values
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                iAssocTableSize += 1
                                sort.Add(MqttMsg.Reject.ToString & iAssocTableSize.ToString, MqttMsg)
                            Next

                        Case "Express"
                            For Each MqttMsg In MQTTSendDictionary.Values
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                iAssocTableSize += 1
                                sort.Add(MqttMsg.Express.ToString & iAssocTableSize.ToString, MqttMsg)
                            Next

                        Case "Ref"
                            For Each MqttMsg In MQTTSendDictionary.Values
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                iAssocTableSize += 1
                                sort.Add((1000000 + MqttMsg.Ref).ToString & iAssocTableSize.ToString, MqttMsg)
                            Next

                        Case "Chart"
                            For Each MqttMsg In MQTTSendDictionary.Values
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                iAssocTableSize += 1
                                sort.Add(MqttMsg.Chart.ToString & iAssocTableSize.ToString, MqttMsg)
                            Next

                        Case "InfluxDB"
                            For Each MqttMsg In MQTTSendDictionary.Values
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                iAssocTableSize += 1
                                sort.Add(MqttMsg.InfluxDB.ToString & iAssocTableSize.ToString, MqttMsg)
                            Next

                        Case "Payload"
                            For Each MqttMsg In MQTTSendDictionary.Values
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                Try
                                    iAssocTableSize += 1
                                    ' Any exception building this key or adding it, including a
                                    ' record with no Payload, is swallowed, so that record is left
                                    ' out while the loop goes on.
                                    sort.Add(MqttMsg.Payload.ToString & iAssocTableSize.ToString, MqttMsg)
                                Catch
                                End Try
                            Next

                        Case "LastDate"
                            For Each MqttMsg In MQTTSendDictionary.Values
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                iAssocTableSize += 1
                                sort.Add((1000000.0 + MqttMsg.LastDate.ToOADate).ToString("0000000.0000000000") & iAssocTableSize.ToString, MqttMsg)
                            Next

                        Case Else 'Device
                            ' Enumerates key/value pairs rather than Values, but uses only the
                            ' value; the Integer key is not read.
                            For Each MqttPair As KeyValuePair(Of Integer, MqttReport) In MQTTSendDictionary
                                MqttMsg = MqttPair.Value
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                ' In the device order, send records whose Ref is in
                                ' NonPluginSubscriptionList are left out of this pass.
                                If NonPluginSubscriptionList.Contains(MqttMsg.Ref) Then Continue For

                                iAssocTableSize += 1

                                Dim sSource As String
                                If MqttMsg.Source Is Nothing OrElse MqttMsg.Source = "" Then
                                    sSource = iAssocTableSize.ToString
                                Else
                                    sSource = MqttMsg.Source
                                End If
                                sort.Add(sSource, MqttMsg)

                            Next
                    End Select
                Catch ex As Exception
                    bError = True
                    ' Send-pass failures are written under the same log label as receive-pass
                    ' failures.
                    hsCommon.hsWritelogEx("branelorMQTT Debug", "BuildAssociationTable Receive", ex)
                End Try
                ' The receive flag is reset here too; the send stack marker is popped only when
                ' the stack is not empty.
                gReceiveProtected2 = -1
                If gSendProtected.Count > 0 Then gSendProtected.Pop()
                MQTTSendDictionaryLock.Set()
            End If

            '-------------------------------------------------------
            'Insert records into sort table from Send dictionary
            '-------------------------------------------------------
            If bError = False Then
                ' Runs a second pass over the send dictionary only when the earlier passes did not
                ' fail; records already in the table are skipped by ContainsValue, so this pass
                ' adds only records not added before.
                gSendProtected.Push(-4)
                MQTTSendDictionaryLock.Reset()
                Try
                    ' The case bodies repeat the first send pass, so keys continue from the same
                    ' counter and cannot collide with earlier counter-based keys.
                    Select Case sSort
                        Case "Accept"
                            For Each MqttMsg In MQTTSendDictionary.Values
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                iAssocTableSize += 1
                                sort.Add(MqttMsg.Accept.ToString & iAssocTableSize.ToString, MqttMsg)
                            Next

                        Case "History"
                            For Each MqttMsg In MQTTSendDictionary.Values
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                iAssocTableSize += 1
                                sort.Add(MqttMsg.History.ToString & iAssocTableSize.ToString, MqttMsg)
                            Next

                        Case "Reject"
                            For Each MqttMsg In MQTTSendDictionary.Values
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                iAssocTableSize += 1
                                sort.Add(MqttMsg.Reject.ToString & iAssocTableSize.ToString, MqttMsg)
                            Next

                        Case "Express"
                            For Each MqttMsg In MQTTSendDictionary.Values
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                iAssocTableSize += 1
                                sort.Add(MqttMsg.Express.ToString & iAssocTableSize.ToString, MqttMsg)
                            Next

                        Case "Ref"
                            For Each MqttMsg In MQTTSendDictionary.Values
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                iAssocTableSize += 1
                                sort.Add((1000000 + MqttMsg.Ref).ToString & iAssocTableSize.ToString, MqttMsg)
                            Next

                        Case "Chart"
                            For Each MqttMsg In MQTTSendDictionary.Values
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                iAssocTableSize += 1
                                sort.Add(MqttMsg.Chart.ToString & iAssocTableSize.ToString, MqttMsg)
                            Next

                        Case "InfluxDB"
                            For Each MqttMsg In MQTTSendDictionary.Values
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                iAssocTableSize += 1
                                sort.Add(MqttMsg.InfluxDB.ToString & iAssocTableSize.ToString, MqttMsg)
                            Next

                        Case "Payload"
                            For Each MqttMsg In MQTTSendDictionary.Values
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                Try
                                    iAssocTableSize += 1
                                    sort.Add(MqttMsg.Payload.ToString & iAssocTableSize.ToString, MqttMsg)
                                Catch
                                End Try
                            Next

                        Case "LastDate"
                            For Each MqttMsg In MQTTSendDictionary.Values
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For
                                iAssocTableSize += 1
                                sort.Add((1000000.0 + MqttMsg.LastDate.ToOADate).ToString("0000000.0000000000") & iAssocTableSize.ToString, MqttMsg)
                            Next

                        Case Else 'Device
                            ' Unlike the first send pass, this device loop does not check
                            ' NonPluginSubscriptionList, so in the device order the send records
                            ' with those Refs are added here.
                            For Each MqttPair As KeyValuePair(Of Integer, MqttReport) In MQTTSendDictionary
                                MqttMsg = MqttPair.Value
                                If sort.ContainsValue(MqttMsg) Then Continue For
                                If Not FillSortRecord(MqttMsg) Then Continue For
                                If Not FillDeviceRecord(MqttMsg) Then Continue For
                                If Not FillSearchRecord(MqttMsg) Then Continue For

                                ' The counter keeps rising across all passes, so an empty Source
                                ' still gets a key distinct from earlier counter keys.
                                iAssocTableSize += 1

                                Dim sSource As String
                                If MqttMsg.Source Is Nothing OrElse MqttMsg.Source = "" Then
                                    sSource = iAssocTableSize.ToString
                                Else
                                    sSource = MqttMsg.Source
                                End If
                                ' A Source equal to one already added in any earlier pass makes
                                ' Add throw; the Catch below logs it under a separate label.
                                sort.Add(sSource, MqttMsg)

                            Next
                    End Select
                Catch ex As Exception
                    bError = True
                    hsCommon.hsWritelogEx("branelorMQTT Debug", "BuildAssociationTable Send2", ex)
                End Try
                ' No gReceiveProtected2 reset here, unlike the two earlier passes; the Count check
                ' again guards Pop.
                If gSendProtected.Count > 0 Then gSendProtected.Pop()
                MQTTSendDictionaryLock.Set()
            End If

            ' ReDim takes an upper bound, so each array gets sort.Count + 1 slots; rows fill
            ' indices 0 to sort.Count - 1 and the last slot stays Nothing.
            ReDim arrIndex(sort.Count)
            ReDim arrAssociationTable(sort.Count)
            Dim s As New StringBuilder
            Dim iTableSize As Integer = 0
            Dim nextStyle As String
            Dim sError As String = ""
            Dim htmlrow As String = ""

            ' Both lookups are replaced on every build; receive rows are found by topic text, send
            ' rows by device Ref, and each maps to the row index string.
            SendRowDictionary = New Generic.Dictionary(Of Integer, String)
            ReceiveRowDictionary = New Generic.Dictionary(Of String, String)
            Dim sLine As New StringBuilder
            Dim NonPluginSubscriptions As New List(Of String)

            ' With no records, the arrays keep only their single empty slot and both lookups stay
            ' empty.
            If sort.Count > 0 Then
                hsCommon.hsWritelog("branelorMQTT Debug", "Sort > 0 ")

                ' SortedDictionary enumerates in key order, so row indices follow the sort chosen
                ' above.
                For Each MqttMsg In sort.Values

                    sLine.Clear()
                    sLine.Append("<tr>")
                    With MqttMsg
                        ' sIndex is the zero-based row number used in element ids; iTableSize is
                        ' one ahead of it after the increment, hence the iTableSize - 1 indexing
                        ' below.
                        Dim sIndex As String = iTableSize.ToString
                        iTableSize += 1

                        ' True only when PluginDevice is 0; records with any other PluginDevice
                        ' value take the topic branch below, and 0 takes the HS-device branch.
                        Dim bPlugInTopic As Boolean = (.PluginDevice = 0)
                        Dim sHSRef As String = .Ref.ToString
                        Dim RefID As Integer = .Ref
                        Dim iTrigger As Integer
                        ' InStr is one-based and returns 0 when there is no colon (also for a
                        ' missing Source), so iTrigger is 1 only when Source contains ":".
                        If InStr(.Source, ":") = 0 Then
                            iTrigger = 0
                        Else
                            iTrigger = 1
                        End If

                        ' Style priority: records in NonPluginSubscriptionList alternate history
                        ' styles, other topic rows pick the plugin style by iTrigger, and the rest
                        ' alternate non-plugin styles; the first row has iTableSize 1, so it takes
                        ' alternating style 1.
                        If NonPluginSubscriptionList.Contains(.Ref) Then
                            nextStyle = arrHistoryStyle(iTableSize Mod 2)

                        ElseIf Not bPlugInTopic Then
                            nextStyle = arrPluginStyle(iTrigger)
                        Else
                            nextStyle = arrNonPluginStyle(iTableSize Mod 2)
                        End If


                        'Insert row and device information into arrIndex array.
                        arrIndex(iTableSize - 1) = .Source & "~" & sHSRef & "~" & bPlugInTopic.ToString.ToLower & "~"
                        ' For Source "a/b:c", Ref 12 and PluginDevice 2 the entry becomes
                        ' "a/b:c~12~false~Parent"; with PluginDevice 1 it ends in "~1" instead,
                        ' since the topic has a colon.
                        If .PluginDevice = 2 Then
                            arrIndex(iTableSize - 1) &= ("Parent")
                        Else
                            arrIndex(iTableSize - 1) &= (iTrigger.ToString)
                        End If

                        ' The sequence and Express cells appear on every row; Obsolete and Reject
                        ' cells are added only when the R and O option is on, so the column count
                        ' depends on gRandOcheckboxes.
                        sLine.Append(FormatCell(SequenceColumn(sIndex, MqttMsg), nextStyle, "1", "Center"))
                        If gRandOcheckboxes Then
                            sLine.Append(FormatCell(ObsoleteColumn(sIndex, False, True), nextStyle, "1", "Center"))
                            sLine.Append(FormatCell(RejectColumn(sIndex, MqttMsg), nextStyle, "1", "Center"))
                        End If
                        sLine.Append(FormatCell(ExpressColumn(sIndex, MqttMsg), nextStyle, "1", "Center"))

                        ' Topic rows with an empty Source produce only the cells already appended,
                        ' get no ReceiveRowDictionary entry, and take no Accept, Ref or topic
                        ' cells.
                        If bPlugInTopic = False Then
                            If .Source <> "" Then
                                ' Add throws if two rows share a Source, which can happen in
                                ' orderings other than the device order; the outer Catch then logs
                                ' and stops the rendering with later rows left empty.
                                ReceiveRowDictionary.Add(.Source, sIndex)
                                sLine.Append(FormatCell(AcceptColumn(sIndex, MqttMsg, "Check to associate new HS Device with MQTT Topic.  If Topic is to be associated with existing HS Device then use the Ref box to the right to enter the non-plugin Device Reference."), nextStyle, "1", "Center"))
                                sLine.Append(FormatCell(RefColumn(sIndex, MqttMsg), nextStyle, "1", "Center"))

                                ' PluginDevice 2 rows show only the encoded topic in one wide cell
                                ' instead of the topic, payload, optional history, chart and
                                ' influx, and date cells.
                                If .PluginDevice = 2 Then
                                    Dim iColSpan As Integer
                                    ' The span matches the cells it replaces: topic, payload and
                                    ' date make 3, and history, chart and influx add 3 more when
                                    ' gHandDcheckboxes is on, giving 6.
                                    If gHandDcheckboxes Then
                                        iColSpan = 6
                                    Else
                                        iColSpan = 3
                                    End If
                                    s.Clear() 'Accomodates embedded html
                                    s.Append("<div id='")
                                    s.Append("K" & sIndex)
                                    s.Append("'>")
                                    ' HtmlEncode keeps characters in the topic from being read as
                                    ' markup inside the div.
                                    s.Append(HttpUtility.HtmlEncode(.Source))
                                    ' Broker numbers are shown only when there is more than one
                                    ' client, as the zero-based Broker plus one, so broker 0
                                    ' appears as "[1]".
                                    If oMQTTClient.Length > 1 Then
                                        s.Append(" [")
                                        s.Append(.Broker + 1).ToString()
                                        s.Append("]")
                                    End If
                                    s.Append("</div>")

                                    sLine.Append(FormatCell(s.ToString, nextStyle, iColSpan.ToString, "Left"))
                                Else
                                    sLine.Append(FormatCell(TopicColumn(sIndex, MqttMsg), nextStyle, "1", "Left"))
                                    sLine.Append(FormatCell(PayloadColumn(sIndex, MqttMsg), nextStyle, "1", "Left"))
                                    If gHandDcheckboxes Then
                                        sLine.Append(FormatCell(HistoryColumn(sIndex, MqttMsg), nextStyle, "1", "Left"))
                                        ' For a Ref that hs.IsRefDevice reports true, two blank
                                        ' cells take the place of the chart and influx cells so
                                        ' the row keeps the same column count.
                                        If hs.IsRefDevice(.Ref) Then
                                            sLine.Append(FormatCell("&nbsp;", nextStyle, "1", "Left"))
                                            sLine.Append(FormatCell("&nbsp;", nextStyle, "1", "Left"))
                                        Else
                                            sLine.Append(FormatCell(ChartColumn(sIndex, MqttMsg), nextStyle, "1", "Left"))
                                            sLine.Append(FormatCell(InfluxColumn(sIndex, MqttMsg), nextStyle, "1", "Left"))
                                        End If
                                    End If
                                    sLine.Append(FormatCell(DateColumn(sIndex, MqttMsg), nextStyle, "1", "Left"))
                                End If
                            End If
                        Else
                            ' Add throws if two send rows share a Ref; the outer Catch then ends
                            ' the rendering with later rows left empty.
                            SendRowDictionary.Add(RefID, sIndex)

                            sLine.Append(FormatCell(AcceptColumn(sIndex, MqttMsg, "Check to associate the HS Device with Pub/Sub Topics.  The Topic selection boxes will appear after 'A' checked."), nextStyle, "1", "Center"))
                            sLine.Append(FormatCell(RefColumn(sIndex, MqttMsg), nextStyle, "1", "Center"))
                            sLine.Append(FormatCell(HSTopicColumn(sIndex, MqttMsg), nextStyle, "1", "Left"))
                            sLine.Append(FormatCell(PayloadColumn(sIndex, MqttMsg), nextStyle, "1", "Left"))
                            ' Send rows always show history, chart and influx cells when the
                            ' option is on, with no IsRefDevice check as on topic rows.
                            If gHandDcheckboxes Then
                                sLine.Append(FormatCell(HistoryColumn(sIndex, MqttMsg), nextStyle, "1", "Left"))
                                sLine.Append(FormatCell(ChartColumn(sIndex, MqttMsg), nextStyle, "1", "Left"))
                                sLine.Append(FormatCell(InfluxColumn(sIndex, MqttMsg), nextStyle, "1", "Left"))
                            End If
                            sLine.Append(FormatCell(DateColumn(sIndex, MqttMsg), nextStyle, "1", "Left"))
                        End If

                    End With
                    sLine.Append("</tr>")
                    ' Stored at the same index as the arrIndex entry, so both arrays describe row
                    ' sIndex.
                    arrAssociationTable(iTableSize - 1) = (sLine.ToString)
                Next
            End If

            ' Marks the build as finished; the next build's first increment starts the counter
            ' again from 0.
            iAssocTableSize = -1
            sort = Nothing

        Catch ex As Exception
            ' Anything not caught by the pass handlers, such as a duplicate lookup key while
            ' rendering, ends here with the arrays partly filled and the counter reset.
            hsCommon.hsWritelogEx(PLUGIN_NAME, "BuildAssociationTableForward ", ex)
            iAssocTableSize = -1
        End Try
    End Sub

End Class
