Imports HomeSeerAPI
Imports Scheduler
Imports System.IO
Imports System.Web
Imports Newtonsoft.Json
Imports System.IO.Ports

Imports MQTTnet.Diagnostics
Imports MQTTnet.Server
Imports MQTTnet.Protocol
Imports System.Text

Partial Friend Class MQTTASP
    Private Function InternalBrokerStats() As String
        'display the current InternalBroker's client status
        Dim sReturn As New System.Text.StringBuilder

        If MqttAppModule.gMQTTInternalBroker Is Nothing Then
            'do nothing

        Else
            Try
                Dim lstClientStatus As List(Of MqttClientStatus) = MqttAppModule.gMQTTInternalBroker.GetClientList()
                sReturn.Append("<p><table  align='center' frame='void'><tr>")
                Dim aHeaders() As String = {"IP", "ID", "Protocol", "Connect<br>Time", "Send<br>Time", "Send<br>Count", "Receive<br>Time", "Receive<br>Count"}
                Dim sColor() As String = {"Class=""tableroweven"" ", "Class=""tablerowodd"" "}
                sReturn.Append(hsCommon.FormatCell("Client Statistics", "Class=""tableheader"" ", CStr(aHeaders.Length), "Left"))
                sReturn.Append("</tr><tr>")
                For Y As Integer = 0 To aHeaders.Length - 1
                    sReturn.Append(hsCommon.FormatCell(aHeaders(Y), "Class=""tableheader"" ", "1", "Left"))
                Next

                Dim z As Integer = 0
                For Each C As MqttClientStatus In lstClientStatus
                    sReturn.Append("</tr><tr>")
                    Dim j As Integer = z Mod 2
                    For X = 0 To aHeaders.Length - 1
                        Select Case X
                            Case 0
                                Dim sIP As String() = C.Endpoint.Split(":")
                                sReturn.Append(hsCommon.FormatCell(sIP(0), sColor(j), "1", "Left"))
                            Case 1
                                sReturn.Append(hsCommon.FormatCell(HttpUtility.HtmlEncode(C.Id), sColor(j), "1", "Left"))
                            Case 2
                                sReturn.Append(hsCommon.FormatCell(C.ProtocolVersion.ToString, sColor(j), "1", "Left"))
                            Case 3
                                sReturn.Append(hsCommon.FormatCell(StatTime(C.ConnectedTimestamp), sColor(j), "1", "Left"))
                            Case 4
                                sReturn.Append(hsCommon.FormatCell(StatTime(C.LastPacketSentTimestamp), sColor(j), "1", "Left"))
                            Case 5
                                sReturn.Append(hsCommon.FormatCell(C.SentApplicationMessagesCount.ToString, sColor(j), "1", "Left"))
                            Case 6
                                sReturn.Append(hsCommon.FormatCell(StatTime(C.LastNonKeepAlivePacketReceivedTimestamp), sColor(j), "1", "Left"))
                            Case 7
                                sReturn.Append(hsCommon.FormatCell(C.ReceivedApplicationMessagesCount.ToString, sColor(j), "1", "Left"))
                        End Select
                    Next
                Next
                sReturn.Append("</tr><tr>")
                sReturn.Append(hsCommon.FormatCell(JuiButton(MyPageId & "MQTTInternalBrokerStats", "Refresh Internal Broker Client Statistics", "Use button to get current Internal Broker client list and statistics.", ""), "Class=""tablerowodd"" ", aHeaders.Length.ToString, "Left"))
                sReturn.Append("</tr></table>")
                Return sReturn.ToString

            Catch ex As Exception
                hsCommon.hsWritelogEx("branelorMQTT Debug", "InternalBrokerSetup", ex)
                Return ""
            End Try
        End If
    End Function
    Private Function StatTime(dDate As Date) As String
        Dim dLocal As Date = dDate.ToLocalTime
        If dLocal.Date = Now.Date Then
            Return dLocal.ToString("HH:mm:ss")
        Else
            Return dLocal.ToString("yyyy-MM-dd") & "<br>" & dLocal.ToString("HH:mm:ss")
        End If
    End Function
    Private Sub GeneralSetup(ByVal fsg As Text.StringBuilder)
        Dim sReturn As New StringBuilder
        With fsg
            .Append("<p><table  width='1200'  align='left' frame='void'><tr>")
            .Append("<td>")
            .Append("<p><table width='700' align='center' frame='void'><tr>")
            .Append(hsCommon.FormatCell("MQTT Management for Plug-in Version " & System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString, "Class=""tableheader"" ", "2", "Center"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Debug File at \Data\" & PLUGIN_NAME & "\branelorMQTT Debug.txt", "Class=""tablerowodd"" ", "1", "Left"))
            Dim sSub As String
            Dim sSub2 As New Text.StringBuilder
            sSub2.Append(JuiCheckbox(MyPageId & "DebugLog", "Enable General Debug", gDebugLog, "Check To generate debug output In \data\branelorMQTT_debug.txt", ""))
            sSub2.Append(JuiCheckbox(MyPageId & "DebugExcludeCloud", "Exclude Cloud Payloads", gDebugExcludeCloud, "Check to inhibit the data download from Cloud servers being included in the debug", ""))
            sSub2.Append(JuiCheckbox(MyPageId & "DebugExcludeHSEvent", "Exclude HS Event Data", gDebugExcludeHSEvent, "Check to inhibit the data showing event callbacks (e.g. devcie value changes) being included in the debug", ""))
            sSub2.Append(JuiCheckbox(MyPageId & "DebugExcludeExpressions", "Exclude Expression Evaluation", gDebugExcludeExpressions, "Check to inhibit expression evaluation data in the debug", ""))
            sSub2.Append(JuiCheckbox(MyPageId & "DebugExcludeBlacklist", "Exclude Device Blacklist and CPU stats", gDebugExcludeBlacklist, "Check to inhibit notification of a HS device being blacklisted from MQTT event evaluation", ""))
            sSub2.Append(JuiButton(MyPageId & "DebugUpload", "Upload Current Debug", "Use button to upload the debug file in zip format.  It will go into standard downloads folder.", ""))
            sSub = sSub2.ToString
            .Append(hsCommon.FormatCell(sSub, "Class=""tablerowodd"" ", "1", "Left"))

            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("LAN user: pw for Plugin Control", "Class=""tablerowodd"" ", "1", "Left"))
            .Append(hsCommon.FormatCell(JuiPassword(MyPageId & "DefaultPW", gDefaultPW, "60", "This setting is only needed if LAN access to HS has been modified on HS Setup page to require password on Local login.  Access to HS server is needed to perform individual plugin start, stop, restart control.  If only password is entered then assumed user account is 'default', otherwise enter both username and password with colon seperator (e.g. name:pw).  Enter the password for this user login.", ""), "Class=""tablerowodd"" ", "1", "Left"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("HS Device<br>Discovery", "Class=""tableroweven"" ", "1", "Left"))
            Dim iSel As Integer
            If gNoEnumeration Then
                iSel = 1
            Else
                iSel = 0
            End If
            .Append(hsCommon.FormatCell(JuiRadio(MyPageId & "NoEnumeration", New String() {"Enumerate HS Devices during startup", "Enumerate HS Devices only with Button"}, iSel, "Enumeration makes HS Devices visible on Association table for ease of associating HS Devices with MQTT Topics for publishing", ""), "Class=""tableroweven"" ", "1", "Left"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("HS Device and<br>Event Enumeration", "Class=""tablerowodd"" ", "1", "Left"))
            .Append(hsCommon.FormatCell(JuiButton(MyPageId & "PopulateMQTT", "Enumerate Non-Plugin Devices & Event Triggers", "Use button to refresh HS devices listed in Association table and when Event triggers based upon MQTT messages have been added or edited", ""), "Class=""tablerowodd"" ", "1", "Left"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Publish HomeAssistant<br>Discovery", "Class=""tablerowodd"" ", "1", "Left"))
            .Append(hsCommon.FormatCell(JuiButton(MyPageId & "HomeAssistantDiscovery", "Publish HomeAssistant Discovery", "Use button to publish associated non-plugin devices discovery information using HomeAssistant discovery protocol", ""), "Class=""tablerowodd"" ", "1", "Left"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Remove Obsolete<br>Topics", "Class=""tablerowodd"" ", "1", "Left"))
            .Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "ObsoleteTopic", "", "60", "Enter a topic to be removed from branelorMQTT database.  If Topic is again received it will be restored to database.  MQTT wildcard symbols +, * and # can be used to identify Topic range, but be careful.  For example, 'test/topic/#' will remove all Topics that start with 'test/topic'.  'test/top* will remove all topics that start with 'test/top.' To remove a Topic with JSON payload then use # at end of Topic.", ""), "Class=""tablerowodd"" ", "1", "Left"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Remove Retained<br>at Broker", "Class=""tablerowodd"" ", "1", "Left"))
            .Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "RetainTemplate", "", "60", "Remove a set of topics from MQTT Broker database that may be retained and if not associated also remove from the branelorMQTT database.  If Topic is again received by the broker with the retain flag it will be restored to its database.  MQTT wildcard symbols +, * and # can be used to identify Topic range, but be careful.  For example, 'test/topic/#' will remove all Topics that start with 'test/topic'.  'test/top* will include all topics that start with 'test/top'.  Individual JSON payload keys cannot be removed.  All payload keys in the Topic will be removed.", ""), "Class=""tablerowodd"" ", "1", "Left"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Association Table Size Warning Threshold<br>Table now at " & MQTTReceiveDictionary.Count.ToString, "Class=""tablerowodd"" ", "1", "Left"))
            .Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "TopicLimit", gTopicLimit.ToString, "60", "Enter the max number of Association Table records that will be accumulated before warning received.  Oldest unassociated records will be removed to reduce size to 150% of max value.", ""), "Class=""tablerowodd"" ", "1", "Left"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Obsolete Unassociated<br>on Shutdown", "Class=""tablerowodd"" ", "1", "Left"))
            .Append(hsCommon.FormatCell(JuiCheckbox(MyPageId & "ObsoleteUnassociated", "Remove Unassociated records from database on shutdown", gObsoleteUnassociated, "Remove topics that have not been associated to improve startup performance.  When there are a large number of records collected during a session that are of no interest then startup performance will suffer.", ""), "Class=""tableroweven"" ", "1", "Left"))
            .Append("</tr></table>")
            .Append("<p><table width='700' align='center' frame='void'><tr>")
            .Append(hsCommon.FormatCell("Backup Provisions", "Class=""tableheader"" ", "2", "Center"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Path to backup folder", "Class=""tableroweven"" ", "1", "Left"))
            .Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "BackupDatabase", gBackupDatabase, 30, "Config, Data, and script HS subfolders will be copied at midnight to a newly created folder in the specified path.  Backup can be used to restore to a prior setup.", ""), "Class=""tableroweven"" ", "1", "Left"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Path(s) to Additional Source Folder(s)", "Class=""tableroweven"" ", "1", "Left"))
            .Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "BackupExtra", gBackupExtra, 60, "Full path Of other folders that should be included In backup.  If multiple Then separate Each With semicolon.", ""), "Class=""tableroweven"" ", "1", "Left"))
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Days Between Full Backup", "Class=""tableroweven"" ", "1", "Left"))
            .Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "BackupModulo", gBackupModulo, 60, "Backup will occcur daily And save files that have changed since the prior day.  An unconditional backup will occur on the interval of days specified.  If one desires a full backup every week then enter 7.  If a full backup every day then enter 1", ""), "Class=""tableroweven"" ", "1", "Left"))
            Dim sValue As String
            If gAllocatedBackupSize < 0 Then
                sValue = ""
            Else
                sValue = gAllocatedBackupSize.ToString
            End If
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Maximum Space (Gigabytes) Used for Backup", "Class=""tableroweven"" ", "1", "Left"))
            .Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "AllocatedBackupSize", sValue, 60, "Space used for backup will be limited to the number of Gigabytes specified.  Leave blank for unlimited, otherwise when 90% reached then oldest backup folders will be deleted.", ""), "Class=""tableroweven"" ", "1", "Left"))
            If gBackupDuration < 0 Then
                sValue = ""
            Else
                sValue = gBackupDuration.ToString
            End If
            .Append("</tr><tr>")
            .Append(hsCommon.FormatCell("Maximum Number of Days to Retain Backup", "Class=""tableroweven"" ", "1", "Left"))
            .Append(hsCommon.FormatCell(JuiTextBox(MyPageId & "BackupDuration", sValue, 60, "Backup will be removed after the specified number of days has been reached.  Minimum value is 7, or leave blank for unlimited.", ""), "Class=""tableroweven"" ", "1", "Left"))

            .Append("</tr></table>")
            .Append("</td>")
            .Append("</tr></table>")
        End With
        sReturn = Nothing
    End Sub


    Private Function TopicDiscoveryEntry()
        Dim sReturn As New Text.StringBuilder
        For I As Integer = 0 To oMQTTClient.Length - 1
            If oMQTTClient.Length > 1 Then sReturn.Append(gMQTTBroker(I))
            sReturn.Append(JuiRadio(MyPageId & "NoDiscovery" & I.ToString, {"Discover All Published MQTT Topics", "Listen for Only Associated And MQTT Trigger Topics", "Listen for Only using the Wildcared Template below"}, gSubscribeOption(I), "Discover listens for all (#) topics otherwise subscribe to only Associated topics", ""))
            sReturn.Append(JuiTextBox(MyPageId & "SubscriptionTemplate" & I.ToString, gSubscriptionTemplate(I), "40", "Separate each topic by comma.  + And # wildcard symbols are honored", ""))
            If gSubscribeOption(I) = 0 Then
                If gPreviousSubscribeOption(I) <> 0 Then
                    sReturn.Append("Restore to 'Listen Only' option after specified minutes")
                    Dim sValue As String
                    If gDiscoveryRestoreMinutes(I) = 0 Then
                        sValue = ""
                    Else
                        sValue = Math.Round(gDiscoveryRestoreMinutes(I) / 6).ToString
                    End If
                    sReturn.Append(JuiTextBox(MyPageId & "DiscoveryRestoreMinutes" & I.ToString, sValue, "10", "Restore to 'Listen Only' option after specified number of minutes", ""))
                End If
            End If
            If I < oMQTTClient.Length - 1 Then sReturn.Append("<br>")
        Next
        Return sReturn.ToString
    End Function
    Private Function AutoAssociateEntry() As String
        Dim sReturn As New Text.StringBuilder
        For I As Integer = 0 To oMQTTClient.Length - 1
            If oMQTTClient.Length > 1 Then sReturn.Append(gMQTTBroker(I))
            sReturn.Append(JuiTextBox(MyPageId & "AutoAssociateTemplate" & I.ToString, Join(gAutoAssociateTemplate(I), ","), "75", "Enter topic template For auto-association Of plugin devices.  When Not blank And a topic that matches template Is received Then HS device(s) will be automatically created With publish topic Set To the Default Topic Template And Default Payload Template (e.g. +/Tasmota/# For any topic that Is Tasmota In the second position).Use comma To separate desired topics.", ""))
            If I < oMQTTClient.Length - 1 Then sReturn.Append("<br>")
        Next
        Return sReturn.ToString
    End Function
    Private Function SignLogEntry() As String
        Try
            Dim names(0) As String
            names(0) = "No Log Action"
            Dim iSel As Integer = 0
            Dim sLogLabels() As String = FindSignTopic()
            If sLogLabels IsNot Nothing Then
                ReDim Preserve names(sLogLabels.Length)
                For Z = 0 To sLogLabels.Length - 1
                    names(Z + 1) = sLogLabels(Z)
                Next
            End If
            iSel = gSignLog

            Return JuiRadio(MyPageId & "SignLog", names, iSel, "HS Log can be sent to messaging sign using the publish topic for this device.  They will retain the color of message in log.  Regular Expression filter on General tab filters  the type field of the message that will be sent to sign.", "")
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SignLogEntry", ex)
            Return ""
        End Try
    End Function
    Private Function SignFileEntry() As String
        Try
            Dim names(0) As String
            names(0) = "No Image File Change Action"
            Dim sLogLabels() As String = FindSignTopic()
            Dim iSel As Integer
            If sLogLabels IsNot Nothing Then
                ReDim Preserve names(sLogLabels.Length)
                Dim sDelim As String = "<br>"
                For Z = 0 To sLogLabels.Length - 1
                    names(Z + 1) = sLogLabels(Z)
                Next
            End If
            iSel = gSignFile
            Return JuiRadio(MyPageId & "SignFile", names, iSel, "jpg images can be sent to the LED Messaging Sign when an identified file path has changed.  The filepath being monitored is setup on the General tab.", "")
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SignFileEntry", ex)
            Return ""
        End Try
    End Function
    Private Function SignLogFilterEntry() As String
        Try
            Return JuiTextBox(MyPageId & "SignLogFilter", gSignLogFilter, "75", "Regular Expression to select the subset of HS log entries that will be sent to messaging sign.", "")
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SignLogFilterEntry", ex)
            Return ""
        End Try
    End Function
    Private Function SignImageFilePathEntry() As String
        Try
            Return JuiTextBox(MyPageId & "SignFilePath", gSignFilePath, "75", "jpg file or folder in which it is located that will be monitored for change in last modified date and then sent to LED Messaging Sign as a jpg image.", "")
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SignLogFilterEntry", ex)
            Return ""
        End Try
    End Function

    Private Function ExpressEntry(ByVal bExpress As Boolean, ByVal sIndex As String) As String
        Return JuiCheckbox(MyPageId & "L" & sIndex, "", bExpress, "Check to assign this Topic to Express mode where only update of HS Device will occur.  No other support such as event actions or history will occur in Express mode.", "")
    End Function
    Private Function AcceptEntry(ByVal oMQTT As MqttReport, ByVal sIndex As String, ByVal sToolTip As String) As String
        If oMQTT.PluginDevice = Enums.PluginDevice.Parent_Link Then
            Return "&nbsp;"
        Else
            Return JuiCheckbox(MyPageId & "A" & sIndex, "", oMQTT.Accept, sToolTip, "")
        End If
    End Function
    Private Function HSTopicEntry(oMQTT As MqttReport, sIndex As String) As String
        Try
            With oMQTT
                Dim sReturn As New Text.StringBuilder

                sReturn.Append("Dev: ")
                sReturn.Append(MQTTName(.Ref))
                If .Accept Then
                    sReturn.Append("<br>")
                    sReturn.Append("Command HS Device on subscribed Topic:")
                    sReturn.Append(JuiTextBox(MyPageId & "C" & sIndex, .Source, "40", "Received message Topic to command HS Device to change.  Received Payload will be the command", ""))
                    Dim sTopic As String
                    If .Topic = "" Then
                        sTopic = gDefaultTopicTemplate
                    Else
                        sTopic = .Topic
                    End If
                    sReturn.Append("Publish message on Device change using Topic:")
                    sReturn.Append(JuiTextBox(MyPageId & "T" & sIndex, sTopic, "40", "Substitutions are $$NAME:,$$ROOM;$$FLOOR;$$COMPUTER:,$$INTERFACE:,$$INSTANCE:,$$TYPE:,$$ADDRESS:,$$CODE:,$$REF:,$$TASMOTACMND: and those in the payload list", ""))
                    sReturn.Append("Encode Payload per template:")
                    sReturn.Append("<br>")
                    sReturn.Append(JuiTextBox(MyPageId & "D" & sIndex, oMQTT.Template, "40", "Substitutions are $$VALUE:,$$VALUE_EUROPE:,$$PREVIOUS:,$$PUBLISHED:,$$STRING:,$$CONTROL:,$$STATUS:,$$LABEL:,$$VSP:,$$PAYLOAD:,$$PAYLOAD_EUROPE:,$$TOPIC:,$$DATE:,$$TIME:,$$LASTDATE:,$$DEVICETYPE:,$$DEVICESUBTYPE: and those in status Topic list", ""))
                End If
                Return sReturn.ToString
            End With


        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "HSTopicEntry " & sIndex, ex)
            Return ""

        End Try
    End Function
    Private Function AddQOS(ByVal iQOS As Integer, ByVal sKey As String) As String
        Return JuiRadio(sKey, {"At Most", "At Least", "Exactly"}, iQOS, "Select among the three levels of Quality Of Service", "")
    End Function
    Public Function BrokerRetainEntry() As String
        Dim aOption() As String = {"Discard Retain on Shutdown", "Persist Retain through Restart", "No Internal Broker"}
        Return JuiRadio(MyPageId & "MQTTBrokerRetain", aOption, gMQTTBrokerRetain, "When using the internal MQTT Broker the option exists to save retained messages on shutdown and then restore them on restart.  This is standard operation for MQTT Broker.  The other option is to only persist retain messages for those that are received since a restart.", "")
    End Function
    Public Function BrokerIPEntry() As String
        Return JuiTextBox(MyPageId & "MQTTBroker", Join(gMQTTBroker, ";"), "60", "MQTT Broker (e.g. Mosquitto) network name Or IP address. Separate multiple brokers IP address With semicolon.  If left blank then branelorMQTT will spawn its own internal MQTT Broker unless ""No Internal Broker"" is selected.", "")
    End Function
    Private Function RefEntry(oMQTT As MqttReport, sIndex As String) As String
        If oMQTT.PluginDevice = Enums.PluginDevice.Parent_Link Then
            If oMQTT.Ref = -1 Then
                Return ""
            Else
                Return oMQTT.Ref.ToString
            End If
        Else
            Dim Ref As Integer = oMQTT.Ref
            Dim sRef As String = Ref.ToString
            If oMQTT.PluginDevice = Enums.PluginDevice.Unconnected OrElse sRef <> -1 Then
                Dim sSub As New Text.StringBuilder
                Dim sPopup As String
                If oMQTT.PluginDevice = Enums.PluginDevice.Unconnected Then
                    sPopup = oMQTT.Ref.ToString
                    sSub.Append("NonPluginPopup('")
                Else
                    sPopup = oMQTT.Source
                    If oMQTT.PluginDevice = Enums.PluginDevice.Parent_Link Then Return sRef
                    sSub.Append("PluginPopup('")
                End If
                sSub.Append("/")
                sSub.Append(PLUGIN_NAME)
                sSub.Append("/")
                sSub.Append("Popup.html?")
                sSub.Append("Edit")
                sSub.Append("=")
                sSub.Append(JsStringEncode(sPopup.Replace("?", "^3").Replace("&", "^4")))
                sSub.Append("');")

                Return JuiHyperButton("E" & sIndex, sRef, sSub.ToString, "Click to populate device properties and Edit in popup window")
            Else
                If oMQTT.PluginDevice = Enums.PluginDevice.Field Then
                    Return JuiTextBox(MyPageId & "N" & sIndex, "", "4", "Enter an existing HS Feature to associate this subscribed topic.  This can be the Ref of a non-plugin device or it can be the Ref of another branelorMQTT device to associate multiple MQTT topics to the same HS device. If new HS device is to be created then check the 'A' box", "")
                Else
                    Return ""
                End If
            End If
        End If
    End Function
    Private Function TopicEntry(ByVal oMQTT As MqttReport, sIndex As String) As String
        Try
            With oMQTT
                If .PluginDevice = Enums.PluginDevice.Parent_Link Then
                    Return .Source
                End If
                Dim sReturn As New Text.StringBuilder
                Dim sTopic As String = arrIndex(CInt(sIndex))

                Dim bJson As Boolean = InStr(oMQTT.Source, ":") <> 0
                Dim sIndent As String = "&nbsp;&nbsp;"

                Dim sDevice As String
                If .Accept OrElse .Ref <> -1 Then
                    If .Ref > -1 Then
                        If bJson Then sReturn.Append(sIndent)
                        sDevice = "Dev: " & MQTTName(.Ref)
                        If .Accept Then sDevice = sDevice & "<br>"
                    Else
                        sDevice = ""
                    End If
                Else
                    sDevice = ""
                End If

                sReturn.Append(sDevice)

                If bJson Then sReturn.Append(sIndent)
                sReturn.Append("Sub: ")
                sReturn.Append(HttpUtility.HtmlEncode(.Source))
                If .Accept Then
                    sReturn.Append("<br>")
                    If bJson Then sReturn.Append(sIndent)
                    sReturn.Append("Pub: the following Topic on Device command")
                    sReturn.Append(JuiTextBox(MyPageId & "S" & sIndex, .Topic, "40", "Enter Topic published when HS commands Device", ""))
                End If
                sTopic = sReturn.ToString
                sReturn = Nothing
                Return sTopic
            End With
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "TopicEntry " & sIndex, ex)
            Return ""
        End Try
    End Function
    Private Function ManRefEntry(ByVal sText As String) As String
        Try
            Dim sReturn As String
            If bEditPopup Then
                sReturn = "Ref:&nbsp;" & sText
            Else
                sReturn = "Ref;&nbsp;" & JuiTextBox(MyPageId & "ManRef", sText, "4", "Enter existing HS unique reference number (DeviceRef)", "")
            End If
            Return sReturn
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "ManRefEntry " & sText, ex)
            Return ""
        End Try
    End Function
    Private Function ManSourceEntry(ByVal sSource As String) As String
        Try
            Dim sReturn As String
            If bEditPopup Then
                sReturn = "Sub:&nbsp;" & HttpUtility.HtmlEncode(sSource)

            Else
                sReturn = "Sub:&nbsp;" & JuiTextBox(MyPageId & "ManSource", sSource, "45", "Enter subscription topic.  Use : for JSON keys.", "")
            End If
            Return sReturn

        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "ManSourceEntry " & sSource, ex)
            Return ""
        End Try
    End Function
End Class
