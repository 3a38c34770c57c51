' Bridges a background helper process to HomeSeer over MQTT, turning the devices that helper
' reports into HomeSeer features and turning HomeSeer control changes back into write requests.
' The class launches the helper, watches its online and offline reports, and publishes quoted
' requests to the "Hubspace/request" topic. A pool thread polls for attribute values, and
' ProcessAttributes maps each value through the key dictionary that ProcessMeta rebuilds from
' device metadata. The first time an attribute appears, CreateHSDevice registers it with HomeSeer.
' All of these share the two dictionaries and the stored process id, so metadata has to be
' processed before any attribute can produce a feature.
Option Strict On
Option Explicit On
Imports System.Text
Imports System.IO
Imports System.Threading
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Identification
Imports HomeSeer.PluginSdk.Devices.Controls

''' <summary>
''' One instance owns the helper process and the poll thread. The constructor launches or adopts the
''' helper, and Shutdown or StopHubspaceThread tears it down; these coordinate through bShutdown and
''' the global gHubspaceThreadActive flag.
''' </summary>
Friend Class Hubspace
    ''' <summary>
    ''' Entries are added by ProcessAttributes as Nothing when an unknown device id first appears,
    ''' and ProcessMeta replaces them with parsed metadata. Code that reads an entry's Description
    ''' must skip Nothing values, as BuildKeyDictionary and ProcessAttributes do.
    ''' </summary>
    Dim hubspaceDeviceDictionary As New Dictionary(Of String, HubspaceMetaData) 'a collection of hubspace meta data records by device id.  A null value indicates record is being built asynchronously
    ''' <summary>
    ''' Maps "deviceId_attributeId" to the item name "FriendlyName_Function_Key_DeviceId". It is
    ''' rebuilt as a whole by BuildKeyDictionary, and ProcessAttributes only reports attributes
    ''' whose key is present here.
    ''' </summary>
    Dim hubspaceKeyDictionary As New Dictionary(Of String, String)
    ''' <summary>
    ''' Zero means no helper process is known. SendCommand launches a new helper whenever it finds
    ''' zero, and Shutdown and the offline handling in ProcessResponse reset it to zero.
    ''' </summary>
    Private iHubspaceProcessId As Integer

    ''' <summary>
    ''' Folder prefix for the on and off images attached to button-style features. Some light cases
    ''' below build the same prefix inline instead of using this constant.
    ''' </summary>
    Const sGraphicPath As String = "/images/HomeSeer/status/"
    ''' <summary>
    ''' Set by StopHubspaceThread and Shutdown. It ends the poll loop and stops ProcessResponse from
    ''' relaunching the helper when its offline report arrives.
    ''' </summary>
    Dim bShutdown As Boolean
    ''' <summary>
    ''' Set to True by ProcessResponse when an online report carries the current process id, and to
    ''' False when an offline report arrives outside shutdown.
    ''' </summary>
    Dim bOnline As Boolean = False

    ''' <summary>
    ''' Holds the most recent metadata parsed in ProcessMeta. Individual entries are copied into
    ''' hubspaceDeviceDictionary from here.
    ''' </summary>
    Dim oHubspaceMeta As HubspaceMeta
    Private Const SIMULATE As Boolean = False

    ''' <summary>
    ''' A non-empty sPid adopts a helper that is already running. CInt throws if sPid is not
    ''' numeric. Without a pid, an Exit request goes out before a new helper is started, so any
    ''' helper still listening on the request topic is asked to quit first.
    ''' </summary>
    Public Sub New(Optional sPid As String = "")
        bShutdown = False
        ' Adopting an existing pid skips the launch entirely. SendCommand will then only publish
        ' requests and will not start a second process.
        If sPid <> "" Then
            iHubspaceProcessId = CInt(sPid)
        Else
            ' Exit goes straight to DefaultPublish rather than through SendCommand. SendCommand
            ' would launch a helper first because no process id is known yet.
            ExitAllHubspacePython()
            StartHubspacePython()
        End If
        ' Polling starts in both constructor paths. StartHubspaceThread still declines when
        ' credentials are missing, the poll rate is zero or disconnect is set.
        StartHubspaceThread()

    End Sub

    ''' <summary>
    ''' Waits for HubspaceThread to see bShutdown and clear gHubspaceThreadActive. The loop runs 201
    ''' times with a 100 ms sleep, so it gives up after about 20 seconds and returns without any
    ''' signal of whether the thread actually ended.
    ''' </summary>
    Public Sub StopHubspaceThread()
        bShutdown = True
        ' The loop returns as soon as the flag is false. A thread that never started leaves the
        ' flag false, so the method returns at once in that case.
        For i As Integer = 0 To 200
            If Not gHubspaceThreadActive Then Exit Sub
            Thread.Sleep(100)
        Next

    End Sub

    ''' <summary>
    ''' Publishes a bare quoted "Exit" payload to the request topic. It does not touch
    ''' iHubspaceProcessId and does not need a running process of its own.
    ''' </summary>
    Private Sub ExitAllHubspacePython()
        DefaultPublish("Hubspace/request", ControlChars.Quote & "Exit" & ControlChars.Quote, 0, False)

    End Sub
    ''' <summary>
    ''' Only starts a helper when none is recorded. SendCommand does the actual launch because the
    ''' id is zero, and then publishes the quoted "Start" request to the new process.
    ''' </summary>
    Private Sub StartHubspacePython()

        ' ProcessResponse clears the id before calling here after an offline report. That ordering
        ' makes this check pass so that a replacement helper is launched.
        If iHubspaceProcessId = 0 Then
            SendCommand("Start", "0", "0", "0")

        End If
    End Sub

    ''' <summary>
    ''' bShutdown is set before anything else so that the offline report the helper sends while
    ''' exiting is not treated as a crash by ProcessResponse.
    ''' </summary>
    Public Sub Shutdown(Optional bSendExitCommand As Boolean = True)
        bShutdown = True
        If bSendExitCommand Then
            ' Asks the helper to exit over MQTT before the process is killed below. The kill then
            ' only matters if the helper is still running.
            SendCommand("Exit", "0", "0", "0")


        End If
        ' Kills the helper by its recorded id as a fallback. GetProcessById throws when no such
        ' process exists, and the empty Catch ignores that along with any failure to kill.
        If iHubspaceProcessId <> 0 Then
            Try
                Dim oProcess As Process = Process.GetProcessById(iHubspaceProcessId)
                If oProcess IsNot Nothing Then oProcess.Kill()
            Catch logEx As Exception
            End Try
            ' Reset in every case, so a later SendCommand starts a fresh helper instead of
            ' addressing the old id.
            iHubspaceProcessId = 0

        End If

    End Sub
    ''' <summary>
    ''' sSource has the form "topic:item", where item is "FriendlyName_Function_Key_DeviceId" as
    ''' built by BuildKeyDictionary. The data written depends on the function class found in the
    ''' device metadata for that key.
    ''' </summary>
    Public Sub SendHubspaceCommand(sSource As String, nControlValue As Double, sControlString As String)
        'source item is FriendlyName_Function_Key_DeviceId
        Dim sSourceParts As String() = sSource.Split(":"c)
        ' Only the text after the first colon is used as the item. The trailing parts are then
        ' read from the end, so a friendly name that contains underscores still yields the right
        ' id, key and function.
        Dim sParts As String() = sSourceParts(1).Split("_"c)
        ' Example: "Hubspace/Porch:My_Porch_power_1_abc" gives device "abc", key "1" and function
        ' "power". The leading parts are not needed here.
        Dim sDeviceId As String = sParts(sParts.Length - 1)
        Dim sDeviceKey As String = sParts(sParts.Length - 2)
        Dim sFunctionName As String = sParts(sParts.Length - 3)

        Dim oMqttReport As New MqttReport
        ' A report exists only for items CreateHSDevice registered. Without one there is no
        ' template for the color-sequence case, so the request is logged and dropped.
        If Not MqttAppModule.MQTTReceiveDictionary.TryGetValue(sSource, oMqttReport) Then
            hsCommon.hsWritelog("branelorMQTT Debug", "Unable to deliver request for " & sSource & " because no record for it exists")
            Exit Sub
        End If
        ' A device id may be present with a Nothing value while its metadata is pending.
        ' ContainsKey passes in that case, and reading Description below would then fail.
        If Not hubspaceDeviceDictionary.ContainsKey(sDeviceId) Then
            hsCommon.hsWritelog("branelorMQTT Debug", "Unable to deliver request for Hubspace Device" & sDeviceId & " because no meta record for it exists")
            Exit Sub
        End If
        Dim oHsDevice As HubspaceMetaData = hubspaceDeviceDictionary.Item(sDeviceId)

        Dim oStrings As New List(Of String)
        Dim oValues As New List(Of String)
        Dim bFound As Boolean = False
        Dim sFunctionClass As String = ""
        Dim sFunctionInstance As String = ""
        'scan for a hubspace value mapping
        For Each oFunction In oHsDevice.Description.Functions
            ' Scans every value of every function for a device value with the same key. The first
            ' function that matches supplies both class and instance, and the flag breaks out of
            ' the two outer loops.
            For Each oValue In oFunction.Values
                For Each oDeviceValue In oValue.DeviceValues
                    ' The key is compared as text against the device value key, the same form used
                    ' when building the key dictionary.
                    If sDeviceKey = oDeviceValue.Key Then
                        sFunctionClass = oFunction.FunctionClass
                        sFunctionInstance = oFunction.FunctionInstance
                        bFound = True
                    End If
                Next
                ' The innermost loop does not exit on a match, so a later device value with the
                ' same key in the same value can still overwrite class and instance. Both would
                ' come from the same function in that case.
                If bFound Then Exit For
            Next
            If bFound Then Exit For
        Next
        Dim sMQTTData As String
        ' RGB data is sent as exactly six characters, padded on the left with zeros. A control
        ' string of "ff00" becomes "00ff00", and a longer string keeps only its last six
        ' characters.
        If sFunctionClass = "color-rgb" Then
            sMQTTData = "000000" & sControlString
            sMQTTData = sMQTTData.Substring(sMQTTData.Length - 6, 6)
        ElseIf sFunctionClass = "color-temperature" OrElse sFunctionInstance = "preset" Then
            ' Padding with four zeros makes sure at least four hex digits exist before the last
            ' four are split into two byte pairs.
            sMQTTData = "0000" & Hex(nControlValue)
            sMQTTData = sMQTTData.Substring(sMQTTData.Length - 2, 2) & sMQTTData.Substring(sMQTTData.Length - 4, 2)

        ElseIf sFunctionClass = "color-sequence" Then
            ' The report's template has every "$$VALUE:" replaced by the numeric control value,
            ' compared without regard to case. The result is passed through ExpandedPayload to
            ' give the data string.
            sMQTTData = ExpandedPayload(Replace(oMqttReport.Template, "$$VALUE:", nControlValue.ToString, , , CompareMethod.Text), oMqttReport, "", 0, "")

        Else
            ' Every other function sends one byte as two hex digits. 5 gives "05", 255 gives "FF",
            ' and 300 ("12C") keeps only its last two digits, "2C".
            sMQTTData = "0" & Hex(nControlValue)
            sMQTTData = sMQTTData.Substring(sMQTTData.Length - 2, 2)
        End If


        'add data for effected function into data string

        SendCommand("Write", sDeviceId, sDeviceKey, sMQTTData)

    End Sub

    ''' <summary>
    ''' Every request to the helper goes through here. If no helper is recorded one is launched
    ''' first; then the payload is a quoted string holding the function name, and for "Write" also
    ''' the device id, key and data, published to "Hubspace/request".
    ''' </summary>
    Public Sub SendCommand(sFunctionIndex As String, sDeviceID As String, sActionID As String, sData As String)
        Dim sPythonPath As String = gHubspacePythonPath


        Dim sJson As New StringBuilder
        hsCommon.hsWritelog("branelorMQTT Debug", "HubspaceSendCommand " & sPythonPath & " processId " & iHubspaceProcessId.ToString & " Function " & sFunctionIndex & " Device " & sDeviceID)
        hsCommon.hsWritelog("branelorMQTT Debug", "HubspacePythonPresent " & System.IO.File.Exists(sPythonPath).ToString)

        ' A launch happens on any call while the id is zero, including calls from polling and
        ' metadata requests, so the first request after a crash or shutdown restarts the helper.
        If iHubspaceProcessId = 0 Then
            Dim oProcess As New Process()
            Dim oStartInfo As New ProcessStartInfo()
            oStartInfo.WindowStyle = ProcessWindowStyle.Hidden
            ' InStrRev returns the 1-based position of the last separator. For
            ' "/opt/scripts/hub.py" it returns 13, and Substring(0, 12) gives "/opt/scripts" as
            ' the working directory. A path with no separator leaves the working directory unset.
            Dim x As Integer = InStrRev(gHubspaceScriptPath, slash)
            ' x - 1 is the zero-based index of the separator itself, so the directory is taken
            ' without its trailing separator.
            If x > 0 Then oStartInfo.WorkingDirectory = gHubspaceScriptPath.Substring(0, x - 1)
            oStartInfo.UseShellExecute = True
            ' Quoted on Windows so an interpreter path containing spaces stays one file name; Linux
            ' takes the path as it is.
            oStartInfo.FileName = If(slash = "/", gHubspacePythonPath, """" & gHubspacePythonPath & """")

            ' Positional arguments in a fixed order: script path, account user name, transformed
            ' account password, broker host, broker port, then optionally broker user name and
            ' transformed broker password. The script reads them by position, so the order must
            ' not change.
            sJson.Append(QuotedArgument(gHubspaceScriptPath))
            sJson.Append(" ")
            sJson.Append(QuotedArgument(gHubspaceUsername))
            sJson.Append(" ")
            ' The password is passed through InvertedPassword rather than as typed. The same
            ' transformation is applied to the broker password below.
            sJson.Append(QuotedArgument(InvertedPassword(gHubspacePassword)))
            sJson.Append(" ")
            sJson.Append(QuotedArgument(gMQTTBroker(0)))
            sJson.Append(" ")
            ' The port is appended without quoting because it is a number. Only the first broker
            ' entry, index 0, is ever passed to the helper.
            sJson.Append(gMQTTBrokerPort(0))
            ' Broker credentials are added only when a user name is set. Both are then appended as
            ' a pair, keeping the positions fixed for the script.
            If gMQTTBrokerUsername(0) <> "" Then
                sJson.Append(" ")
                sJson.Append(QuotedArgument(gMQTTBrokerUsername(0)))
                sJson.Append(" ")
                sJson.Append(QuotedArgument(InvertedPassword(gMQTTBrokerPassword(0))))

            End If


            'currently single server mqtt connection is required.
            oStartInfo.Arguments = sJson.ToString
            ' Process.Start can return Nothing when shell execution reuses an existing process. In
            ' that case no id is stored and the next call will try to launch again.
            Dim ProcessReturn As Process = Process.Start(oStartInfo)
            hsCommon.hsWritelog("branelorMQTT Debug", "HubspaceStartPython " & gHubspaceScriptPath & " cmd " & (ProcessReturn Is Nothing).ToString)
            If ProcessReturn IsNot Nothing Then hsCommon.hsWritelog("branelorMQTT Debug", "HubspaceStartPythonProcId " & ProcessReturn.Id.ToString)
            ' The id is copied before Dispose. Only the number is needed later, to match online
            ' and offline reports and to kill the process at shutdown.
            If ProcessReturn IsNot Nothing Then
                iHubspaceProcessId = ProcessReturn.Id
                ProcessReturn.Dispose()
            End If
            ' When no devices are known yet, waits one second so the freshly started helper has
            ' time to connect before the request below is published.
            If hubspaceDeviceDictionary.Count = 0 Then Thread.Sleep(1000)
            Dim mqttReport As New MqttReport
            ' Reads the last online report stored for the helper's LWT topic. A payload other than
            ' "true", or no report at all, is only logged; the request is still published.
            If MqttAppModule.MQTTReceiveDictionary.TryGetValue("Hubspace/LWT:Online", mqttReport) Then
                If mqttReport.Payload <> "true" Then
                    hsCommon.hsWritelog("branelorMQTT Debug", "HubspaceRequest is not Online when attempting to send command")
                End If
            Else
                hsCommon.hsWritelog("branelorMQTT Debug", "HubspaceRequest has not yet reported LWT")

            End If
        End If
        ' The same builder held the launch arguments and is cleared here so it can be reused for
        ' the request payload.
        sJson.Clear()

        sJson.Append(ControlChars.Quote)
        sJson.Append(sFunctionIndex)
        ' Only "Write" carries parameters. Other functions such as "Start", "Exit", "Meta" and
        ' "Attributes" are sent as the bare quoted name, and their id and data arguments are
        ' ignored.
        If sFunctionIndex = "Write" Then
            sJson.Append(",")
            ' Empty fields are sent as "0" so the comma-separated payload always has four fields.
            ' A write of "0BB8" to key 3 of device abc gives "Write,abc,3,0BB8" inside quotes.
            If sDeviceID = "" Then sJson.Append("0") Else sJson.Append(sDeviceID)
            sJson.Append(",")
            If sActionID = "" Then sJson.Append("0") Else sJson.Append(sActionID)

            sJson.Append(",")
            If sData = "" Then sJson.Append("0") Else sJson.Append(sData)

        End If

        ' The whole payload is wrapped in double quotes, matching the quoted "Exit" sent by
        ' ExitAllHubspacePython.
        sJson.Append(ControlChars.Quote)

        ' Publishing does not wait for any reply. Results come back through ProcessResponse,
        ' ProcessAttributes and ProcessMeta as separate messages.
        DefaultPublish("Hubspace/request", sJson.ToString, 0, False)

    End Sub
    ''' <summary>
    ''' Wraps one value in double quotes for a process argument string, so values with spaces or
    ''' quotes arrive as a single argument. Nothing is treated as an empty string and becomes "".
    ''' </summary>
    Private Function QuotedArgument(sValue As String) As String
        If sValue Is Nothing Then sValue = ""
        ' Each quote is escaped with a backslash, and any backslashes just before it are doubled.
        ' For example, a"b becomes a\"b, and a\"b becomes a\\\"b.
        Dim sEscaped As String = System.Text.RegularExpressions.Regex.Replace(sValue, "(\\*)""", "$1$1\""")
        ' Trailing backslashes are doubled because a closing quote follows them. C:\dir\ becomes
        ' "C:\dir\\", so the final backslash does not escape that quote.
        sEscaped = System.Text.RegularExpressions.Regex.Replace(sEscaped, "(\\+)$", "$1$1")
        Return ControlChars.Quote & sEscaped & ControlChars.Quote
    End Function
    ''' <summary>
    ''' Transforms a password byte by byte before it is put on the command line. Each UTF-8 byte is
    ''' XORed with 255 and masked to 7 bits: "a" (97) becomes 158 and then 30. Every result is below
    ''' 128.
    ''' </summary>
    Private Function InvertedPassword(sPassword As String) As String
        Dim bytearray As Byte() = Encoding.UTF8.GetBytes(sPassword)
        For i As Integer = 0 To bytearray.Length - 1
            ' The And 127 mask keeps each result within 0 to 127, which CByte accepts and which
            ' maps to a single UTF-8 character when decoded below.
            bytearray(i) = CByte(((bytearray(i) Xor 255) And 127))
        Next
        Return (Encoding.UTF8.GetString(bytearray))
    End Function

    ''' <summary>
    ''' Publishes a bare "Meta" request. The answer arrives later and is handled by ProcessMeta,
    ''' which fills the placeholders that ProcessAttributes left in the device dictionary.
    ''' </summary>
    Private Sub GetMetaData()
        'resubmit with meta data request
        SendCommand("Meta", "0", "0", "0")
    End Sub
    ''' <summary>
    ''' Publishes a bare "Attributes" request. The poll thread calls it, and the reply is handled by
    ''' ProcessAttributes.
    ''' </summary>
    Private Sub GetState()
        SendCommand("Attributes", "0", "0", "0")
    End Sub


    ''' <summary>
    ''' Handles the helper's online and offline reports by prefix. Only reports whose pid matches
    ''' the recorded process id change state, so reports from older or foreign helper processes are
    ''' ignored.
    ''' </summary>
    Public Sub ProcessResponse(sJSON As String)
        ' The prefix check is exact, so "Online" has to be the first key with no whitespace before
        ' the value. Any other layout falls through to the log branch.
        If sJSON.StartsWith("{""Online"":true") Then
            Dim iPid As Integer = GetLWTPid(sJSON)
            ' A pid that is missing or not numeric comes back as -1 and never matches a stored id,
            ' which is zero or a real process id.
            If iPid = iHubspaceProcessId Then bOnline = True
        ElseIf sJSON.StartsWith("{""Online"":false") Then
            Dim iPid As Integer = GetLWTPid(sJSON)
            ' A matching pid means the helper this instance launched has gone offline.
            If iPid = iHubspaceProcessId Then
                ' During shutdown the offline report is expected, so nothing is relaunched and the
                ' id is left for Shutdown to clear.
                If Not bShutdown Then
                    bOnline = False
                    iHubspaceProcessId = 0
                    StartHubspacePython()
                End If
            End If
        Else
            ' Anything that is not an online or offline report is only logged here; attributes and
            ' metadata go through their own methods.
            hsCommon.hsWritelog("branelorMQTT Debug", "Hubspace response: " & sJSON)
        End If

    End Sub
    ''' <summary>
    ''' Reads the "pid" item from the report. A value IsNumeric rejects gives -1, so callers can
    ''' compare without a separate check.
    ''' </summary>
    Private Function GetLWTPid(sJSON As String) As Integer
        Dim sPid As String = hsCommon.GetJSONItem("pid", sJSON)
        ' CInt rounds a fractional pid and throws on a number outside the Integer range.
        If IsNumeric(sPid) Then Return CInt(sPid) Else Return -1
    End Function


    ''' <summary>
    ''' Rebuilds the key dictionary from scratch after each metadata update. An exception stops the
    ''' rebuild part way and is logged, leaving a partial dictionary that later attribute lookups
    ''' will use.
    ''' </summary>
    Public Sub BuildKeyDictionary()
        Dim sId = ""
        Try
            ' A new dictionary replaces the old one, so keys of removed devices or functions
            ' disappear.
            hubspaceKeyDictionary = New Dictionary(Of String, String)
            For Each oDeviceKVP As KeyValuePair(Of String, HubspaceMetaData) In hubspaceDeviceDictionary
                ' Placeholder entries without metadata are skipped. Their attributes therefore map
                ' to nothing until their metadata arrives.
                If Not oDeviceKVP.Value Is Nothing Then
                    Dim oDevice = oDeviceKVP.Value


                    Dim sDeviceId As String = oDeviceKVP.Key

                    ' Power-outlet devices are limited to toggle functions in the test below.
                    ' Every key they contribute therefore becomes an Off/On button in
                    ' CreateHSDevice.
                    Dim sDeviceClass = oDevice.Description.Device.DeviceClass

                    For Each oFunction In oDevice.Description.Functions
                        ' Devices of every other class keep all their functions.
                        If sDeviceClass <> "power-outlet" OrElse oFunction.FunctionClass = "toggle" Then
                            For Each oValue In oFunction.Values
                                For Each oDeviceValue In oValue.DeviceValues
                                    ' The key is deviceId_attributeKey, the same form
                                    ' ProcessAttributes builds from the attribute id, which is
                                    ' what links reported values back to these entries.
                                    sId = sDeviceId & "_" & oDeviceValue.Key.ToString
                                    ' The first function that claims a key wins. Later functions
                                    ' sharing the key are not added, and Add would throw on a
                                    ' duplicate.
                                    If Not hubspaceKeyDictionary.ContainsKey(sId) Then
                                        Dim sFunction As String
                                        ' The function part is the class alone, or the class and
                                        ' instance separated by a space. Class "fan-speed" with
                                        ' instance "fan" gives "fan-speed fan".
                                        If oFunction.FunctionInstance = "" Then
                                            sFunction = oFunction.FunctionClass
                                        Else
                                            sFunction = oFunction.FunctionClass & " " & oFunction.FunctionInstance
                                        End If
                                        ' Device "abc" named "Porch" with function "power" and key
                                        ' "1" gives the entry "abc_1" mapped to
                                        ' "Porch_power_1_abc". CreateHSDevice and
                                        ' SendHubspaceCommand take the last three parts of this
                                        ' string apart from the end.
                                        hubspaceKeyDictionary.Add(sId, oDevice.FriendlyName & "_" & sFunction & "_" & oDeviceValue.Key & "_" & sDeviceId)
                                    End If
                                Next
                            Next
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "Hubspace BuildKeyDictionary", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Turns an attributes reply into a flat JSON object keyed by item name, for example
    ''' {"Porch_power_1_abc":"1"}. The first time an item is seen it also creates its HomeSeer
    ''' feature. Unknown devices only trigger a metadata request and are left out of the result.
    ''' </summary>
    Public Function ProcessAttributes(sJSONin As String) As String
        'assume all variable data belongs to a sensor device
        Dim bPresent As Boolean = False
        Dim sJSON As String = sJSONin
        ' The reply is expected to be a JSON array of devices; it is wrapped as {"devices": [...]}
        ' so that it deserializes into HubspaceData.
        Dim oAttributes As HubspaceData = hsCommon.ToClass(Of HubspaceData)("{""devices"":" & sJSON & "}", Nothing)
        Dim sReturnJSON As New StringBuilder
        Dim sBav As String = "Hubspace"
        Dim bFirst As Boolean
        sReturnJSON.Append("{")
        bFirst = True
        Dim bMetaCreated As Boolean = False
        ' Devices are processed in reply order. A device that is still pending contributes nothing
        ' until ProcessMeta fills in its metadata.
        For i As Integer = 0 To oAttributes.Devices.Length - 1
            Dim oDevice = oAttributes.Devices(i)
            ' A Nothing entry records the id at once, so repeated polls do not keep requesting
            ' metadata while the answer is still pending.
            If Not hubspaceDeviceDictionary.ContainsKey(oDevice.DeviceID) Then
                'kick off a meta data collection request
                'leave this device at the head of the dictionary and ignore for now
                hubspaceDeviceDictionary.Add(oDevice.DeviceID, Nothing)
                'no meta data for this device Request new meta data
                If Not bMetaCreated Then
                    ' At most one metadata request is sent per call, however many new devices the
                    ' reply contains, because a single Meta reply covers all devices.
                    GetMetaData()
                    bMetaCreated = True
                End If
            Else
                ' The entry may still be Nothing if metadata has not arrived. Such devices are
                ' skipped here.
                Dim oDevicing As HubspaceMetaData = hubspaceDeviceDictionary.Item(oDevice.DeviceID)
                ' Attributes are only reported for devices that have metadata, because the key
                ' dictionary holds no entries for the others.
                If Not oDevicing Is Nothing Then
                    Dim sDeviceClass As String = oDevicing.Description.Device.DeviceClass
                    For x As Integer = 0 To oDevice.Attributes.Length - 1
                        Dim oAttribute As HubspaceAttribute = oDevice.Attributes(x)
                        ' The attribute id is turned into text to match the keys built in
                        ' BuildKeyDictionary. Attributes with no mapping are dropped.
                        Dim sKey As String = oDevice.DeviceID & "_" & oAttribute.Id.ToString
                        ' Items not present in the key dictionary, such as non-toggle functions on
                        ' power outlets, are dropped here.
                        If hubspaceKeyDictionary.ContainsKey(sKey) Then
                            Dim sValueIndex As String = hubspaceKeyDictionary.Item(sKey)
                            ' The topic is the same per-device topic that CreateHSDevice receives.
                            ' The base record and the feature locations are keyed by it.
                            Dim sTopic As String = sBav & "/" & oDevicing.FriendlyName
                            ' The source is "topic:item", the same key CreateHSDevice registers.
                            ' Finding it later means the feature already exists and is not created
                            ' again.
                            Dim sSource As String = sTopic & ":" & sValueIndex
                            Dim sHSData As String = oAttribute.Value.ToString
                            Dim oMqttReport As New MqttReport

                            ' Runs only the first time an item appears. Later polls find the
                            ' record and just add the value to the output.
                            If Not MQTTReceiveDictionary.TryGetValue(sSource, oMqttReport) Then
                                'create the base device if it doesn't exist
                                If Not MQTTReceiveDictionary.ContainsKey(sTopic) Then
                                    ' The base record for the friendly name is created once and
                                    ' saved. Features of the same device then find its ref to set
                                    ' its Location.
                                    Dim oMqttReportTopic As New MqttReport
                                    With oMqttReportTopic
                                        .Init()
                                        .Source = sTopic
                                        ' This base record is marked with plugin device 2; the
                                        ' features created by CreateHSDevice use 1.
                                        .PluginDevice = 2
                                    End With
                                    ' The base record is added to the receive dictionary before
                                    ' being saved, so later items of the same device see it
                                    ' through ContainsKey.
                                    MqttAppModule.MQTTReceiveDictionaryAdd(sTopic, oMqttReportTopic)
                                    Database.SaveReceive(oMqttReportTopic)
                                End If
                                ' Receives the value text as its payload. On failure
                                ' CreateHSDevice logs the error, and this loop still reports the
                                ' value.
                                CreateHSDevice(sBav & "/" & oDevicing.FriendlyName, sValueIndex, sHSData)

                            End If

                            ' A comma goes before every pair after the first, keeping the output
                            ' valid when some attributes are skipped.
                            If Not bFirst Then
                                sReturnJSON.Append(",")
                            Else
                                bFirst = False
                            End If

                            ' The item name becomes the JSON key, so each item appears once for
                            ' each attribute that maps to it.
                            sReturnJSON.Append(ControlChars.Quote)
                            sReturnJSON.Append(sValueIndex)

                            sReturnJSON.Append(ControlChars.Quote)
                            sReturnJSON.Append(":")

                            sReturnJSON.Append(ControlChars.Quote)
                            ' The value goes between quotes without escaping, so a value
                            ' containing a quote or backslash would produce malformed JSON.
                            sReturnJSON.Append(sHSData)
                            sReturnJSON.Append(ControlChars.Quote)
                        End If
                    Next x
                End If
            End If
        Next i
        ' A reply with no mapped attributes returns "{}".
        sReturnJSON.Append("}")

        Return sReturnJSON.ToString

    End Function

    ''' <summary>
    ''' Stores metadata for each listed device id and then rebuilds the key dictionary. Input that
    ''' is neither a JSON array nor a JSON object is logged and not parsed, but the rebuild still
    ''' runs.
    ''' </summary>
    Public Sub ProcessMeta(sJSONin As String)
        'assume valid input

        Dim sJSON As String = sJSONin
        Dim bIsMeta As Boolean = True

        ' A bare array is wrapped as {"meta": [...]} so it deserializes into HubspaceMeta; an
        ' object is passed to ToClass as it is.
        If sJSON.StartsWith("[") Then
            'this is a naked list add the meta category  
            sJSON = "{""meta"":" & sJSON & "}"
        ElseIf Not sJSON.StartsWith("{") Then
            'its probably an HS function response - reject without parsing to object
            hsCommon.hsWritelog("branelorMQTT Debug", "Hubspace Meta Data " & sJSON)
            bIsMeta = False
        End If

        ' Only input that passed the prefix checks is deserialized.
        If bIsMeta Then

            ' The parsed result is kept in a field, but only the per-device entries copied into
            ' the dictionary are read later.
            oHubspaceMeta = hsCommon.ToClass(Of HubspaceMeta)(sJSON, Nothing)
            For i As Integer = 0 To oHubspaceMeta.Meta.Length - 1

                Dim oDevice As HubspaceMetaData = oHubspaceMeta.Meta(i)

                ' Entries without a device id are skipped because there is no key to store them
                ' under.
                If Not oDevice.deviceId Is Nothing Then

                    ' Remove followed by Add replaces any existing entry, whether it was metadata
                    ' or a pending placeholder.
                    If hubspaceDeviceDictionary.ContainsKey(oDevice.deviceId) Then hubspaceDeviceDictionary.Remove(oDevice.deviceId)

                    ' An entry without a Description is stored as Nothing, so it is treated like a
                    ' pending device and skipped by BuildKeyDictionary and ProcessAttributes.
                    If oDevice.Description Is Nothing Then
                        hubspaceDeviceDictionary.Add(oDevice.deviceId, Nothing)
                    Else
                        hubspaceDeviceDictionary.Add(oDevice.deviceId, oDevice)
                    End If
                End If
            Next i
        End If
        ' Runs whatever the input was. After a rejected message the dictionary is rebuilt from
        ' unchanged data.
        BuildKeyDictionary()

    End Sub


    ''' <summary>
    ''' Creates and registers one HomeSeer feature for an item, choosing its control type from the
    ''' device class and the attribute key. sTopic is the per-device topic and sItem is
    ''' "FriendlyName_Function_Key_DeviceId". Any exception is caught and logged, and the feature is
    ''' only registered once its settings are built.
    ''' </summary>
    Private Sub CreateHSDevice(sTopic As String, sItem As String, sPayload As String)
        Try
            ' Function, key and device id are taken from the end, and the leading parts form the
            ' friendly name, which may itself contain underscores. This relies on the layout built
            ' in BuildKeyDictionary.
            Dim sParts As String() = sItem.Split("_"c)
            ' "My_Porch_power_1_abc" splits into five parts; the last three are function "power",
            ' key "1" and device "abc", and the first two are joined back into "My_Porch".
            Dim sDeviceName As String = String.Join("_", sParts, 0, sParts.Length - 3)
            Dim sFunction As String = sParts(sParts.Length - 3)
            Dim sKey As String = sParts(sParts.Length - 2)
            Dim sDeviceId As String = sParts(sParts.Length - 1)
            Dim oMqttReport As New MqttReport

            Dim sSource As String
            Dim sTargetTopic As String
            Dim sLocation As String
            Dim nUses As EControlUse()
            Dim oTypeInfo As New TypeInfo()
            Dim oSubType As EGenericFeatureSubType
            Dim sr As StatusControlCollection
            Dim sc As List(Of StatusControl)
            Dim nList As List(Of VGPItem)
            Dim iMaxSubNrOrdinal As Integer

            Dim bFound As Boolean = False
            ' The item name is the fallback description. When a matching function is found below,
            ' it is replaced by the friendly name, class and instance.
            Dim sControlDescription As String = sItem
            Dim oDevice = hubspaceDeviceDictionary.Item(sDeviceId)
            Dim sDeviceClass = oDevice.Description.Device.DeviceClass
            ' Functions with an empty class are skipped when picking the description. The first
            ' function holding the key supplies the text.
            For Each oFunction In oDevice.Description.Functions
                If oFunction.FunctionClass <> "" Then
                    For Each oValue In oFunction.Values
                        For Each oDeviceValue In oValue.DeviceValues
                            ' The key is compared as text, matching how it was built into the item
                            ' name.
                            If oDeviceValue.Key.ToString = sKey Then
                                ' Trim drops the trailing space left when the instance is empty:
                                ' "Porch" with class "power" and no instance gives "Porch power".
                                sControlDescription = sDeviceName & " " & (oFunction.FunctionClass & " " & oFunction.FunctionInstance).Trim
                                bFound = True
                            End If
                        Next
                        If bFound Then Exit For
                    Next
                    If bFound Then Exit For
                End If
            Next

            ' The report is filled inside this block and added to the receive dictionary once its
            ' type, source, topic, values and template are set. The HomeSeer ref is created after
            ' that and the feature is then adjusted through the ref.
            With oMqttReport
                .Init()
                'set up the device and its controls based on the hubspace device class

                If sDeviceClass = "power-outlet" Then
                    ' Off maps to 0 and On to 1. The MQTT key is the index as text, so a payload
                    ' of "1" shows On.
                    Dim sKeys As String() = New String() {"Off", "On"}
                    Dim sImages As String()
                    nList = New List(Of VGPItem)
                    For nInd As Integer = 0 To sKeys.Length - 1
                        Dim oVgp As New VGPItem
                        oVgp.MQTTKey = nInd.ToString
                        oVgp.HSValue = nInd
                        oVgp.HSControl = sKeys(nInd)
                        oVgp.HSStatus = sKeys(nInd)
                        nList.Add(oVgp)
                    Next
                    ' The source matches the one ProcessAttributes looks up, which stops the
                    ' feature being created again on later polls.
                    sSource = sTopic & ":" & sItem
                    ' The target topic is "Hubspace/" plus the item name plus the key, for example
                    ' "Hubspace/Porch_power_1_abc/1".
                    sTargetTopic = "Hubspace/" & sItem & "/" & sKey
                    .StatusType = StatusTypes.Button 'pair
                    .Source = sSource
                    .Topic = sTargetTopic
                    ' VgpMax is set to the number of value/status pairs added just below.
                    .VgpMax = nList.Count
                    For Each oNvp As VGPItem In nList
                        .AddVGP(oNvp)
                    Next

                    .Template = ""
                    .Accept = True
                    .PluginDevice = 1
                    ' Registered before InitNewSensor so that the report can be found under this
                    ' source while the feature is being created; the returned ref is stored on the
                    ' same report object.
                    MqttAppModule.MQTTReceiveDictionaryAdd(sSource, oMqttReport)
                    ' The ref returned here is used for every HomeSeer property, graphic and
                    ' control change that follows.
                    .Ref = hsCommon.InitNewSensor(sSource, "")
                    ' The description is only set when a matching function was found, meaning it
                    ' differs from the raw item name.
                    If sItem <> sControlDescription Then hs.UpdatePropertyByRef(.Ref, EProperty.Description, sControlDescription)

                    ' The friendly name becomes the feature's Location and "Hubspace" its
                    ' Location2, which groups all features of one physical device together.
                    hs.UpdatePropertyByRef(.Ref, EProperty.Location, sDeviceName)
                    hs.UpdatePropertyByRef(.Ref, EProperty.Location2, "Hubspace")

                    sLocation = sTopic
                    ' The base record created in ProcessAttributes also gets the friendly name as
                    ' its Location, so the parent shows up under the same group.
                    If MQTTReceiveDictionary.ContainsKey(sLocation) Then
                        Dim iRefTemp As Integer = MQTTReceiveDictionary.Item(sLocation).Ref
                        hs.UpdatePropertyByRef(iRefTemp, EProperty.Location, sDeviceName)

                    End If

                    ' The images line up with the pair list by position: off.gif for value 0 and
                    ' on.gif for value 1.
                    sImages = New String() {"off.gif", "on.gif"}
                    iMaxSubNrOrdinal = 0
                    For Each oVgp As VGPItem In nList
                        hs.AddStatusGraphicToFeature(.Ref, New StatusGraphic(sGraphicPath & sImages(iMaxSubNrOrdinal), oVgp.HSValue, oVgp.HSStatus))
                        iMaxSubNrOrdinal += 1
                    Next

                    ' Control uses are assigned by position to the controls HomeSeer returns, so
                    ' the first control gets Off and the second gets On.
                    nUses = {EControlUse.Off, EControlUse.On}
                    oTypeInfo = New TypeInfo() With {.ApiType = EApiType.Feature}
                    oTypeInfo.Type = 0
                    oSubType = EGenericFeatureSubType.OnOff
                    oTypeInfo.SubType = oSubType
                    ' The device type is set before the controls are read back, and every branch
                    ' sets Type 0 with the OnOff subtype.
                    hs.UpdatePropertyByRef(oMqttReport.Ref, EProperty.DeviceType, oTypeInfo)

                    ' The controls HomeSeer created for the feature are read back, cleared and
                    ' added again with ControlUse set, because a control's use is set on the
                    ' control object itself.
                    sr = hs.GetStatusControlCollectionByRef(.Ref)
                    sc = sr.GetControlsForRange(Integer.MinValue, Integer.MaxValue)
                    iMaxSubNrOrdinal = 0
                    ' If no controls come back, the feature keeps no controls and no uses are
                    ' assigned.
                    If sc IsNot Nothing Then
                        hs.ClearStatusControlsByRef(.Ref)
                        For Each oControl In sc
                            oControl.ControlUse = nUses(iMaxSubNrOrdinal)
                            hs.AddStatusControlToFeature(.Ref, oControl)
                            iMaxSubNrOrdinal += 1
                        Next
                    End If

                ElseIf sDeviceClass = "switch" Then
                    ' Switch attributes are split by key. Numeric ranges become 1-100 sliders with
                    ' a scaling transform, and named value sets become buttons or lists. A key not
                    ' listed here registers no feature, but the location updates after the Select
                    ' still run.
                    Select Case sKey
                        ' Default range 5 to 30 in steps of 1. The range of the first function
                        ' value holding this key replaces those defaults.
                        Case "207" 'target humidity
                            Dim nMin As Integer = 5
                            Dim nMax As Integer = 30
                            Dim nStep As Integer = 1
                            bFound = False
                            ' The loops stop at the first device value with this key, and its
                            ' value's Range supplies min, max and step.
                            For Each oFunction In oDevice.Description.Functions
                                For Each oValue In oFunction.Values
                                    For Each oDeviceValue In oValue.DeviceValues
                                        If sKey = oDeviceValue.Key Then
                                            nMin = oValue.Range.Min
                                            nMax = oValue.Range.Max
                                            nStep = oValue.Range.Step
                                            bFound = True
                                            Exit For
                                        End If
                                    Next
                                    If bFound Then Exit For
                                Next
                                If bFound Then Exit For
                            Next
                            ' The source and target topic are built the same way as in every other
                            ' branch, keeping the lookup in ProcessAttributes consistent.
                            sSource = sTopic & ":" & sItem
                            sTargetTopic = "Hubspace/" & sItem & "/" & sKey
                            .StatusType = StatusTypes.Slider
                            .Source = sSource
                            .Topic = sTargetTopic
                            .Accept = True
                            .PluginDevice = 1
                            ' The transform maps a device value onto 1 to 100 and is saved under
                            ' the source. With the defaults 5 and 30 the range is 25, so a payload
                            ' of 18 gives (18 - 5) × 4 = 52.
                            Dim oTransform As New Transform
                            Dim sRange As String = (nMax - nMin).ToString
                            ' LIMIT keeps the scaled value between 1 and 100, so a payload below
                            ' min shows as 1 rather than as zero or a negative number.
                            oTransform.Expression = "LIMIT(ROUND(($$PAYLOAD:-" & nMin.ToString & ")*(100/" & sRange & "),0),1,100)"
                            .Transform = oTransform
                            Database.SaveTransform(.Source, oTransform)
                            ' The outgoing template multiplies the slider value by range/100,
                            ' rounds it and limits it to min..max. With range 25, a slider value
                            ' of 100 gives 25.
                            .Template = "LIMIT(ROUND($$VALUE:/100*" & sRange & ",0)," & nMin.ToString & "," & nMax.ToString & ")"

                            ' Registration follows the transform and template, so the stored
                            ' report already carries both.
                            MqttAppModule.MQTTReceiveDictionaryAdd(sSource, oMqttReport)
                            .Ref = hsCommon.InitNewSensor(sSource, "")
                            If sItem <> sControlDescription Then hs.UpdatePropertyByRef(.Ref, EProperty.Description, sControlDescription)

                            sLocation = sTopic

                            ' Slider controls get the Dim use and are read back only for the range
                            ' 1 to 100, which matches the transform's output.
                            Dim control = EControlUse.Dim
                            oTypeInfo = New TypeInfo() With {.ApiType = EApiType.Feature}
                            oTypeInfo.Type = 0
                            oSubType = EGenericFeatureSubType.OnOff
                            oTypeInfo.SubType = oSubType
                            hs.UpdatePropertyByRef(oMqttReport.Ref, EProperty.DeviceType, oTypeInfo)

                            sr = hs.GetStatusControlCollectionByRef(.Ref)
                            ' Only controls covering 1 to 100 are replaced with the Dim use.
                            sc = sr.GetControlsForRange(1, 100)
                            iMaxSubNrOrdinal = 0
                            If sc IsNot Nothing Then
                                hs.ClearStatusControlsByRef(.Ref)
                                For Each oControl In sc
                                    oControl.ControlUse = control
                                    hs.AddStatusControlToFeature(.Ref, oControl)
                                    iMaxSubNrOrdinal += 1
                                Next
                            End If

                        ' Speed percentage: default range 50 to 100. Apart from the defaults this
                        ' branch is set up like the target humidity branch, with the same
                        ' transform and template formulas.
                        Case "202" 'speed percentage

                            Dim nMin As Integer = 50
                            Dim nMax As Integer = 100
                            Dim nStep As Integer = 1
                            bFound = False
                            For Each oFunction In oDevice.Description.Functions
                                For Each oValue In oFunction.Values
                                    For Each oDeviceValue In oValue.DeviceValues
                                        If sKey = oDeviceValue.Key Then
                                            nMin = oValue.Range.Min
                                            nMax = oValue.Range.Max
                                            nStep = oValue.Range.Step
                                            bFound = True
                                            Exit For
                                        End If
                                    Next
                                    If bFound Then Exit For
                                Next
                                If bFound Then Exit For
                            Next

                            sSource = sTopic & ":" & sItem
                            sTargetTopic = "Hubspace/" & sItem & "/" & sKey
                            .StatusType = StatusTypes.Slider
                            .Source = sSource
                            .Topic = sTargetTopic

                            .Accept = True
                            .PluginDevice = 1
                            Dim oTransform As New Transform
                            Dim sRange As String = (nMax - nMin).ToString
                            oTransform.Expression = "LIMIT(ROUND(($$PAYLOAD:-" & nMin.ToString & ")*(100/" & sRange & "),0),1,100)"
                            .Transform = oTransform
                            Database.SaveTransform(.Source, oTransform)
                            .Template = "LIMIT(ROUND($$VALUE:/100*" & sRange & ",0)," & nMin.ToString & "," & nMax.ToString & ")"

                            MqttAppModule.MQTTReceiveDictionaryAdd(sSource, oMqttReport)
                            .Ref = hsCommon.InitNewSensor(sSource, "")
                            If sItem <> sControlDescription Then hs.UpdatePropertyByRef(.Ref, EProperty.Description, sControlDescription)

                            sLocation = sTopic

                            Dim control = EControlUse.Dim
                            oTypeInfo = New TypeInfo() With {.ApiType = EApiType.Feature}
                            oTypeInfo.Type = 0
                            oSubType = EGenericFeatureSubType.OnOff
                            oTypeInfo.SubType = oSubType
                            hs.UpdatePropertyByRef(oMqttReport.Ref, EProperty.DeviceType, oTypeInfo)

                            sr = hs.GetStatusControlCollectionByRef(.Ref)
                            sc = sr.GetControlsForRange(1, 100)
                            iMaxSubNrOrdinal = 0
                            If sc IsNot Nothing Then
                                hs.ClearStatusControlsByRef(.Ref)
                                For Each oControl In sc
                                    oControl.ControlUse = control
                                    hs.AddStatusControlToFeature(.Ref, oControl)
                                    iMaxSubNrOrdinal += 1
                                Next
                            End If

                        ' Power on a switch is an Off/On button set up like the power-outlet
                        ' branch. Its Location is set after the Select instead of inside the case.
                        Case "1" 'power
                            Dim sKeys As String() = New String() {"Off", "On"}
                            Dim sImages As String()
                            nList = New List(Of VGPItem)
                            For nInd As Integer = 0 To sKeys.Length - 1
                                Dim oVgp As New VGPItem
                                oVgp.MQTTKey = nInd.ToString
                                oVgp.HSValue = nInd
                                oVgp.HSControl = sKeys(nInd)
                                oVgp.HSStatus = sKeys(nInd)
                                nList.Add(oVgp)
                            Next
                            sSource = sTopic & ":" & sItem
                            sTargetTopic = "Hubspace/" & sItem & "/" & sKey
                            .StatusType = StatusTypes.Button 'pair
                            .Source = sSource
                            .Topic = sTargetTopic
                            .VgpMax = nList.Count
                            For Each oNvp As VGPItem In nList
                                .AddVGP(oNvp)
                            Next

                            .Template = ""
                            .Accept = True
                            .PluginDevice = 1
                            MqttAppModule.MQTTReceiveDictionaryAdd(sSource, oMqttReport)
                            .Ref = hsCommon.InitNewSensor(sSource, "")
                            If sItem <> sControlDescription Then hs.UpdatePropertyByRef(.Ref, EProperty.Description, sControlDescription)

                            sLocation = sTopic

                            sImages = New String() {"off.gif", "on.gif"}
                            iMaxSubNrOrdinal = 0
                            For Each oVgp As VGPItem In nList
                                hs.AddStatusGraphicToFeature(.Ref, New StatusGraphic(sGraphicPath & sImages(iMaxSubNrOrdinal), oVgp.HSValue, oVgp.HSStatus))
                                iMaxSubNrOrdinal += 1
                            Next

                            nUses = {EControlUse.Off, EControlUse.On}
                            oTypeInfo = New TypeInfo() With {.ApiType = EApiType.Feature}
                            oTypeInfo.Type = 0
                            oSubType = EGenericFeatureSubType.OnOff
                            oTypeInfo.SubType = oSubType
                            hs.UpdatePropertyByRef(oMqttReport.Ref, EProperty.DeviceType, oTypeInfo)

                            sr = hs.GetStatusControlCollectionByRef(.Ref)
                            sc = sr.GetControlsForRange(Integer.MinValue, Integer.MaxValue)
                            iMaxSubNrOrdinal = 0
                            If sc IsNot Nothing Then
                                hs.ClearStatusControlsByRef(.Ref)
                                For Each oControl In sc
                                    oControl.ControlUse = nUses(iMaxSubNrOrdinal)
                                    hs.AddStatusControlToFeature(.Ref, oControl)
                                    iMaxSubNrOrdinal += 1
                                Next
                            End If

                        ' Slider with a default range of 0 to 60, set up like the other numeric
                        ' switch keys. Values reported in metadata take precedence.
                        Case "204"

                            Dim nMin As Integer = 0
                            Dim nMax As Integer = 60
                            Dim nStep As Integer = 1
                            bFound = False
                            For Each oFunction In oDevice.Description.Functions
                                For Each oValue In oFunction.Values
                                    For Each oDeviceValue In oValue.DeviceValues
                                        If sKey = oDeviceValue.Key Then
                                            nMin = oValue.Range.Min
                                            nMax = oValue.Range.Max
                                            nStep = oValue.Range.Step
                                            bFound = True
                                            Exit For
                                        End If
                                    Next
                                    If bFound Then Exit For
                                Next
                                If bFound Then Exit For
                            Next

                            sSource = sTopic & ":" & sItem
                            sTargetTopic = "Hubspace/" & sItem & "/" & sKey
                            .StatusType = StatusTypes.Slider
                            .Source = sSource
                            .Topic = sTargetTopic
                            .Accept = True
                            .PluginDevice = 1
                            Dim oTransform As New Transform
                            Dim sRange As String = (nMax - nMin).ToString
                            oTransform.Expression = "LIMIT(ROUND(($$PAYLOAD:-" & nMin.ToString & ")*(100/" & sRange & "),0),1,100)"
                            .Transform = oTransform
                            Database.SaveTransform(.Source, oTransform)
                            .Template = "LIMIT(ROUND($$VALUE:/100*" & sRange & ",0)," & nMin.ToString & "," & nMax.ToString & ")"

                            MqttAppModule.MQTTReceiveDictionaryAdd(sSource, oMqttReport)
                            .Ref = hsCommon.InitNewSensor(sSource, "")
                            If sItem <> sControlDescription Then hs.UpdatePropertyByRef(.Ref, EProperty.Description, sControlDescription)

                            sLocation = sTopic

                            Dim control = EControlUse.Dim
                            oTypeInfo = New TypeInfo() With {.ApiType = EApiType.Feature}
                            oTypeInfo.Type = 0
                            oSubType = EGenericFeatureSubType.OnOff
                            oTypeInfo.SubType = oSubType
                            hs.UpdatePropertyByRef(oMqttReport.Ref, EProperty.DeviceType, oTypeInfo)

                            sr = hs.GetStatusControlCollectionByRef(.Ref)
                            sc = sr.GetControlsForRange(1, 100)
                            iMaxSubNrOrdinal = 0
                            If sc IsNot Nothing Then
                                hs.ClearStatusControlsByRef(.Ref)
                                For Each oControl In sc
                                    oControl.ControlUse = control
                                    hs.AddStatusControlToFeature(.Ref, oControl)
                                    iMaxSubNrOrdinal += 1
                                Next
                            End If

                        ' Speed duration: default range 5 to 3600, so with defaults one slider
                        ' step covers about 36 device units.
                        Case "50" 'speed duration

                            Dim nMin As Integer = 5
                            Dim nMax As Integer = 3600
                            Dim nStep As Integer = 1
                            bFound = False
                            For Each oFunction In oDevice.Description.Functions
                                For Each oValue In oFunction.Values
                                    For Each oDeviceValue In oValue.DeviceValues
                                        If sKey = oDeviceValue.Key Then
                                            nMin = oValue.Range.Min
                                            nMax = oValue.Range.Max
                                            nStep = oValue.Range.Step
                                            bFound = True
                                            Exit For
                                        End If
                                    Next
                                    If bFound Then Exit For
                                Next
                                If bFound Then Exit For
                            Next

                            sSource = sTopic & ":" & sItem
                            sTargetTopic = "Hubspace/" & sItem & "/" & sKey
                            .StatusType = StatusTypes.Slider
                            .Source = sSource
                            .Topic = sTargetTopic

                            .Accept = True
                            .PluginDevice = 1
                            Dim oTransform As New Transform
                            Dim sRange As String = (nMax - nMin).ToString
                            oTransform.Expression = "LIMIT(ROUND(($$PAYLOAD:-" & nMin.ToString & ")*(100/" & sRange & "),0),1,100)"
                            .Transform = oTransform
                            Database.SaveTransform(.Source, oTransform)
                            .Template = "LIMIT(ROUND($$VALUE:/100*" & sRange & ",0)," & nMin.ToString & "," & nMax.ToString & ")"

                            MqttAppModule.MQTTReceiveDictionaryAdd(sSource, oMqttReport)
                            .Ref = hsCommon.InitNewSensor(sSource, "")
                            If sItem <> sControlDescription Then hs.UpdatePropertyByRef(.Ref, EProperty.Description, sControlDescription)

                            sLocation = sTopic

                            Dim control = EControlUse.Dim
                            oTypeInfo = New TypeInfo() With {.ApiType = EApiType.Feature}
                            oTypeInfo.Type = 0
                            oSubType = EGenericFeatureSubType.OnOff
                            oTypeInfo.SubType = oSubType
                            hs.UpdatePropertyByRef(oMqttReport.Ref, EProperty.DeviceType, oTypeInfo)

                            sr = hs.GetStatusControlCollectionByRef(.Ref)
                            sc = sr.GetControlsForRange(1, 100)
                            iMaxSubNrOrdinal = 0
                            If sc IsNot Nothing Then
                                hs.ClearStatusControlsByRef(.Ref)
                                For Each oControl In sc
                                    oControl.ControlUse = control
                                    hs.AddStatusControlToFeature(.Ref, oControl)
                                    iMaxSubNrOrdinal += 1
                                Next
                            End If

                        ' Speed: default range 0 to 50, so with defaults a payload of 25 shows as
                        ' 50 on the slider.
                        Case "201" 'speed

                            Dim nMin As Integer = 0
                            Dim nMax As Integer = 50
                            Dim nStep As Integer = 1
                            bFound = False
                            For Each oFunction In oDevice.Description.Functions
                                For Each oValue In oFunction.Values
                                    For Each oDeviceValue In oValue.DeviceValues
                                        If sKey = oDeviceValue.Key Then
                                            nMin = oValue.Range.Min
                                            nMax = oValue.Range.Max
                                            nStep = oValue.Range.Step
                                            bFound = True
                                            Exit For
                                        End If
                                    Next
                                    If bFound Then Exit For
                                Next
                                If bFound Then Exit For
                            Next

                            sSource = sTopic & ":" & sItem
                            sTargetTopic = "Hubspace/" & sItem & "/" & sKey
                            .StatusType = StatusTypes.Slider
                            .Source = sSource
                            .Topic = sTargetTopic

                            .Accept = True
                            .PluginDevice = 1
                            Dim oTransform As New Transform
                            Dim sRange As String = (nMax - nMin).ToString
                            oTransform.Expression = "LIMIT(ROUND(($$PAYLOAD:-" & nMin.ToString & ")*(100/" & sRange & "),0),1,100)"
                            .Transform = oTransform
                            Database.SaveTransform(.Source, oTransform)
                            .Template = "LIMIT(ROUND($$VALUE:/100*" & sRange & ",0)," & nMin.ToString & "," & nMax.ToString & ")"

                            MqttAppModule.MQTTReceiveDictionaryAdd(sSource, oMqttReport)
                            .Ref = hsCommon.InitNewSensor(sSource, "")
                            If sItem <> sControlDescription Then hs.UpdatePropertyByRef(.Ref, EProperty.Description, sControlDescription)

                            sLocation = sTopic

                            Dim control = EControlUse.Dim
                            oTypeInfo = New TypeInfo() With {.ApiType = EApiType.Feature}
                            oTypeInfo.Type = 0
                            oSubType = EGenericFeatureSubType.OnOff
                            oTypeInfo.SubType = oSubType
                            hs.UpdatePropertyByRef(oMqttReport.Ref, EProperty.DeviceType, oTypeInfo)

                            sr = hs.GetStatusControlCollectionByRef(.Ref)
                            sc = sr.GetControlsForRange(1, 100)
                            iMaxSubNrOrdinal = 0
                            If sc IsNot Nothing Then
                                hs.ClearStatusControlsByRef(.Ref)
                                For Each oControl In sc
                                    oControl.ControlUse = control
                                    hs.AddStatusControlToFeature(.Ref, oControl)
                                    iMaxSubNrOrdinal += 1
                                Next
                            End If

                        ' Slider with a default range of 0 to 60, set up the same way as key 204.
                        Case "203"

                            Dim nMin As Integer = 0
                            Dim nMax As Integer = 60
                            Dim nStep As Integer = 1
                            bFound = False
                            For Each oFunction In oDevice.Description.Functions
                                For Each oValue In oFunction.Values
                                    For Each oDeviceValue In oValue.DeviceValues
                                        If sKey = oDeviceValue.Key Then
                                            nMin = oValue.Range.Min
                                            nMax = oValue.Range.Max
                                            nStep = oValue.Range.Step
                                            bFound = True
                                            Exit For
                                        End If
                                    Next
                                    If bFound Then Exit For
                                Next
                                If bFound Then Exit For
                            Next

                            sSource = sTopic & ":" & sItem
                            sTargetTopic = "Hubspace/" & sItem & "/" & sKey
                            .StatusType = StatusTypes.Slider
                            .Source = sSource
                            .Topic = sTargetTopic
                            .Accept = True
                            .PluginDevice = 1
                            Dim oTransform As New Transform
                            Dim sRange As String = (nMax - nMin).ToString
                            oTransform.Expression = "LIMIT(ROUND(($$PAYLOAD:-" & nMin.ToString & ")*(100/" & sRange & "),0),1,100)"
                            .Transform = oTransform
                            Database.SaveTransform(.Source, oTransform)
                            .Template = "LIMIT(ROUND($$VALUE:/100*" & sRange & ",0)," & nMin.ToString & "," & nMax.ToString & ")"

                            MqttAppModule.MQTTReceiveDictionaryAdd(sSource, oMqttReport)
                            .Ref = hsCommon.InitNewSensor(sSource, "")
                            If sItem <> sControlDescription Then hs.UpdatePropertyByRef(.Ref, EProperty.Description, sControlDescription)

                            sLocation = sTopic

                            Dim control = EControlUse.Dim
                            oTypeInfo = New TypeInfo() With {.ApiType = EApiType.Feature}
                            oTypeInfo.Type = 0
                            oSubType = EGenericFeatureSubType.OnOff
                            oTypeInfo.SubType = oSubType
                            hs.UpdatePropertyByRef(oMqttReport.Ref, EProperty.DeviceType, oTypeInfo)

                            sr = hs.GetStatusControlCollectionByRef(.Ref)
                            sc = sr.GetControlsForRange(1, 100)
                            iMaxSubNrOrdinal = 0
                            If sc IsNot Nothing Then
                                hs.ClearStatusControlsByRef(.Ref)
                                For Each oControl In sc
                                    oControl.ControlUse = control
                                    hs.AddStatusControlToFeature(.Ref, oControl)
                                    iMaxSubNrOrdinal += 1
                                Next
                            End If

                        ' Slider with a default range of 1 to 100, so with defaults the transform
                        ' maps a payload almost one to one.
                        Case "2"

                            Dim nMin As Integer = 1
                            Dim nMax As Integer = 100
                            Dim nStep As Integer = 1
                            bFound = False
                            For Each oFunction In oDevice.Description.Functions
                                For Each oValue In oFunction.Values
                                    For Each oDeviceValue In oValue.DeviceValues
                                        If sKey = oDeviceValue.Key Then
                                            nMin = oValue.Range.Min
                                            nMax = oValue.Range.Max
                                            nStep = oValue.Range.Step
                                            bFound = True
                                            Exit For
                                        End If
                                    Next
                                    If bFound Then Exit For
                                Next
                                If bFound Then Exit For
                            Next

                            sSource = sTopic & ":" & sItem
                            sTargetTopic = "Hubspace/" & sItem & "/" & sKey
                            .StatusType = StatusTypes.Slider
                            .Source = sSource
                            .Topic = sTargetTopic
                            .Accept = True
                            .PluginDevice = 1
                            Dim oTransform As New Transform
                            Dim sRange As String = (nMax - nMin).ToString
                            oTransform.Expression = "LIMIT(ROUND(($$PAYLOAD:-" & nMin.ToString & ")*(100/" & sRange & "),0),1,100)"
                            .Transform = oTransform
                            Database.SaveTransform(.Source, oTransform)
                            .Template = "LIMIT(ROUND($$VALUE:/100*" & sRange & ",0)," & nMin.ToString & "," & nMax.ToString & ")"

                            MqttAppModule.MQTTReceiveDictionaryAdd(sSource, oMqttReport)
                            .Ref = hsCommon.InitNewSensor(sSource, "")
                            If sItem <> sControlDescription Then hs.UpdatePropertyByRef(.Ref, EProperty.Description, sControlDescription)

                            sLocation = sTopic

                            Dim control = EControlUse.Dim
                            oTypeInfo = New TypeInfo() With {.ApiType = EApiType.Feature}
                            oTypeInfo.Type = 0
                            oSubType = EGenericFeatureSubType.OnOff
                            oTypeInfo.SubType = oSubType
                            hs.UpdatePropertyByRef(oMqttReport.Ref, EProperty.DeviceType, oTypeInfo)

                            sr = hs.GetStatusControlCollectionByRef(.Ref)
                            sc = sr.GetControlsForRange(1, 100)
                            iMaxSubNrOrdinal = 0
                            If sc IsNot Nothing Then
                                hs.ClearStatusControlsByRef(.Ref)
                                For Each oControl In sc
                                    oControl.ControlUse = control
                                    hs.AddStatusControlToFeature(.Ref, oControl)
                                    iMaxSubNrOrdinal += 1
                                Next
                            End If

                        ' Nightlight: buttons built from the named values in the device metadata
                        ' instead of a fixed Off/On pair.
                        Case "200" 'nightlight

                            Dim oKeyList As New List(Of String)
                            Dim oValueList As New List(Of String)
                            Dim sImage As String
                            bFound = False
                            ' Within the first function holding the key, every value with a
                            ' matching device value adds its name and device value. The outer loop
                            ' stops after that function, so values from later functions are
                            ' ignored.
                            For Each oFunction In oDevice.Description.Functions
                                For Each oValue In oFunction.Values
                                    For Each oDeviceValue In oValue.DeviceValues
                                        If sKey = oDeviceValue.Key Then
                                            oKeyList.Add(oValue.Name)
                                            oValueList.Add(oDeviceValue.Value)
                                            bFound = True
                                        End If
                                    Next

                                Next
                                If bFound Then Exit For
                            Next
                            Dim sKeyValues As String() = oKeyList.ToArray
                            Dim sValueValues As String() = oValueList.ToArray
                            nList = New List(Of VGPItem)
                            For nInd As Integer = 0 To sKeyValues.Length - 1
                                Dim oVgp As New VGPItem
                                oVgp.MQTTKey = sValueValues(nInd)
                                ' CInt needs a numeric device value. Text such as "on" throws
                                ' before the report is registered, so nothing is created and the
                                ' error is logged.
                                oVgp.HSValue = CInt(sValueValues(nInd))
                                oVgp.HSControl = sKeyValues(nInd)
                                oVgp.HSStatus = sKeyValues(nInd)
                                nList.Add(oVgp)
                            Next
                            sSource = sTopic & ":" & sItem
                            sTargetTopic = "Hubspace/" & sItem & "/" & sKey
                            .StatusType = StatusTypes.Button 'pair
                            .Source = sSource
                            .Topic = sTargetTopic
                            .VgpMax = nList.Count
                            For Each oNvp As VGPItem In nList
                                .AddVGP(oNvp)
                            Next

                            .Template = ""
                            .Accept = True
                            .PluginDevice = 1
                            MqttAppModule.MQTTReceiveDictionaryAdd(sSource, oMqttReport)
                            .Ref = hsCommon.InitNewSensor(sSource, "")
                            If sItem <> sControlDescription Then hs.UpdatePropertyByRef(.Ref, EProperty.Description, sControlDescription)

                            sLocation = sTopic

                            ' Every value uses the same image; only its value and status text
                            ' differ.
                            sImage = "nighttime.png"
                            iMaxSubNrOrdinal = 0
                            For Each oVgp As VGPItem In nList
                                hs.AddStatusGraphicToFeature(.Ref, New StatusGraphic(sGraphicPath & sImage, oVgp.HSValue, oVgp.HSStatus))
                                iMaxSubNrOrdinal += 1
                            Next

                            ' Named-value sets get the ColorControl use for every control, not the
                            ' Off/On pair used by power buttons.
                            Dim control = EControlUse.ColorControl
                            oTypeInfo = New TypeInfo() With {.ApiType = EApiType.Feature}
                            oTypeInfo.Type = 0
                            oSubType = EGenericFeatureSubType.OnOff
                            oTypeInfo.SubType = oSubType
                            hs.UpdatePropertyByRef(oMqttReport.Ref, EProperty.DeviceType, oTypeInfo)

                            sr = hs.GetStatusControlCollectionByRef(.Ref)
                            sc = sr.GetControlsForRange(Integer.MinValue, Integer.MaxValue)
                            iMaxSubNrOrdinal = 0
                            If sc IsNot Nothing Then
                                hs.ClearStatusControlsByRef(.Ref)
                                For Each oControl In sc
                                    oControl.ControlUse = control
                                    hs.AddStatusControlToFeature(.Ref, oControl)
                                    iMaxSubNrOrdinal += 1
                                Next
                            End If

                        ' Timer: buttons from the named values in the metadata, built like the
                        ' nightlight case but with the refresh image.
                        Case "205" 'timer

                            Dim oKeyList As New List(Of String)
                            Dim oValueList As New List(Of String)
                            Dim sImage As String
                            bFound = False
                            For Each oFunction In oDevice.Description.Functions
                                For Each oValue In oFunction.Values
                                    For Each oDeviceValue In oValue.DeviceValues
                                        If sKey = oDeviceValue.Key Then
                                            oKeyList.Add(oValue.Name)
                                            oValueList.Add(oDeviceValue.Value)
                                            bFound = True
                                        End If
                                    Next

                                Next
                                If bFound Then Exit For
                            Next
                            Dim sKeyValues As String() = oKeyList.ToArray
                            Dim sValueValues As String() = oValueList.ToArray
                            nList = New List(Of VGPItem)
                            For nInd As Integer = 0 To sKeyValues.Length - 1
                                Dim oVgp As New VGPItem
                                oVgp.MQTTKey = sValueValues(nInd)
                                oVgp.HSValue = CInt(sValueValues(nInd))
                                oVgp.HSControl = sKeyValues(nInd)
                                oVgp.HSStatus = sKeyValues(nInd)
                                nList.Add(oVgp)
                            Next
                            sSource = sTopic & ":" & sItem
                            sTargetTopic = "Hubspace/" & sItem & "/" & sKey
                            .StatusType = StatusTypes.Button 'pair
                            .Source = sSource
                            .Topic = sTargetTopic
                            .VgpMax = nList.Count
                            For Each oNvp As VGPItem In nList
                                .AddVGP(oNvp)
                            Next

                            .Template = ""
                            .Accept = True
                            .PluginDevice = 1
                            MqttAppModule.MQTTReceiveDictionaryAdd(sSource, oMqttReport)
                            .Ref = hsCommon.InitNewSensor(sSource, "")
                            If sItem <> sControlDescription Then hs.UpdatePropertyByRef(.Ref, EProperty.Description, sControlDescription)

                            sLocation = sTopic

                            sImage = "refresh.png"
                            iMaxSubNrOrdinal = 0
                            For Each oVgp As VGPItem In nList
                                hs.AddStatusGraphicToFeature(.Ref, New StatusGraphic(sGraphicPath & sImage, oVgp.HSValue, oVgp.HSStatus))
                                iMaxSubNrOrdinal += 1
                            Next

                            Dim control = EControlUse.ColorControl
                            oTypeInfo = New TypeInfo() With {.ApiType = EApiType.Feature}
                            oTypeInfo.Type = 0
                            oSubType = EGenericFeatureSubType.OnOff
                            oTypeInfo.SubType = oSubType
                            hs.UpdatePropertyByRef(oMqttReport.Ref, EProperty.DeviceType, oTypeInfo)

                            sr = hs.GetStatusControlCollectionByRef(.Ref)
                            sc = sr.GetControlsForRange(Integer.MinValue, Integer.MaxValue)
                            iMaxSubNrOrdinal = 0
                            If sc IsNot Nothing Then
                                hs.ClearStatusControlsByRef(.Ref)
                                For Each oControl In sc
                                    oControl.ControlUse = control
                                    hs.AddStatusControlToFeature(.Ref, oControl)
                                    iMaxSubNrOrdinal += 1
                                Next
                            End If

                        ' Light level: slider with a default range of 0 to 100. With defaults the
                        ' transform leaves the value unchanged, except that 0 is raised to 1.
                        Case "208" 'light-level

                            Dim nMin As Integer = 0
                            Dim nMax As Integer = 100
                            Dim nStep As Integer = 1
                            bFound = False
                            For Each oFunction In oDevice.Description.Functions
                                For Each oValue In oFunction.Values
                                    For Each oDeviceValue In oValue.DeviceValues
                                        If sKey = oDeviceValue.Key Then
                                            nMin = oValue.Range.Min
                                            nMax = oValue.Range.Max
                                            nStep = oValue.Range.Step
                                            bFound = True
                                            Exit For
                                        End If
                                    Next
                                    If bFound Then Exit For
                                Next
                                If bFound Then Exit For
                            Next

                            sSource = sTopic & ":" & sItem
                            sTargetTopic = "Hubspace/" & sItem & "/" & sKey
                            .StatusType = StatusTypes.Slider
                            .Source = sSource
                            .Topic = sTargetTopic

                            .Accept = True
                            .PluginDevice = 1
                            Dim oTransform As New Transform
                            Dim sRange As String = (nMax - nMin).ToString
                            oTransform.Expression = "LIMIT(ROUND(($$PAYLOAD:-" & nMin.ToString & ")*(100/" & sRange & "),0),1,100)"
                            .Transform = oTransform
                            Database.SaveTransform(.Source, oTransform)
                            .Template = "LIMIT(ROUND($$VALUE:/100*" & sRange & ",0)," & nMin.ToString & "," & nMax.ToString & ")"

                            MqttAppModule.MQTTReceiveDictionaryAdd(sSource, oMqttReport)
                            .Ref = hsCommon.InitNewSensor(sSource, "")
                            If sItem <> sControlDescription Then hs.UpdatePropertyByRef(.Ref, EProperty.Description, sControlDescription)

                            sLocation = sTopic

                            Dim control = EControlUse.Dim
                            oTypeInfo = New TypeInfo() With {.ApiType = EApiType.Feature}
                            oTypeInfo.Type = 0
                            oSubType = EGenericFeatureSubType.OnOff
                            oTypeInfo.SubType = oSubType
                            hs.UpdatePropertyByRef(oMqttReport.Ref, EProperty.DeviceType, oTypeInfo)

                            sr = hs.GetStatusControlCollectionByRef(.Ref)
                            sc = sr.GetControlsForRange(1, 100)
                            iMaxSubNrOrdinal = 0
                            If sc IsNot Nothing Then
                                hs.ClearStatusControlsByRef(.Ref)
                                For Each oControl In sc
                                    oControl.ControlUse = control
                                    hs.AddStatusControlToFeature(.Ref, oControl)
                                    iMaxSubNrOrdinal += 1
                                Next
                            End If

                        ' Humidity: slider with a default range of 15 to 30.
                        Case "51" 'humidity

                            Dim nMin As Integer = 15
                            Dim nMax As Integer = 30
                            Dim nStep As Integer = 1
                            bFound = False
                            For Each oFunction In oDevice.Description.Functions
                                For Each oValue In oFunction.Values
                                    For Each oDeviceValue In oValue.DeviceValues
                                        If sKey = oDeviceValue.Key Then
                                            nMin = oValue.Range.Min
                                            nMax = oValue.Range.Max
                                            nStep = oValue.Range.Step
                                            bFound = True
                                            Exit For
                                        End If
                                    Next
                                    If bFound Then Exit For
                                Next
                                If bFound Then Exit For
                            Next
                            sSource = sTopic & ":" & sItem
                            sTargetTopic = "Hubspace/" & sItem & "/" & sKey
                            .StatusType = StatusTypes.Slider
                            .Source = sSource
                            .Topic = sTargetTopic
                            .Accept = True
                            .PluginDevice = 1
                            Dim oTransform As New Transform
                            Dim sRange As String = (nMax - nMin).ToString
                            oTransform.Expression = "LIMIT(ROUND(($$PAYLOAD:-" & nMin.ToString & ")*(100/" & sRange & "),0),1,100)"
                            .Transform = oTransform
                            Database.SaveTransform(.Source, oTransform)
                            .Template = "LIMIT(ROUND($$VALUE:/100*" & sRange & ",0)," & nMin.ToString & "," & nMax.ToString & ")"

                            MqttAppModule.MQTTReceiveDictionaryAdd(sSource, oMqttReport)
                            .Ref = hsCommon.InitNewSensor(sSource, "")
                            If sItem <> sControlDescription Then hs.UpdatePropertyByRef(.Ref, EProperty.Description, sControlDescription)

                            sLocation = sTopic

                            Dim control = EControlUse.Dim
                            oTypeInfo = New TypeInfo() With {.ApiType = EApiType.Feature}
                            oTypeInfo.Type = 0
                            oSubType = EGenericFeatureSubType.OnOff
                            oTypeInfo.SubType = oSubType
                            hs.UpdatePropertyByRef(oMqttReport.Ref, EProperty.DeviceType, oTypeInfo)

                            sr = hs.GetStatusControlCollectionByRef(.Ref)
                            sc = sr.GetControlsForRange(1, 100)
                            iMaxSubNrOrdinal = 0
                            If sc IsNot Nothing Then
                                hs.ClearStatusControlsByRef(.Ref)
                                For Each oControl In sc
                                    oControl.ControlUse = control
                                    hs.AddStatusControlToFeature(.Ref, oControl)
                                    iMaxSubNrOrdinal += 1
                                Next
                            End If

                        ' Buttons from the named values in the metadata, built like the nightlight
                        ' case but with a different image.
                        Case "3"

                            Dim oKeyList As New List(Of String)
                            Dim oValueList As New List(Of String)
                            Dim sImage As String
                            bFound = False
                            For Each oFunction In oDevice.Description.Functions
                                For Each oValue In oFunction.Values
                                    For Each oDeviceValue In oValue.DeviceValues
                                        If sKey = oDeviceValue.Key Then
                                            oKeyList.Add(oValue.Name)
                                            oValueList.Add(oDeviceValue.Value)
                                            bFound = True
                                        End If
                                    Next

                                Next
                                If bFound Then Exit For
                            Next
                            Dim sKeyValues As String() = oKeyList.ToArray
                            Dim sValueValues As String() = oValueList.ToArray
                            nList = New List(Of VGPItem)
                            For nInd As Integer = 0 To sKeyValues.Length - 1
                                Dim oVgp As New VGPItem
                                oVgp.MQTTKey = sValueValues(nInd)
                                oVgp.HSValue = CInt(sValueValues(nInd))
                                oVgp.HSControl = sKeyValues(nInd)
                                oVgp.HSStatus = sKeyValues(nInd)
                                nList.Add(oVgp)
                            Next
                            sSource = sTopic & ":" & sItem
                            sTargetTopic = "Hubspace/" & sItem & "/" & sKey
                            .StatusType = StatusTypes.Button 'pair
                            .Source = sSource
                            .Topic = sTargetTopic
                            .VgpMax = nList.Count
                            For Each oNvp As VGPItem In nList
                                .AddVGP(oNvp)
                            Next

                            .Template = ""
                            .Accept = True
                            .PluginDevice = 1
                            MqttAppModule.MQTTReceiveDictionaryAdd(sSource, oMqttReport)
                            .Ref = hsCommon.InitNewSensor(sSource, "")
                            If sItem <> sControlDescription Then hs.UpdatePropertyByRef(.Ref, EProperty.Description, sControlDescription)

                            sLocation = sTopic

                            sImage = "counter-clockwise-start.png"
                            iMaxSubNrOrdinal = 0
                            For Each oVgp As VGPItem In nList
                                hs.AddStatusGraphicToFeature(.Ref, New StatusGraphic(sGraphicPath & sImage, oVgp.HSValue, oVgp.HSStatus))
                                iMaxSubNrOrdinal += 1
                            Next

                            Dim control = EControlUse.ColorControl
                            oTypeInfo = New TypeInfo() With {.ApiType = EApiType.Feature}
                            oTypeInfo.Type = 0
                            oSubType = EGenericFeatureSubType.OnOff
                            oTypeInfo.SubType = oSubType
                            hs.UpdatePropertyByRef(oMqttReport.Ref, EProperty.DeviceType, oTypeInfo)

                            sr = hs.GetStatusControlCollectionByRef(.Ref)
                            sc = sr.GetControlsForRange(Integer.MinValue, Integer.MaxValue)
                            iMaxSubNrOrdinal = 0
                            If sc IsNot Nothing Then
                                hs.ClearStatusControlsByRef(.Ref)
                                For Each oControl In sc
                                    oControl.ControlUse = control
                                    hs.AddStatusControlToFeature(.Ref, oControl)
                                    iMaxSubNrOrdinal += 1
                                Next
                            End If
                    End Select

                    ' Runs for every switch key, including keys with no case. Those leave .Ref
                    ' unset from this method.
                    hs.UpdatePropertyByRef(.Ref, EProperty.Location, sDeviceName)
                    hs.UpdatePropertyByRef(.Ref, EProperty.Location2, "Hubspace")

                    ' Gives the parent base record the friendly name as its Location, the same as
                    ' in the power-outlet branch.
                    sLocation = sTopic
                    If MQTTReceiveDictionary.ContainsKey(sLocation) Then
                        Dim iRef As Integer = MQTTReceiveDictionary.Item(sLocation).Ref
                        hs.UpdatePropertyByRef(iRef, EProperty.Location, sDeviceName)

                    End If

                ElseIf sDeviceClass = "light" Then
                    ' Light attributes are split by key. Power and mode are fixed buttons,
                    ' brightness is a plain slider, and color temperature, key 11 and color are
                    ' value lists.
                    Select Case sKey
                        ' Power on a light is an Off/On button with values 0 and 1, the same as
                        ' for outlets.
                        Case "1" 'power
                            Dim sKeys As String() = New String() {"Off", "On"}
                            Dim sImages As String()
                            nList = New List(Of VGPItem)
                            For nInd As Integer = 0 To sKeys.Length - 1
                                Dim oVgp As New VGPItem
                                oVgp.MQTTKey = nInd.ToString
                                oVgp.HSValue = nInd
                                oVgp.HSControl = sKeys(nInd)
                                oVgp.HSStatus = sKeys(nInd)
                                nList.Add(oVgp)
                            Next
                            sSource = sTopic & ":" & sItem
                            ' The topic ends in "/1", the same as the key this case matches.
                            sTargetTopic = "Hubspace/" & sItem & "/1"
                            .StatusType = StatusTypes.Button 'pair
                            .Source = sSource
                            .Topic = sTargetTopic
                            .VgpMax = nList.Count
                            For Each oNvp As VGPItem In nList
                                .AddVGP(oNvp)
                            Next

                            .Template = ""
                            .Accept = True
                            .PluginDevice = 1
                            MqttAppModule.MQTTReceiveDictionaryAdd(sSource, oMqttReport)
                            .Ref = hsCommon.InitNewSensor(sSource, "")
                            If sItem <> sControlDescription Then hs.UpdatePropertyByRef(.Ref, EProperty.Description, sControlDescription)

                            sLocation = sTopic

                            sImages = New String() {"off.gif", "on.gif"}
                            iMaxSubNrOrdinal = 0
                            For Each oVgp As VGPItem In nList
                                hs.AddStatusGraphicToFeature(.Ref, New StatusGraphic(sGraphicPath & sImages(iMaxSubNrOrdinal), oVgp.HSValue, oVgp.HSStatus))
                                iMaxSubNrOrdinal += 1
                            Next
                            ' As with the other Off/On features, the first returned control gets
                            ' Off and the second gets On.
                            nUses = {EControlUse.Off, EControlUse.On}
                            oTypeInfo = New TypeInfo() With {.ApiType = EApiType.Feature}
                            oTypeInfo.Type = 0
                            oSubType = EGenericFeatureSubType.OnOff
                            oTypeInfo.SubType = oSubType
                            hs.UpdatePropertyByRef(oMqttReport.Ref, EProperty.DeviceType, oTypeInfo)

                            sr = hs.GetStatusControlCollectionByRef(.Ref)
                            sc = sr.GetControlsForRange(Integer.MinValue, Integer.MaxValue)
                            iMaxSubNrOrdinal = 0
                            If sc IsNot Nothing Then
                                hs.ClearStatusControlsByRef(.Ref)
                                For Each oControl In sc
                                    oControl.ControlUse = nUses(iMaxSubNrOrdinal)
                                    hs.AddStatusControlToFeature(.Ref, oControl)
                                    iMaxSubNrOrdinal += 1
                                Next
                            End If

                        ' Mode: two fixed buttons with values 1 and 2, whose labels are just the
                        ' numbers.
                        Case "100" 'mode
                            Dim sImage As String
                            nList = New List(Of VGPItem)
                            ' The loop runs from 1 to 2, so the MQTT keys are "1" and "2" with no
                            ' zero entry.
                            For nInd As Integer = 1 To 2
                                Dim oVgp As New VGPItem
                                oVgp.MQTTKey = nInd.ToString
                                oVgp.HSValue = nInd
                                oVgp.HSControl = nInd.ToString
                                oVgp.HSStatus = nInd.ToString
                                nList.Add(oVgp)
                            Next
                            sSource = sTopic & ":" & sItem
                            sTargetTopic = "Hubspace/" & sItem & "/" & sKey
                            .StatusType = StatusTypes.Button 'pair
                            .Source = sSource
                            .Topic = sTargetTopic
                            .VgpMax = nList.Count
                            For Each oNvp As VGPItem In nList
                                .AddVGP(oNvp)
                            Next

                            .Template = ""
                            .Accept = True
                            .PluginDevice = 1
                            MqttAppModule.MQTTReceiveDictionaryAdd(sSource, oMqttReport)
                            .Ref = hsCommon.InitNewSensor(sSource, "")
                            If sItem <> sControlDescription Then hs.UpdatePropertyByRef(.Ref, EProperty.Description, sControlDescription)

                            sLocation = sTopic

                            sImage = "magenta.png"
                            iMaxSubNrOrdinal = 0
                            For Each oVgp As VGPItem In nList
                                hs.AddStatusGraphicToFeature(.Ref, New StatusGraphic(sGraphicPath & sImage, oVgp.HSValue, oVgp.HSStatus))
                                iMaxSubNrOrdinal += 1
                            Next
                            nUses = {EControlUse.Off, EControlUse.On}
                            oTypeInfo = New TypeInfo() With {.ApiType = EApiType.Feature}
                            oTypeInfo.Type = 0
                            oSubType = EGenericFeatureSubType.OnOff
                            oTypeInfo.SubType = oSubType
                            hs.UpdatePropertyByRef(oMqttReport.Ref, EProperty.DeviceType, oTypeInfo)

                            sr = hs.GetStatusControlCollectionByRef(.Ref)
                            sc = sr.GetControlsForRange(Integer.MinValue, Integer.MaxValue)
                            iMaxSubNrOrdinal = 0
                            If sc IsNot Nothing Then
                                hs.ClearStatusControlsByRef(.Ref)
                                For Each oControl In sc
                                    oControl.ControlUse = nUses(iMaxSubNrOrdinal)
                                    hs.AddStatusControlToFeature(.Ref, oControl)
                                    iMaxSubNrOrdinal += 1
                                Next
                            End If

                        ' Brightness is a slider without a transform or template, so the device
                        ' value is shown and sent as it is.
                        Case "2" 'Power level-dimmer
                            sSource = sTopic & ":" & sItem
                            sTargetTopic = "Hubspace/" & sItem & "/2"
                            .StatusType = StatusTypes.Slider
                            .Source = sSource
                            .Topic = sTargetTopic

                            ' The empty template means no rescaling is applied in either
                            ' direction, unlike the switch sliders.
                            .Template = ""
                            .Accept = True
                            .PluginDevice = 1
                            MqttAppModule.MQTTReceiveDictionaryAdd(sSource, oMqttReport)
                            .Ref = hsCommon.InitNewSensor(sSource, "")
                            If sItem <> sControlDescription Then hs.UpdatePropertyByRef(.Ref, EProperty.Description, sControlDescription)

                            sLocation = sTopic
                            Dim control = EControlUse.Dim
                            oTypeInfo = New TypeInfo() With {.ApiType = EApiType.Feature}
                            oTypeInfo.Type = 0
                            oSubType = EGenericFeatureSubType.OnOff
                            oTypeInfo.SubType = oSubType
                            hs.UpdatePropertyByRef(oMqttReport.Ref, EProperty.DeviceType, oTypeInfo)

                            sr = hs.GetStatusControlCollectionByRef(.Ref)
                            sc = sr.GetControlsForRange(1, 100)
                            iMaxSubNrOrdinal = 0
                            If sc IsNot Nothing Then
                                hs.ClearStatusControlsByRef(.Ref)
                                For Each oControl In sc
                                    oControl.ControlUse = control
                                    hs.AddStatusControlToFeature(.Ref, oControl)
                                    iMaxSubNrOrdinal += 1
                                Next
                            End If

                        ' Registered as a color picker with no value list and an empty template,
                        ' so its value passes through unchanged.
                        Case "4" 'OnOff
                            sSource = sTopic & ":" & sItem
                            sTargetTopic = "Hubspace/" & sItem & "/" & sKey
                            .StatusType = StatusTypes.ColorPicker 'OnOff
                            .Source = sSource
                            .Topic = sTargetTopic

                            .Template = ""
                            .Accept = True
                            .PluginDevice = 1
                            MqttAppModule.MQTTReceiveDictionaryAdd(sSource, oMqttReport)
                            .Ref = hsCommon.InitNewSensor(sSource, "")
                            If sItem <> sControlDescription Then hs.UpdatePropertyByRef(.Ref, EProperty.Description, sControlDescription)

                            sLocation = sTopic

                            Dim control = EControlUse.ColorControl
                            oTypeInfo = New TypeInfo() With {.ApiType = EApiType.Feature}
                            oTypeInfo.Type = 0
                            oSubType = EGenericFeatureSubType.OnOff
                            oTypeInfo.SubType = oSubType
                            hs.UpdatePropertyByRef(oMqttReport.Ref, EProperty.DeviceType, oTypeInfo)

                            sr = hs.GetStatusControlCollectionByRef(.Ref)
                            sc = sr.GetControlsForRange(Integer.MinValue, Integer.MaxValue)
                            iMaxSubNrOrdinal = 0
                            If sc IsNot Nothing Then
                                hs.ClearStatusControlsByRef(.Ref)
                                For Each oControl In sc
                                    oControl.ControlUse = control
                                    hs.AddStatusControlToFeature(.Ref, oControl)
                                    iMaxSubNrOrdinal += 1
                                Next
                            End If

                        ' Buttons from the named values in the metadata. The images are picked by
                        ' position, so there is one image for each of the first three values.
                        Case "5"

                            Dim oKeyList As New List(Of String)
                            Dim oValueList As New List(Of String)
                            Dim sImages As String()
                            bFound = False
                            For Each oFunction In oDevice.Description.Functions
                                For Each oValue In oFunction.Values
                                    For Each oDeviceValue In oValue.DeviceValues
                                        If sKey = oDeviceValue.Key Then
                                            oKeyList.Add(oValue.Name)
                                            oValueList.Add(oDeviceValue.Value)
                                            bFound = True
                                        End If
                                    Next

                                Next
                                If bFound Then Exit For
                            Next
                            Dim sKeyValues As String() = oKeyList.ToArray
                            Dim sValueValues As String() = oValueList.ToArray
                            nList = New List(Of VGPItem)
                            For nInd As Integer = 0 To sKeyValues.Length - 1
                                Dim oVgp As New VGPItem
                                oVgp.MQTTKey = sValueValues(nInd)
                                oVgp.HSValue = CInt(sValueValues(nInd))
                                oVgp.HSControl = sKeyValues(nInd)
                                oVgp.HSStatus = sKeyValues(nInd)
                                nList.Add(oVgp)
                            Next
                            sSource = sTopic & ":" & sItem
                            sTargetTopic = "Hubspace/" & sItem & "/" & sKey
                            .StatusType = StatusTypes.Button 'pair
                            .Source = sSource
                            .Topic = sTargetTopic
                            .VgpMax = nList.Count
                            For Each oNvp As VGPItem In nList
                                .AddVGP(oNvp)
                            Next

                            .Template = ""
                            .Accept = True
                            .PluginDevice = 1
                            MqttAppModule.MQTTReceiveDictionaryAdd(sSource, oMqttReport)
                            .Ref = hsCommon.InitNewSensor(sSource, "")
                            If sItem <> sControlDescription Then hs.UpdatePropertyByRef(.Ref, EProperty.Description, sControlDescription)

                            sLocation = sTopic

                            ' The first value gets white.png, the second replay.png and the third
                            ' custom-color.png, in metadata order.
                            sImages = New String() {"white.png", "replay.png", "custom-color.png"}
                            iMaxSubNrOrdinal = 0
                            For Each oVgp As VGPItem In nList
                                hs.AddStatusGraphicToFeature(.Ref, New StatusGraphic(sGraphicPath & sImages(iMaxSubNrOrdinal), oVgp.HSValue, oVgp.HSStatus))
                                iMaxSubNrOrdinal += 1
                            Next

                            Dim control = EControlUse.ColorControl
                            oTypeInfo = New TypeInfo() With {.ApiType = EApiType.Feature}
                            oTypeInfo.Type = 0
                            oSubType = EGenericFeatureSubType.OnOff
                            oTypeInfo.SubType = oSubType
                            hs.UpdatePropertyByRef(oMqttReport.Ref, EProperty.DeviceType, oTypeInfo)

                            sr = hs.GetStatusControlCollectionByRef(.Ref)
                            sc = sr.GetControlsForRange(Integer.MinValue, Integer.MaxValue)
                            iMaxSubNrOrdinal = 0
                            If sc IsNot Nothing Then
                                hs.ClearStatusControlsByRef(.Ref)
                                For Each oControl In sc
                                    oControl.ControlUse = control
                                    hs.AddStatusControlToFeature(.Ref, oControl)
                                    iMaxSubNrOrdinal += 1
                                Next
                            End If

                        ' Color temperature becomes a list with one entry per step. With the
                        ' defaults 2200 to 6500 in steps of 100 that is 44 entries, from 2200 to
                        ' 6500.
                        Case "3" 'color temperature

                            Dim nMin As Integer = 2200
                            Dim nMax As Integer = 6500
                            Dim nStep As Integer = 100
                            bFound = False
                            For Each oFunction In oDevice.Description.Functions
                                For Each oValue In oFunction.Values
                                    For Each oDeviceValue In oValue.DeviceValues
                                        If sKey = oDeviceValue.Key Then
                                            nMin = oValue.Range.Min
                                            nMax = oValue.Range.Max
                                            nStep = oValue.Range.Step
                                            bFound = True
                                            Exit For
                                        End If
                                    Next
                                    If bFound Then Exit For
                                Next
                                If bFound Then Exit For
                            Next

                            ' A new list is built for this case, so pairs from other cases are not
                            ' carried over.
                            nList = New List(Of VGPItem)

                            ' The step comes from metadata when present. The last entry is the
                            ' largest step below or equal to max.
                            For nInd As Integer = nMin To nMax Step nStep
                                Dim oVgp As New VGPItem
                                oVgp.MQTTKey = nInd.ToString
                                oVgp.HSValue = nInd
                                ' Labels read like "2200°K": the number, then Chr(176), then K.
                                oVgp.HSControl = nInd.ToString & Chr(176) & "K"
                                oVgp.HSStatus = nInd.ToString & Chr(176) & "K"
                                nList.Add(oVgp)
                            Next

                            sSource = sTopic & ":" & sItem
                            sTargetTopic = "Hubspace/" & sItem & "/" & sKey
                            .StatusType = StatusTypes.List 'number
                            .Source = sSource
                            .Topic = sTargetTopic
                            .VgpMax = nList.Count
                            For Each oNvp As VGPItem In nList
                                .AddVGP(oNvp)
                            Next

                            .Template = ""
                            .Accept = True
                            .PluginDevice = 1
                            MqttAppModule.MQTTReceiveDictionaryAdd(sSource, oMqttReport)
                            .Ref = hsCommon.InitNewSensor(sSource, "")
                            If sItem <> sControlDescription Then hs.UpdatePropertyByRef(.Ref, EProperty.Description, sControlDescription)

                            sLocation = sTopic
                            For Each oVgp As VGPItem In nList
                                hs.AddStatusGraphicToFeature(.Ref, New StatusGraphic("/images/HomeSeer/status/white-warm.png", oVgp.HSValue, oVgp.HSStatus))
                            Next
                            Dim control = EControlUse.ColorControl
                            oTypeInfo = New TypeInfo() With {.ApiType = EApiType.Feature}
                            oTypeInfo.Type = 0
                            oSubType = EGenericFeatureSubType.OnOff
                            oTypeInfo.SubType = oSubType
                            hs.UpdatePropertyByRef(oMqttReport.Ref, EProperty.DeviceType, oTypeInfo)

                            sr = hs.GetStatusControlCollectionByRef(.Ref)
                            sc = sr.GetControlsForRange(Integer.MinValue, Integer.MaxValue)
                            iMaxSubNrOrdinal = 0
                            If sc IsNot Nothing Then
                                hs.ClearStatusControlsByRef(.Ref)
                                For Each oControl In sc
                                    oControl.ControlUse = control
                                    hs.AddStatusControlToFeature(.Ref, oControl)
                                    iMaxSubNrOrdinal += 1
                                Next
                            End If

                        ' A signed value list, by default from -10 to 10 in steps of 1, giving 21
                        ' entries.
                        Case "11"

                            Dim nMin As Integer = -10
                            Dim nMax As Integer = 10
                            Dim nStep As Integer = 1
                            bFound = False
                            For Each oFunction In oDevice.Description.Functions
                                For Each oValue In oFunction.Values
                                    For Each oDeviceValue In oValue.DeviceValues
                                        If sKey = oDeviceValue.Key Then
                                            nMin = oValue.Range.Min
                                            nMax = oValue.Range.Max
                                            nStep = oValue.Range.Step
                                            bFound = True
                                            Exit For
                                        End If
                                    Next
                                    If bFound Then Exit For
                                Next
                                If bFound Then Exit For
                            Next
                            nList = New List(Of VGPItem)
                            ' Negative values keep their sign in both the key and the label, so a
                            ' payload of "-3" matches the entry labeled "-3".
                            For nInd As Integer = nMin To nMax Step nStep
                                Dim oVgp As New VGPItem
                                oVgp.MQTTKey = nInd.ToString
                                oVgp.HSValue = nInd
                                oVgp.HSControl = nInd.ToString
                                oVgp.HSStatus = nInd.ToString
                                nList.Add(oVgp)
                            Next
                            sSource = sTopic & ":" & sItem
                            sTargetTopic = "Hubspace/" & sItem & "/" & sKey
                            .StatusType = StatusTypes.List 'number
                            .Source = sSource
                            .Topic = sTargetTopic
                            .VgpMax = nList.Count
                            For Each oNvp As VGPItem In nList
                                .AddVGP(oNvp)
                            Next

                            .Template = ""
                            .Accept = True
                            .PluginDevice = 1
                            MqttAppModule.MQTTReceiveDictionaryAdd(sSource, oMqttReport)
                            .Ref = hsCommon.InitNewSensor(sSource, "")
                            If sItem <> sControlDescription Then hs.UpdatePropertyByRef(.Ref, EProperty.Description, sControlDescription)

                            sLocation = sTopic

                            For Each oVgp As VGPItem In nList
                                hs.AddStatusGraphicToFeature(.Ref, New StatusGraphic("/images/HomeSeer/status/clockwise-start.png", oVgp.HSValue, oVgp.HSStatus))
                            Next
                            Dim control = EControlUse.ColorControl
                            oTypeInfo = New TypeInfo() With {.ApiType = EApiType.Feature}
                            oTypeInfo.Type = 0
                            oSubType = EGenericFeatureSubType.OnOff
                            oTypeInfo.SubType = oSubType
                            hs.UpdatePropertyByRef(oMqttReport.Ref, EProperty.DeviceType, oTypeInfo)

                            sr = hs.GetStatusControlCollectionByRef(.Ref)
                            sc = sr.GetControlsForRange(Integer.MinValue, Integer.MaxValue)
                            iMaxSubNrOrdinal = 0
                            If sc IsNot Nothing Then
                                hs.ClearStatusControlsByRef(.Ref)
                                For Each oControl In sc
                                    oControl.ControlUse = control
                                    hs.AddStatusControlToFeature(.Ref, oControl)
                                    iMaxSubNrOrdinal += 1
                                Next
                            End If

                        ' Color: the list uses positions 0, 1, 2 as HomeSeer values, and the
                        ' template maps a chosen position back to the device value stored at that
                        ' position.
                        Case "300" 'color

                            Dim oKeyList As New List(Of String)
                            Dim oValueList As New List(Of String)
                            bFound = False
                            For Each oFunction In oDevice.Description.Functions
                                For Each oValue In oFunction.Values
                                    For Each oDeviceValue In oValue.DeviceValues
                                        If sKey = oDeviceValue.Key Then
                                            oKeyList.Add(oValue.Name)
                                            oValueList.Add(oDeviceValue.Value)
                                            bFound = True
                                        End If
                                    Next

                                Next
                                If bFound Then Exit For
                            Next
                            Dim sKeyValues As String() = oKeyList.ToArray
                            Dim sValueValues As String() = oValueList.ToArray
                            nList = New List(Of VGPItem)
                            For nInd As Integer = 0 To sKeyValues.Length - 1
                                Dim oVgp As New VGPItem
                                oVgp.MQTTKey = sValueValues(nInd)
                                ' Unlike the other named lists, the value here is the position
                                ' rather than CInt of the device value, so non-numeric device
                                ' values are accepted.
                                oVgp.HSValue = nInd
                                oVgp.HSControl = sKeyValues(nInd)
                                oVgp.HSStatus = sKeyValues(nInd)
                                nList.Add(oVgp)
                            Next
                            sSource = sTopic & ":" & sItem
                            sTargetTopic = "Hubspace/" & sItem & "/" & sKey
                            .StatusType = StatusTypes.List 'number
                            .Source = sSource
                            .Topic = sTargetTopic
                            .VgpMax = nList.Count
                            For Each oNvp As VGPItem In nList
                                .AddVGP(oNvp)
                            Next

                            ' Builds a Case template. For device values "a" and "b" the text is
                            ' <<Case($$VALUE:,"0;1","a;b")>>, pairing each position with the
                            ' device value at the same position.
                            Dim sTemplate As New StringBuilder
                            sTemplate.Append("<<Case($$VALUE:,""")
                            Dim bFirst As Boolean = True
                            For iMaxSubNrOrdinal = 0 To sValueValues.Length - 1
                                If Not bFirst Then sTemplate.Append(";") Else bFirst = False
                                sTemplate.Append(iMaxSubNrOrdinal.ToString)

                            Next
                            bFirst = True
                            sTemplate.Append(""",""")
                            For iMaxSubNrOrdinal = 0 To sValueValues.Length - 1
                                If Not bFirst Then sTemplate.Append(";") Else bFirst = False
                                sTemplate.Append(sValueValues(iMaxSubNrOrdinal))

                            Next
                            sTemplate.Append(""")>>")

                            ' The template is set before registration, so the stored report
                            ' already holds the position to device value mapping.
                            .Template = sTemplate.ToString
                            .Accept = True
                            .PluginDevice = 1
                            MqttAppModule.MQTTReceiveDictionaryAdd(sSource, oMqttReport)
                            .Ref = hsCommon.InitNewSensor(sSource, "")
                            If sItem <> sControlDescription Then hs.UpdatePropertyByRef(.Ref, EProperty.Description, sControlDescription)

                            sLocation = sTopic
                            For Each oVgp As VGPItem In nList
                                hs.AddStatusGraphicToFeature(.Ref, New StatusGraphic("/images/HomeSeer/status/blue.png", oVgp.HSValue, oVgp.HSStatus))
                            Next
                            Dim control = EControlUse.ColorControl
                            oTypeInfo = New TypeInfo() With {.ApiType = EApiType.Feature}
                            oTypeInfo.Type = 0
                            oSubType = EGenericFeatureSubType.OnOff
                            oTypeInfo.SubType = oSubType
                            hs.UpdatePropertyByRef(oMqttReport.Ref, EProperty.DeviceType, oTypeInfo)

                            sr = hs.GetStatusControlCollectionByRef(.Ref)
                            sc = sr.GetControlsForRange(Integer.MinValue, Integer.MaxValue)
                            iMaxSubNrOrdinal = 0
                            If sc IsNot Nothing Then
                                hs.ClearStatusControlsByRef(.Ref)
                                For Each oControl In sc
                                    oControl.ControlUse = control
                                    hs.AddStatusControlToFeature(.Ref, oControl)
                                    iMaxSubNrOrdinal += 1
                                Next
                            End If

                        ' A value list from the named values in the metadata, with CInt of each
                        ' device value as the HomeSeer value, like the button cases.
                        Case "6"

                            Dim oKeyList As New List(Of String)
                            Dim oValueList As New List(Of String)
                            bFound = False
                            For Each oFunction In oDevice.Description.Functions
                                For Each oValue In oFunction.Values
                                    For Each oDeviceValue In oValue.DeviceValues
                                        If sKey = oDeviceValue.Key Then
                                            oKeyList.Add(oValue.Name)
                                            oValueList.Add(oDeviceValue.Value)
                                            bFound = True
                                        End If
                                    Next

                                Next
                                If bFound Then Exit For
                            Next
                            Dim sKeyValues As String() = oKeyList.ToArray
                            Dim sValueValues As String() = oValueList.ToArray
                            nList = New List(Of VGPItem)
                            For nInd As Integer = 0 To sKeyValues.Length - 1
                                Dim oVgp As New VGPItem
                                oVgp.MQTTKey = sValueValues(nInd)
                                oVgp.HSValue = CInt(sValueValues(nInd))
                                oVgp.HSControl = sKeyValues(nInd)
                                oVgp.HSStatus = sKeyValues(nInd)
                                nList.Add(oVgp)
                            Next
                            sSource = sTopic & ":" & sItem
                            sTargetTopic = "Hubspace/" & sItem & "/" & sKey
                            .StatusType = StatusTypes.List 'number
                            .Source = sSource
                            .Topic = sTargetTopic
                            .VgpMax = nList.Count
                            For Each oNvp As VGPItem In nList
                                .AddVGP(oNvp)
                            Next

                            .Template = ""
                            .Accept = True
                            .PluginDevice = 1
                            MqttAppModule.MQTTReceiveDictionaryAdd(sSource, oMqttReport)
                            .Ref = hsCommon.InitNewSensor(sSource, "")
                            If sItem <> sControlDescription Then hs.UpdatePropertyByRef(.Ref, EProperty.Description, sControlDescription)

                            sLocation = sTopic
                            For Each oVgp As VGPItem In nList
                                hs.AddStatusGraphicToFeature(.Ref, New StatusGraphic("/images/HomeSeer/status/entrydelayinprogress.png", oVgp.HSValue, oVgp.HSStatus))
                            Next
                            Dim control = EControlUse.ColorControl
                            oTypeInfo = New TypeInfo() With {.ApiType = EApiType.Feature}
                            oTypeInfo.Type = 0
                            oSubType = EGenericFeatureSubType.OnOff
                            oTypeInfo.SubType = oSubType
                            hs.UpdatePropertyByRef(oMqttReport.Ref, EProperty.DeviceType, oTypeInfo)

                            sr = hs.GetStatusControlCollectionByRef(.Ref)
                            sc = sr.GetControlsForRange(Integer.MinValue, Integer.MaxValue)
                            iMaxSubNrOrdinal = 0
                            If sc IsNot Nothing Then
                                hs.ClearStatusControlsByRef(.Ref)
                                For Each oControl In sc
                                    oControl.ControlUse = control
                                    hs.AddStatusControlToFeature(.Ref, oControl)
                                    iMaxSubNrOrdinal += 1
                                Next
                            End If

                    End Select

                    ' Runs for every light key, including keys with no case, and gives the feature
                    ' and its parent record their location.
                    hs.UpdatePropertyByRef(.Ref, EProperty.Location, sDeviceName)
                    hs.UpdatePropertyByRef(.Ref, EProperty.Location2, "Hubspace")

                    sLocation = sTopic
                    If MQTTReceiveDictionary.ContainsKey(sLocation) Then
                        Dim iRef As Integer = MQTTReceiveDictionary.Item(sLocation).Ref
                        hs.UpdatePropertyByRef(iRef, EProperty.Location, sDeviceName)

                    End If
                End If

            End With
        Catch ex As Exception
            ' Any failure, such as a missing dictionary entry or a non-numeric value, ends up
            ' here. Steps completed before the failure, including registration and ref creation,
            ' are kept.
            hsCommon.hsWritelogEx("branelorMQTT Debug", "HubspaceCreateHSDevice " & sTopic & " " & sItem, ex)
        End Try


    End Sub

    ''' <summary>
    ''' Starts polling only when not disconnected, both credentials are set and the poll rate is
    ''' positive. Otherwise no thread runs and no state is requested.
    ''' </summary>
    Public Sub StartHubspaceThread()
        ' The empty-credential check avoids launching a helper that could not log in, because the
        ' first poll would call SendCommand.
        If gHubspaceDisconnect = 0 AndAlso gHubspacePassword <> "" AndAlso gHubspaceUsername <> "" Then
            If gHubspacePollrate > 0 Then
                ' The loop runs on a thread-pool thread, so it does not keep the process alive,
                ' and StopHubspaceThread waits on the global flag rather than joining the thread.
                Threading.ThreadPool.QueueUserWorkItem(Sub(o) HubspaceThread())

            End If
        End If
    End Sub
    ''' <summary>
    ''' Requests state on the first pass and then on every 100th pass. Each pass sleeps
    ''' gHubspacePollrate/100 milliseconds, so a poll rate of 30000 sleeps 300 ms per pass and
    ''' requests state about every 30 seconds.
    ''' </summary>
    Private Sub HubspaceThread()
        'polls Hubspace for the state of its devices at the configured rate until shutdown or disconnect

        gHubspaceThreadActive = True
        Try

            Dim i As Integer = 0
            ' Both bShutdown and the global disconnect flag are checked each pass, so a stop is
            ' noticed within one short sleep instead of a full poll period.
            Do While Not bShutdown AndAlso gHubspaceDisconnect = 0
                ' The first request goes out immediately. Since the process id starts at zero when
                ' no helper is known, that request can also launch the helper.
                If i = 0 Then
                    GetState()
                End If
                ' Dividing the poll rate by 100 keeps each sleep short. CInt rounds the quotient,
                ' so poll rates below 50 sleep 0 ms.
                Thread.Sleep(CInt(gHubspacePollrate / 100))
                i = (i + 1) Mod 100

            Loop
            ' Clears the global reference to this object once the loop ends normally. An exception
            ' skips this line and goes straight to the log.
            oHubspace = Nothing
        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "Hubspace thread exit on error", ex)
        End Try
        ' Cleared after both normal and error exits, which is what StopHubspaceThread waits for.
        gHubspaceThreadActive = False
    End Sub
End Class
