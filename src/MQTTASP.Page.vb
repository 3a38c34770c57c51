Imports System.Text
Imports HomeSeer.PluginSdk.Devices

Partial Friend Class MQTTASP


#Region "htmlBuilder"

    ''' <summary>
    ''' Puts every subscribe-side field of the Edit tab back to a blank or default state by sending
    ''' new HTML for each element id through AjaxUpdate. UpdateEditSub calls it for an empty source
    ''' and EditPostBack calls it after a delete, so afterwards no field still shows the removed
    ''' record. Misc starts at DEFAULTMISC, and QOS and retain start at the plugin-wide gDefaultQOS
    ''' and gDefaultRetain rather than blanks.
    ''' </summary>
    Private Sub ClearSubTable()
        'PopulateSubscriptionTable
        AjaxUpdate("SubSourceEntry", SubSourceEntry(""))
        AjaxUpdate("SubPatternEntry", SubPatternEntry(""))
        AjaxUpdate("SubReplaceEntry", SubReplaceEntry(""))
        AjaxUpdate("SubExtractEntry", SubExtractEntry(""))
        AjaxUpdate("SubTopicEntry", SubTopicEntry(""))
        AjaxUpdate("SubMiscEntry", SubMiscEntry(DEFAULTMISC))

        AjaxUpdate("SubParentEntry", SubParentEntry("", True))
        ' SubTypeEntry and SubStatusTypeEntry build from a record rather than a string, so a fresh
        ' MqttReport prepared by Init supplies their values, and the same rpt feeds both calls.
        Dim rpt As New MqttReport
        rpt.Init
        AjaxUpdate("SubTypeEntry", SubTypeEntry(rpt, ""))
        AjaxUpdate("SubVGPEntry", SubVGPEntry())
        AjaxUpdate("SubPayloadEntry", SubPayloadEntry(""))
        AjaxUpdate("SubTagEntry", SubTagEntry(""))
        AjaxUpdate("SubQOSEntry", SubQOSEntry(gDefaultQOS))
        AjaxUpdate("SubRetainEntry", SubRetainEntry(gDefaultRetain))
        AjaxUpdate("SubLowPassEntry", SubLowPassEntry(""))
        AjaxUpdate("SubMinSecsEntry", SubMinSecsEntry(""))
        ' The rate device is "-1", the same value EditPostBack gives RateDevice when it deletes
        ' the rate device. The sensitivity is blank and the interval is "2".
        AjaxUpdate("SubRateEntry", SubRateEntry("-1", "", "2"))
        AjaxUpdate("SubExpressionEntry", SubExpressionEntry(""))
        ' The accumulator device starts at "-1", matching the value left after its supporting
        ' device is deleted, and the reset is set to "2".
        AjaxUpdate("SubAccumEntry", SubAccumEntry("-1", "2"))
        AjaxUpdate("SubInterfaceEntry", SubInterfaceEntry(""))
        AjaxUpdate("SubStatusTypeEntry", SubStatusTypeEntry(rpt))

    End Sub


#End Region

    ''' <summary>
    ''' Shows the publish side of the Edit tab for oMQTT. An accepted record becomes the edit
    ''' target: its Ref goes to iEditRef, which EditPostBack uses to find the record in
    ''' MQTTSendDictionary, and every publish and manual field is filled from it. Any other record
    ''' sets iEditRef to -1 and clears the publish fields, so later publish postbacks find no
    ''' record.
    ''' </summary>
    Private Sub UpdateEditPub(ByVal oMQTT As MqttReport)

        If oMQTT.Accept Then
            iEditRef = oMQTT.Ref
            AjaxUpdate("PubRefEntry", PubRefEntry(oMQTT.Ref.ToString))
            AjaxUpdate("PubTopicEntry", PubTopicEntry(oMQTT.Topic))
            AjaxUpdate("PubChangeEntry", PubChangeEntry(oMQTT))
            AjaxUpdate("PubTemplateEntry", PubTemplateEntry(oMQTT.Template))
            AjaxUpdate("PubTagEntry", PubTagEntry(oMQTT.Tag))
            ' The interface shown is read from HomeSeer by ref at this moment, not from the
            ' record.
            AjaxUpdate("PubInterfaceEntry", PubInterfaceEntry(hs.GetPropertyByRef(oMQTT.Ref, EProperty.Interface)))
            AjaxUpdate("PubStatusTypeEntry", PubStatusTypeEntry(oMQTT))
            AjaxUpdate("PubQOSEntry", PubQOSEntry(oMQTT.QOS))
            AjaxUpdate("PubRetainEntry", PubRetainEntry(oMQTT.Retain))
            AjaxUpdate("PubSubEntry", PubSubEntry(oMQTT.Source))
            AjaxUpdate("ManSourceEntry", ManSourceEntry(oMQTT.Source))
            AjaxUpdate("ManRefEntry", ManRefEntry(iEditRef.ToString))
            ' Regex is read as three slots: 0 is the pattern, 1 the replace text and 2 the extract
            ' text. It must hold at least three elements here and in UpdateEditSub.
            Dim rg() As String = oMQTT.Regex
            AjaxUpdate("PubPatternEntry", PubPatternEntry(rg(0)))
            AjaxUpdate("PubReplaceEntry", PubReplaceEntry(rg(1)))
            AjaxUpdate("PubExtractEntry", PubExtractEntry(rg(2)))
            Dim t = oMQTT.Transform
            AjaxUpdate("PubExpressionEntry", SubExpressionEntry(t.Expression))
        Else
            iEditRef = -1
            ClearPubTable

        End If
    End Sub
    ''' <summary>
    ''' Shows the subscribe side of the Edit tab for topic sSource. sEditTopic is set first so
    ''' EditPostBack works on this topic, and VSPUpdateList is emptied. An empty source clears every
    ''' field, and a topic missing from MQTTReceiveDictionary leaves the fields as they were. For a
    ''' known topic the source and regex fields, SubRefEntry and the status type are always redrawn,
    ''' but iEditRef and the device fields only when its Ref still exists in HomeSeer. Exceptions
    ''' are logged with the source and not raised.
    ''' </summary>
    Private Sub UpdateEditSub(ByVal sSource As String)

        Try
            sEditTopic = sSource
            VSPUpdateList.Clear()
            If sSource = "" Then
                ClearSubTable()
            Else
                Dim oMQTT As New MqttReport
                If MQTTReceiveDictionary.TryGetValue(sEditTopic, oMQTT) Then 'present
                    With oMQTT
                        AjaxUpdate("SubSourceEntry", SubSourceEntry(.Source))
                        AjaxUpdate("SubPatternEntry", SubPatternEntry(.Regex(0)))
                        AjaxUpdate("SubReplaceEntry", SubReplaceEntry(.Regex(1)))
                        AjaxUpdate("SubExtractEntry", SubExtractEntry(.Regex(2)))

                        ' sRef stays blank when the device is gone, so SubRefEntry then shows an
                        ' empty ref.
                        Dim sRef As String = ""

                        If hs.DoesRefExist(.Ref) Then
                            iEditRef = .Ref
                            Dim Feature As HsFeature = hs.GetFeatureByRef(.Ref)
                            sRef = .Ref.ToString
                            AjaxUpdate("SubInterfaceEntry", SubInterfaceEntry(hs.GetPropertyByRef(oMQTT.Ref, EProperty.Interface)))
                            AjaxUpdate("SubTopicEntry", SubTopicEntry(.Topic))

                            AjaxUpdate("SubTypeEntry", SubTypeEntry(oMQTT, .Payload))
                            AjaxUpdate("SubMiscEntry", SubMiscEntry(.Misc))

                            Dim parentRef As Integer = -1
                            ' The parent field shows the device that owns this feature, looked up
                            ' from iEditRef rather than read from the record.
                            parentRef = GetDeviceRefWithFeature(iEditRef)
                            AjaxUpdate("SubParentEntry", SubParentEntry(parentRef.ToString, True))

                            AjaxUpdate("SubVGPEntry", SubVGPEntry())
                            AjaxUpdate("SubPayloadEntry", SubPayloadEntry(.Template))
                            AjaxUpdate("SubTagEntry", SubTagEntry(.Tag))
                            AjaxUpdate("SubQOSEntry", SubQOSEntry(.QOS))
                            AjaxUpdate("SubRetainEntry", SubRetainEntry(.Retain))
                            ' Inside this With, a leading dot means the transform, which is why
                            ' MinSecs, a member of the record, is read through oMQTT by name.
                            With .Transform
                                AjaxUpdate("SubLowPassEntry", SubLowPassEntry(.FilterSensitivity.ToString))
                                AjaxUpdate("SubMinSecsEntry", SubMinSecsEntry(oMQTT.MinSecs.ToString))
                                ' CInt rounds a fractional RateInterval before display using
                                ' banker's rounding, so 2.5 shows as "2" and 3.5 as "4".
                                AjaxUpdate("SubRateEntry", SubRateEntry(.RateDevice.ToString, .RateSensitivity.ToString, CInt(.RateInterval).ToString))
                                AjaxUpdate("SubExpressionEntry", SubExpressionEntry(.Expression))
                                AjaxUpdate("SubAccumEntry", SubAccumEntry(.AccumDevice.ToString, .AccumReset.ToString))
                            End With
                            AjaxUpdate("ManRefEntry", ManRefEntry(sRef))
                            AjaxUpdate("ManSourceEntry", ManSourceEntry(sEditTopic))
                        End If

                        ' These two run even when the device no longer exists, so a known topic
                        ' always gets its ref field and status type redrawn.
                        AjaxUpdate("SubRefEntry", SubRefEntry(sRef))
                        AjaxUpdate("SubStatusTypeEntry", SubStatusTypeEntry(oMQTT))
                    End With
                End If

            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "UpdateEditSub " & sSource, ex)
        End Try

    End Sub
    ''' <summary>
    ''' Only the query string decides which page is built; the page name, user and rights are not
    ''' read.
    ''' </summary>
    Public Function GetPagePlugin(pageName As String, user As String, userRights As Integer, queryString As Dictionary(Of String, String)) As String
        Return MqttPage(queryString)
    End Function

    ''' <summary>
    ''' Chooses the response by the first key found, in the order Edit, Payload, Chart, Sign: the
    ''' edit popup, a chart page, a chart file name or the sign popup, and with none of them the
    ''' full tabbed page. bPageBuilt is set on every call. Errors are logged and returned as text
    ''' starting with " Oops " so the browser shows the message.
    ''' </summary>
    Private Function MqttPage(ByVal parts As Dictionary(Of String, String)) As String

        Try
            Dim sResult As String
            bPageBuilt = True


            If parts.ContainsKey("Edit") Then
                ' Opening the edit popup lifts bInhibitEditUpdate.
                bInhibitEditUpdate = False
                Return BuildEditTable(parts)
            ElseIf parts.ContainsKey("Payload") Then
                Dim sToken As String = parts("Payload")
                If oYoLink IsNot Nothing Then
                    ' While oYoLink exists, a Payload value beginning with the two characters
                    ' Chr(12) and Chr(11) is handed to oYoLink.GetAccessToken and answered with an
                    ' empty body, with no chart queued.
                    If sToken.StartsWith(Chr(12) & Chr(11)) Then
                        oYoLink.GetAccessToken(sToken)
                        Return ""
                    End If
                End If

                ' gChartModulo tags each chart job, and the job's result slot is the tag Mod 100,
                ' so job 205 reads gArrChartReturn(5). The slots repeat every 100 jobs.
                gChartModulo += 1

                Dim oModulo As ChartModulo = New ChartModulo
                oModulo.Modulo = gChartModulo
                oModulo.Title = ""
                oModulo.Min1 = ""
                oModulo.Min2 = ""
                oModulo.Max1 = ""
                oModulo.Max2 = ""
                oModulo.LockAxis = -1
                oModulo.QueryString = parts
                ' The event starts unsignalled, so WaitOne below blocks this request thread, with
                ' no timeout, until whatever takes the job from ChartQueue sets it. Only then is
                ' the slot read.
                oModulo.ThreadLock = New System.Threading.AutoResetEvent(False)
                oModulo.ReturnType = ReturnTypes.HTML

                ' The job is queued under SyncRoot before oChartQueueWaiting is set, so the thread
                ' woken by Set already finds it in the queue.
                SyncLock ChartQueue.SyncRoot
                    ChartQueue.Enqueue(oModulo)
                End SyncLock
                oChartQueueWaiting.Set()

                oModulo.ThreadLock.WaitOne()

                If WebPageDictionary.ContainsKey(MyPageId) Then
                    WebPageDictionary.Remove(MyPageId)
                End If

                sResult = gArrChartReturn(oModulo.Modulo Mod 100) ' wait for Chart thread to create the page and return content
                Return "<HTML><body>" & sResult & "</body></HTML>"

            ElseIf parts.ContainsKey("Chart") Then
                'Return the filename of an image
                gChartModulo += 1

                ' A Chart job carries no ThreadLock and asks for a file name, so this request does
                ' not wait: it returns the name at once and the image is written later. With
                ' modulo 42 the name is "plot42." followed by gArrChartFileType(gChartFileType);
                ' the full modulo is used, not Mod 100.
                Dim oModulo As ChartModulo = New ChartModulo
                oModulo.Modulo = gChartModulo
                oModulo.Title = ""
                oModulo.Min1 = ""
                oModulo.Min2 = ""
                oModulo.Max1 = ""
                oModulo.Max2 = ""
                oModulo.LockAxis = -1
                oModulo.QueryString = parts
                oModulo.ThreadLock = Nothing
                oModulo.ReturnType = ReturnTypes.Filename

                SyncLock ChartQueue.SyncRoot
                    ChartQueue.Enqueue(oModulo)
                End SyncLock
                oChartQueueWaiting.Set()

                If WebPageDictionary.ContainsKey(MyPageId) Then
                    WebPageDictionary.Remove(MyPageId)
                End If

                Return "plot" & oModulo.Modulo.ToString & "." & gArrChartFileType(gChartFileType)
            ElseIf parts.ContainsKey("Sign") Then
                Return BuildSignTable(parts)
            Else
                ' gChangetoEditPopup is cleared each time the full page is built.
                gChangetoEditPopup = ""
                Return MQTT_ASP()
            End If

        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "MQTT_PAGE", ex)
            Return " Oops " & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Runs the rebuilds that other code asked for through the three flags. A segment request or a
    ''' send request each lead to one BuildSegmentDictionaries call, and a device request leads to
    ''' BuildDeviceDictionary. Each flag is cleared before its rebuild, so a request raised while a
    ''' rebuild runs is kept for the next call.
    ''' </summary>
    Private Sub CheckFilterRebuild()
        If gSegmentRebuildNeeded OrElse gSendRebuildNeeded Then
            gSegmentRebuildNeeded = False
            gSendRebuildNeeded = False
            BuildSegmentDictionaries()
        End If
        If gDeviceRebuildNeeded Then
            gDeviceRebuildNeeded = False
            BuildDeviceDictionary()
        End If
    End Sub

    ''' <summary>
    ''' Builds the full tabbed page. The sort key, direction and prior key are copied from the
    ''' globals into sSort, sDirection and pSort, the fields AssociationPostBack changes on a header
    ''' click. The chart list is rebuilt before FormatScreen only when history or InfluxDB is in use
    ''' and the topic count differs from the last build. An exception returns an empty page.
    ''' </summary>
    Private Function MQTT_ASP() As String

        Try
            hsWritelog("branelorMQTT Debug", "Page Timing Start")
            gAssociateTableRefresh = False

            sDirection = gMQTTSortDirection
            sSort = gMQTTSortKey
            pSort = gPriorSortKey

            ' Only a change in the number of received topics is seen here; gReceiveDictionarySize
            ' keeps the count from the last check.
            If gReceiveDictionarySize <> MQTTReceiveDictionary.Count Then
                gReceiveDictionarySize = MQTTReceiveDictionary.Count
                If gDaysOfHistory > 0 OrElse gInfluxIP <> "" Then
                    BuildChartList()
                End If
            End If

            CheckFilterRebuild()

            Dim sResult As String

            Dim fsg As StringBuilder = New StringBuilder

            FormatScreen(fsg)

            sResult = fsg.ToString
            fsg = Nothing
            hsWritelog("branelorMQTT Debug", "Page Timing End")
            Return sResult

        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "MQTTASP", ex)
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Writes the popup scripts, the small page scripts and the hidden page id, then eight tab
    ''' panes, settings-page1 to settings-page8, in this order: Associations (which starts active),
    ''' Edit, Publish, Client, Broker, General, History and Charts. Each builder appends to the same
    ''' fsg. On an exception the error is logged and whatever was already appended stays in fsg.
    ''' </summary>
    Private Sub FormatScreen(ByVal fsg As StringBuilder)
        Try
            With fsg
                .Append(PluginPopup)
                .Append(NonPluginPopup)
                .Append(ChartPopup)
                .Append("<SCRIPT LANGUAGE=""JavaScript"">")
                .Append("function RefreshPage(){location.reload(true);}")
                .Append("function SubmitSort(){document.sort.submit();}")
                .Append("function SubmitCommand(){document.control.submit();}")
                .Append("function SubmitForm() {")
                .Append("  SubmitCommand;")
                .Append("  setTimeout(""SubmitSort()"",5000);}")
                .Append("function ClearSubmit(button) {")
                .Append("  document.control.clientvalue.value = button.value;")
                .Append("  document.control.clientinput.value = button.name;")
                .Append("  document.control.submit();}")
                .Append("</script>")
                .Append(vbCrLf)

                ' The hidden field carries MyPageId, and postBackProcThread drops any post whose
                ' data does not begin with it.
                .Append("<form id='pageId'><input type='hidden' value='" & MyPageId & "'></form>")


                'build ASSOCIATION PAGE
                .Append("<div class='tab-pane fade active show' role='tabpanel' aria-labelledby='settings-page1.tab' id='settings-page1'>")
                AddAssociations(fsg)
                .Append("</div>")

                'build EDIT PAGE
                .Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page2.tab' id='settings-page2'>")
                .Append("<div id='" & "EditPage" & "'>")
                ' The Edit pane's inner div has the id EditPage, the same id BuildEditTable gives
                ' the edit popup.
                AddEditEntry(fsg, Nothing)
                .Append("</div>")
                .Append("</div>")

                'build Publish page
                .Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page3.tab' id='settings-page3'>")
                AddPubList(fsg)
                .Append("</div>")

                'build Client config
                .Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page4.tab' id='settings-page4'>")
                ClientSetup(fsg)
                .Append("</div>")

                'build Broker config
                .Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page4.tab' id='settings-page5'>")
                InternalBrokerSetup(fsg)
                .Append("</div>")

                'build General config
                .Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page4.tab' id='settings-page6'>")
                GeneralSetup(fsg)
                .Append("</div>")

                'build History
                .Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page6.tab' id='settings-page7'>")
                .Append("<div id='" & "HistoryTab" & "'>")
                AddHistory(fsg)
                .Append("</div>")
                .Append("</div>")

                'build Charts
                .Append("<div class='tab-pane fade' role='tabpanel' aria-labelledby='settings-page7.tab' id='settings-page8'>")
                .Append("<div id='" & "ChartTab" & "'>")
                ' The chart list is built afresh before every Charts pane, independent of the
                ' count check in MQTT_ASP.
                BuildChartList()
                AddChart(fsg)
                .Append("</div>")
                .Append("</div>")

            End With

        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "FormatScreen", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns a script defining ChartPopup(url), which opens url in a 740 by 540 window named
    ''' Payload. Reusing the name makes later calls load into the same window. An exception yields
    ''' an empty string.
    ''' </summary>
    Function ChartPopup() As String
        Try
            Dim s As StringBuilder = New StringBuilder
            s.Append("<SCRIPT LANGUAGE=""JavaScript"">" & vbCrLf)
            s.Append("function ChartPopup(url){" & vbCrLf)
            s.Append("  settings=""toolbar=no,location=no,directories=no,status=no,menubar=no,scrollbars=yes,resizable=yes,width=740,height=540"";" & vbCrLf)
            s.Append("  MyNewWindow=window.open(url,""Payload"",settings);}" & vbCrLf)
            s.Append("</Script>")
            Dim sResult As String = s.ToString
            s = Nothing
            Return sResult
        Catch
            hsWritelog(PLUGIN_NAME, "ChartPopup")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as ChartPopup, with an 800 by 700 window named Edit1.
    ''' </summary>
    Function NonPluginPopup() As String
        Try
            Dim s As StringBuilder = New StringBuilder
            s.Append("<SCRIPT LANGUAGE=""JavaScript"">" & vbCrLf)
            s.Append("function NonPluginPopup(url){" & vbCrLf)
            s.Append("  settings=""toolbar=no,location=no,directories=no,status=no,menubar=no,scrollbars=yes,resizable=yes,width=800,height=700"";" & vbCrLf)
            s.Append("  MyNewWindow=window.open(url,""Edit1"",settings);}" & vbCrLf)
            s.Append("</Script>")
            Dim sResult As String = s.ToString
            s = Nothing
            Return sResult
        Catch
            hsWritelog(PLUGIN_NAME, "NonPluginPopup")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same pattern, with a 600 by 500 window named Sign1; only BuildEditTable adds this script.
    ''' </summary>
    Function SignPopup() As String
        Try

            Dim s As New StringBuilder
            s.Append("<SCRIPT LANGUAGE=""JavaScript"">" & vbCrLf)
            s.Append("function SignPopup(url){" & vbCrLf)
            s.Append("  settings=""toolbar=no,location=no,directories=no,status=no,menubar=no,scrollbars=yes,resizable=yes,width=600,height=500"";" & vbCrLf)
            s.Append("  MyNewWindow=window.open(url,""Sign1"",settings);}" & vbCrLf)
            s.Append("</Script>")

            Dim sResult As String = s.ToString
            s = Nothing
            Return sResult
        Catch
            hsWritelog(PLUGIN_NAME, "SignPopup")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same pattern, with a 900 by 960 window named Edit2, written without line breaks.
    ''' </summary>
    Function PluginPopup() As String
        Try
            Dim s As New StringBuilder
            s.Append("<SCRIPT LANGUAGE=""JavaScript"">")
            s.Append("function PluginPopup(url){")
            s.Append("  settings=""toolbar=no,location=no,directories=no,status=no,menubar=no,scrollbars=yes,resizable=yes,width=900,height=960"";")
            s.Append("  MyNewWindow=window.open(url,""Edit2"", settings);")
            s.Append("}</Script>")
            Dim sResult As String = s.ToString
            s = Nothing
            Return sResult
        Catch
            hsWritelog(PLUGIN_NAME, "PluginPopup")
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Builds the edit popup page. The selection from the Edit key has ^3 and ^4 turned back into ?
    ''' and &amp;, so "a^3b^4c" becomes "a?b&amp;c". bEditPopup is set, so postBackProcThread can
    ''' take iEditRef from sEditSelect and skips the connection redraw. A non-blank INHIBIT sets
    ''' bDontCreateDevice. The page holds the sign popup script, the hidden page id and the edit
    ''' entries.
    ''' </summary>
    Private Function BuildEditTable(ByVal parts As Dictionary(Of String, String)) As String
        Try

            sEditSelect = ""
            ' MqttPage calls this only when Edit is present, so sEditSelect receives a value and
            ' the Replace calls have a string to work on.
            parts.TryGetValue("Edit", sEditSelect)
            sEditSelect = sEditSelect.Replace("^3", "?").Replace("^4", "&")
            Dim sResult As String
            Dim sParm As String = ""
            ' In Visual Basic a Nothing string equals "", so a missing INHIBIT key leaves
            ' bDontCreateDevice False, just as a blank one does.
            parts.TryGetValue("INHIBIT", sParm)
            bDontCreateDevice = (sParm <> "")
            bEditPopup = True

            Dim edg As StringBuilder = New StringBuilder
            With edg
                .Append(SignPopup)
                .Append("<div id='" & "EditPage" & "'>")
                .Append("<form id='pageId'><input type='hidden' value='" & MyPageId & "'></form>")
                AddEditEntry(edg, Nothing)
            End With
            sResult = edg.ToString
            edg = Nothing
            Return sResult

        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "BuildEditTable", ex)
            Return ""
        End Try
    End Function

End Class
