' Holds the module's shared enums and structures along with routines that route one reading to an
' external database, track OwnTracks map markers and read publish-list files. It also builds
' HomeSeer features from Home Assistant discovery definitions, classifies Shelly and OMG topics,
' and watches the size of the association table. WriteInflux sends a line-protocol POST to
' InfluxDB, or hands the request to Database for MySQL or SQL Server. SetupHomeAssistantDevice
' reads a definition from TasmotaDictionary, registers the resulting report in
' MQTTReceiveDictionary and the ref dictionary, then shapes the feature's graphics and controls.
' It can call itself once to add a colour companion device. Marker changes are signalled through
' the gOwnTracks flags rather than returned.
Option Explicit On
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports System
Imports System.IO
Imports System.Collections.Generic
Imports System.Text
Imports System.Net
Imports System.Threading
Imports System.Linq
Imports System.Web
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.IO.Ports
Imports Newtonsoft.Json.Linq


Partial Module MqttAppModule

#Region "Fields"

#End Region

    Public Enum AccumTypes
        NoReset = 0
        ResetTotal = 1
        ResetDelta = 2
    End Enum

    Public Enum BrokerStates
        Running = 1
        NotUsed = 2
        Restart = 3
    End Enum

    Public Enum ChartState
        Initiated = 0
        ThreadStarted = 1
        ChartMade = 2
        ThreadCompleted = 3
    End Enum

    Public Structure BlindsKeys
        Public mac As String
        Public deviceType As String
    End Structure

    Public Structure ChartInfo
        Public Name As String
        Public Axis As Integer
        Public YMin As String
        Public YMax As String
        Public XMin As String
        Public XMax As String
        Public Title As String
        Public LockChartAxis As Boolean
        Public SeriesType As System.Web.UI.DataVisualization.Charting.SeriesChartType
    End Structure

    Public Structure ChartModulo
        Public Modulo As Integer
        Public Title As String
        Public Min1 As String
        Public Min2 As String
        Public Max1 As String
        Public Max2 As String
        Public LockAxis As Integer
        Public QueryString As Dictionary(Of String, String)
        Public ThreadLock As AutoResetEvent
        Public ReturnType As ReturnTypes
    End Structure

    Public Structure DataInfo
        Public Count As Integer
        Public FirstDate As Date
        Public LastDate As Date
        Public MinValue As Double
        Public MaxValue As Double
        Public VSP As Dictionary(Of String, VGPItem)
        Public Topic As String
    End Structure

    Public Structure DirInfo
        Public size As Long
        Public createDate As Date
        Public fileName As String
    End Structure

    Public Class ReceivedScriptsClass
        Public Property Name As String
        Public Property Func As String
        Public Property Topic As String
    End Class

    ''' <summary>
    ''' RequestItem(0) is the device ref as an integer string, RequestItem(1) is the device name
    ''' optionally followed by a comma and a tag, and RequestItem(2) is the value written with the
    ''' local decimal separator. The result is "" on success; otherwise it is an error message or an
    ''' unexpected response body. For example, table "hs", device "Living Room", fields
    ''' "room=Lounge", value "21,5" and gDecimal "," produce the body "hs,device=Living\
    ''' Room,room=Lounge value=21.5".
    ''' </summary>
    Public Function WriteInflux(RequestItem() As String) As String
        Dim sResult As String = ""
        If (gExternalDatabase = ExternalDatabaseOption.InfluxDB OrElse gExternalDatabase = ExternalDatabaseOption.InfluxDB2) AndAlso gInfluxURI IsNot Nothing Then
            Dim oRequest As HttpWebRequest
            Dim oResponse As HttpWebResponse = Nothing
            Dim aBytes() As Byte
            Dim oStream As Stream = Nothing
            Dim sBody As String
            ' Only the first two comma-separated parts are used: the name, and an optional tag
            ' that is expanded into the report.
            Dim aDevice() As String = RequestItem(1).Split(","c)
            Dim sError As String
            Dim sbLine As New StringBuilder
            sbLine.Append(gInfluxTable)
            sbLine.Append(",")
            sbLine.Append("device=")
            ' Only spaces in the device name are escaped with a backslash here; the name is
            ' written as the device tag value.
            sbLine.Append(Replace(aDevice(0), " ", "\ "))
            If gInfluxFields <> "" Then
                sbLine.Append(",")
                Dim oReport As New MqttReport
                oReport.Init()
                oReport.Ref = Convert.ToInt32(RequestItem(0))
                ' The tag is placed on the report before the field template is expanded against
                ' that same report.
                If aDevice.Length > 1 Then oReport.Tag = ExpandedPayload(aDevice(1), oReport, "", 0, "")
                Dim sFields As String = ExpandedPayload(gInfluxFields, oReport, "", 0, "")
                Dim aFields() As String = sFields.Split(","c)
                For iField As Integer = 0 To aFields.Length - 1
                    ' InStr is 1-based and finds the first "=", so Substring(0, iPos - 1) is the
                    ' key and Substring(iPos) is everything after it. For "room=Lounge", iPos is
                    ' 5, giving "room" and "Lounge"; for "a=b=c" the value is "b=c".
                    Dim iPos As Integer = InStr(aFields(iField), "=")
                    Dim aPair(1) As String
                    If iPos > 0 Then
                        aPair(0) = aFields(iField).Substring(0, iPos - 1).Trim
                        aPair(1) = aFields(iField).Substring(iPos).Trim
                    Else
                        ' An entry with no "=" is used whole as the value under a generated key,
                        ' so the third entry becomes UNKNOWN followed by "2".
                        aPair(0) = UNKNOWN & iField.ToString
                        aPair(1) = aFields(iField).Trim
                    End If
                    ' A blank value is replaced so that no tag is written with an empty value.
                    If aPair(1) = "" Then aPair(1) = UNKNOWN
                    ' Spaces, equals signs and commas in the value are backslash-escaped; each
                    ' replacement targets a different character, so the order of the three cannot
                    ' double-escape anything. Keys are not escaped.
                    aPair(1) = Replace(Replace(Replace(aPair(1), " ", "\ "), "=", "\="), ",", "\,")
                    aFields(iField) = Join(aPair, "=")
                Next
                sbLine.Append(Join(aFields, ","))
            End If
            sbLine.Append(" ")
            sbLine.Append("value=")
            ' The locale decimal separator is turned into a point, so "21,5" becomes "21.5" when
            ' gDecimal is ",".
            sbLine.Append(RequestItem(2).Replace(gDecimal, "."))
            sBody = sbLine.ToString
            aBytes = Encoding.UTF8.GetBytes(sBody)
            sbLine = Nothing
            oRequest = CType(WebRequest.Create(gInfluxURI), HttpWebRequest)
            oRequest.Method = "POST"
            ' The timeout is in milliseconds and applies to both the request stream and the
            ' response.
            oRequest.Timeout = 5000
            If gInfluxToken <> "" Then
                Dim oHeaders As New WebHeaderCollection
                ' The whole header collection is replaced here, before UserAgent, ContentType and
                ' Accept are set, so those later properties survive.
                oHeaders.Add(Database.InfluxHeader(gInfluxToken))
                oRequest.Headers = oHeaders
            End If
            oRequest.UserAgent = IFACE_NAME
            ' The body is sent at once instead of waiting for a 100 Continue reply.
            oRequest.ServicePoint.Expect100Continue = False
            oRequest.ContentType = "text/plain;charset=UTF-8"
            oRequest.Accept = "application/json"
            sError = ""
            ' ContentLength must be set before GetRequestStream is called.
            oRequest.ContentLength = aBytes.Length
            Try
                oStream = oRequest.GetRequestStream()
                If oStream IsNot Nothing Then oStream.Write(aBytes, 0, aBytes.Length)
            Catch ex As Exception
                hsCommon.hsWritelogEx(PLUGIN_DEBUG, "InfluxDB Write Request Error ", ex)
                sError = ex.Message
            Finally
                If oStream IsNot Nothing Then
                    oStream.Close()
                Else
                    If sError = "" Then
                        sError = "InfluxDB Write Stream is Null"
                        hsCommon.hsWritelog(PLUGIN_DEBUG, sError)
                    End If
                End If
                sResult = sError
            End Try
            ' The response is read only when the body went out without error.
            If sError = "" Then
                Try
                    oResponse = CType(oRequest.GetResponse(), HttpWebResponse)
                    If oResponse Is Nothing Then
                        hsCommon.hsWritelog(PLUGIN_DEBUG, "InfluxDB Write No Response")
                    Else
                        ' Only 204 No Content counts as success. Any other status that does not
                        ' throw has its body returned as the result, so the caller still sees a
                        ' non-empty string.
                        If Not (oResponse.StatusCode = HttpStatusCode.NoContent) Then
                            Using oReader As New StreamReader(oResponse.GetResponseStream())
                                sResult = oReader.ReadToEnd()
                            End Using
                            hsCommon.hsWritelog(PLUGIN_DEBUG, "InfluxDB Write Response Unexpected Status " & oResponse.StatusCode.ToString & " " & sResult)
                        End If
                    End If
                Catch ex As Exception
                    sError = ex.Message
                    ' An error status throws with the response held by the exception; it is taken
                    ' here so that the Finally closes it and frees the connection.
                    If TypeOf ex Is WebException Then oResponse = CType(CType(ex, WebException).Response, HttpWebResponse)
                    ' Response errors are logged at most twice because gInfluxErrorCount is never
                    ' lowered here; later failures still appear in the Finally log.
                    If gInfluxErrorCount < 2 Then
                        hsCommon.hsWritelogEx(PLUGIN_DEBUG, "InfluxDB Write Response Error for " & gInfluxBucket & " " & gInfluxOrg, ex)
                        gInfluxErrorCount += 1
                    End If
                Finally
                    If oResponse Is Nothing Then
                        hsCommon.hsWritelog(PLUGIN_DEBUG, "InfluxDB Write Finally no Response " & sError)
                    Else
                        oResponse.Close()
                        oResponse.Dispose()
                    End If
                    ' An exception message overrides any response body previously placed in
                    ' sResult.
                    If sError <> "" Then
                        hsCommon.hsWritelog(PLUGIN_DEBUG, "InfluxDB Write Finally " & sError & ", Queue Depth =" & InfluxQueue.Count.ToString)
                        sResult = sError
                    End If
                End Try
            End If
        ElseIf gExternalDatabase = ExternalDatabaseOption.MySQL Then
            sResult = Database.WriteMySQL(RequestItem)
        ElseIf gExternalDatabase = ExternalDatabaseOption.SQLServer Then
            sResult = Database.WriteSQLServer(RequestItem)
        End If
        Return sResult
    End Function

    ''' <summary>
    ''' If the coordinates are unchanged, only LastUpdate is refreshed and the update flags stay as
    ''' they are. If they differ, the entry is removed and re-added with the new position. The
    ''' comparison is on strings, so "51.5" and "51.50" count as a move.
    ''' </summary>
    Public Sub UpdateMarker(sName As String, latitude As String, longitude As String)
        Dim oMarker As markers
        If markerList.ContainsKey(sName) Then
            Dim oExisting As markers = markerList(sName)
            If oExisting.Lat <> latitude OrElse oExisting.Lon <> longitude Then
                markerList.Remove(sName)
            Else
                oExisting.LastUpdate = Now
                markerList(sName) = oExisting
                Return
            End If
        End If
        oMarker = New markers
        oMarker.Lat = latitude
        oMarker.Lon = longitude
        oMarker.LastUpdate = Now
        markerList.Add(sName, oMarker)
        ' Set only when a marker is added or moved, never on a plain refresh.
        gOwnTracksMarkerUpdate = True
        gOwnTracksPostbackDate = Now
    End Sub

    ''' <summary>
    ''' The update flags are raised even when no marker had that name.
    ''' </summary>
    Public Sub RemoveMarker(sName As String)
        If markerList.ContainsKey(sName) Then markerList.Remove(sName)
        gOwnTracksMarkerUpdate = True
        gOwnTracksPostbackDate = Now
    End Sub

    ''' <summary>
    ''' Reading stops at the first empty line or at end of file, so a file whose first line is blank
    ''' yields nothing. Lines containing ":=" are definitions and the rest are kept as publish
    ''' lines. The result is Nothing when the file is missing, when no line is kept, or on any
    ''' error.
    ''' </summary>
    Public Function GetPublistContents(sFile As String) As String()
        Dim aResult() As String
        Dim sLine As String
        Dim iCount As Integer
        Dim aLines() As String
        Dim iPos As Integer
        Dim dReplace As Dictionary(Of String, String)
        If File.Exists(sFile) Then
            iCount = 0
            aLines = Nothing
            dReplace = New Dictionary(Of String, String)
            Try
                Using oReader As New StreamReader(sFile, Encoding.UTF8)
                    sLine = oReader.ReadLine()
                    While Not String.IsNullOrEmpty(sLine)
                        ' The sLine <> "" test always passes inside the loop. The effect is to
                        ' drop lines that both start with "$$" and end with ":".
                        If sLine <> "" AndAlso (Not sLine.EndsWith(":") OrElse Not sLine.StartsWith("$$")) Then
                            iPos = InStr(sLine, ":=")
                            If iPos = 0 Then
                                ReDim Preserve aLines(iCount)
                                aLines(iCount) = sLine
                                iCount += 1
                            Else
                                ' The key keeps the colon and the value starts after "=". For
                                ' "$$ROOM:=Lounge", the key is "$$ROOM:" and the value is
                                ' "Lounge". A repeated key throws and is caught below, so the
                                ' whole file returns Nothing.
                                dReplace.Add(sLine.Substring(0, iPos), sLine.Substring(iPos + 1))
                            End If
                        End If
                        sLine = oReader.ReadLine()
                    End While
                End Using
                ' Each definition is applied to every kept line in dictionary order, so a later
                ' definition also sees text produced by an earlier one. iCount is reused here as
                ' the loop index.
                If iCount > 0 Then
                    For Each kvp As KeyValuePair(Of String, String) In dReplace
                        For iCount = 0 To aLines.Length - 1
                            aLines(iCount) = Replace(aLines(iCount), kvp.Key, kvp.Value)
                        Next
                    Next
                Else
                    ' aLines is still Nothing on this path, so the caller receives Nothing.
                    hsCommon.hsWritelog(PLUGIN_DEBUG, "Publish " & sFile & " is empty or contains blank lines")
                End If
                aResult = aLines
            Catch ex As Exception
                hsCommon.hsWritelogEx(PLUGIN_DEBUG, "GetPublistContents " & sFile, ex)
                aResult = Nothing
            End Try
        Else
            aResult = Nothing
        End If
        Return aResult
    End Function

    ''' <summary>
    ''' Returns False when the file gives no contents, because bResult starts False, and also when
    ''' PublishPublist reports an error string.
    ''' </summary>
    Public Function PublistPub(sFile As String) As Boolean
        Dim bResult As Boolean
        Dim aContents() As String = GetPublistContents(sFile)
        If aContents IsNot Nothing Then
            Dim sError As String = PublishPublist(aContents)
            If sError = "" Then
                bResult = True
            Else
                hsCommon.hsWritelog(PLUGIN_NAME, "PublistPub " & sError)
                bResult = False
            End If
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Returns the first member of the parent set, or 0 when the set is empty. HashSet order is not
    ''' defined, so with several parents any one of them may be returned.
    ''' </summary>
    Public Function FindParentRef(iChildRef As Integer) As Integer
        Dim iResult As Integer
        Dim hParents As HashSet(Of Integer) = CType(hs.GetPropertyByRef(iChildRef, CType(34, EProperty)), HashSet(Of Integer))
        For Each iParent As Integer In hParents
            iResult = iParent
            Exit For
        Next
        Return iResult
    End Function

    ''' <summary>
    ''' The caller must pass a report whose source key has a definition in TasmotaDictionary. The
    ''' routine does nothing when new devices are disabled, Tasmota creation is off, no OMG topics
    ''' are configured, or the key starts with a non-empty OMG topic.
    ''' </summary>
    Public Sub SetupHomeAssistantDevice(oMQTT As MqttReport, sSourceKey As String, iFrom As Integer, PayloadList As Dictionary(Of String, String))
        If gDisableNewDevices OrElse Not gEnableTasmotaDeviceCreation OrElse gArrOMGTopic Is Nothing Then Exit Sub
        Dim oDef As HomeAssistantDefinition
        Dim iParentRef As Integer
        If gArrOMGTopic IsNot Nothing Then
            For Each sOMGTopic As String In gArrOMGTopic
                If sOMGTopic <> "" AndAlso sSourceKey.StartsWith(sOMGTopic) Then Exit Sub
            Next
        End If
        oDef = TasmotaDictionary(sSourceKey)
        With oMQTT
            .Topic = oDef.PubTopic
            .Template = oDef.PayloadTemplate
            ' A known parent whose ref is -1 gets a new HomeSeer parent, and the ref is stored
            ' back on it. An unknown parent that differs from the source key gets a new parent
            ' unless the source is already accepted. A definition that is its own parent gets -1,
            ' meaning no parent.
            If MQTTReceiveDictionary.ContainsKey(oDef.Parent) Then
                iParentRef = MQTTReceiveDictionary(oDef.Parent).Ref
                If iParentRef = -1 Then
                    hsCommon.hsWritelog(PLUGIN_DEBUG, "SetupHomeAssistantDevice From " & iFrom.ToString & ", SourceKey=" & sSourceKey & ",SourceRecognized=" & CStr(MQTTReceiveDictionary.ContainsKey(sSourceKey)) & ", RecordedParent=" & oDef.Parent & ", RecordedSubTopic=" & oDef.SubTopic & ", ParentRef=-1, new parent created")
                    iParentRef = hsCommon.NewParent(oDef.Parent)
                    MQTTReceiveDictionary(oDef.Parent).Ref = iParentRef
                End If
            Else
                If oDef.Parent <> sSourceKey Then
                    hsCommon.hsWritelog(PLUGIN_DEBUG, "SetupHomeAssistantDevice From " & iFrom.ToString & ", SourceKey=" & sSourceKey & ",SourceRecognized=" & CStr(MQTTReceiveDictionary.ContainsKey(sSourceKey)) & ", RecordedParent=" & oDef.Parent & ", RecordedSubTopic=" & oDef.SubTopic)
                    If MQTTReceiveDictionary.ContainsKey(sSourceKey) AndAlso MQTTReceiveDictionary(sSourceKey).Accept Then Exit Sub
                    iParentRef = hsCommon.NewParent(oDef.Parent)
                    hsCommon.hsWritelog(PLUGIN_DEBUG, "SetupHomeAssistantDevice ParentDeviceCreated Ref= " & iParentRef.ToString)
                Else
                    iParentRef = -1
                End If
            End If
            .QOS = gDefaultQOS
            .Retain = gDefaultRetain
            If .Template = "" Then .Template = gDefaultPayloadTemplate
            Dim aLabels() As String
            Dim iIndex, iRef As Integer
            Dim sOffset As String
            Dim oTransform As Transform
            ' A numeric Scale turns the payload into a percentage. With Scale "255" and no Offset,
            ' the expression is ROUND(($$PAYLOAD:-(0))*100/255,0), so a payload of 128 becomes 50.
            If IsNumeric(oDef.Scale) Then
                If IsNumeric(oDef.Offset) Then
                    sOffset = oDef.Offset
                Else
                    sOffset = "0"
                End If
                oTransform = New Transform
                oTransform.Expression = "ROUND(($$PAYLOAD:-(" & sOffset & "))*100/" & oDef.Scale & ",0)"
                oTransform.FilterSensitivity = 1
                oTransform.RateDevice = -1
                oTransform.AccumDevice = -1
                .Transform = oTransform
            End If
            .Accept = True
            iIndex = 0
            ' Labels from VSPlist are kept in aLabels in the same order, so they pair by index
            ' with the images below. Without them there is one empty label.
            If oDef.VSPlist.Count > 0 Then
                .ClearVGP()
                ReDim aLabels(oDef.VSPlist.Count - 1)
                For Each sLabel As String In oDef.VSPlist
                    .AddVGPNew(sLabel, "", "")
                    aLabels(iIndex) = sLabel
                    iIndex += 1
                Next
            Else
                ReDim aLabels(0)
                aLabels(0) = ""
            End If
            .StatusType = CInt(oDef.DeviceType)
            AddToMQTTSendTopicList(.Topic)
            .Misc = CInt(DEFAULTMISC Or 256L)
            ' The feature is named SubTopic/Name and is placed under iParentRef, where -1 leaves
            ' it unparented.
            iRef = hsCommon.UseNextVirtualDevice(oDef.SubTopic & "/" & oDef.Name, .Source, hsCommon.TypeFromSource(.Source), iParentRef, False)
            .Ref = iRef
            ' The report is stored and saved only when the key is new, but the ref mapping is
            ' recorded every time.
            If Not MQTTReceiveDictionary.ContainsKey(sSourceKey) Then
                MQTTReceiveDictionaryAdd(sSourceKey, oMQTT)
                Database.SaveReceive(oMQTT)
            End If
            AddToMQTTRefDictionary(iRef, sSourceKey)
            hsCommon.UpdateDeviceProperties(oMQTT, False)
            If .StatusType = StatusTypes.Number Then
                If IsNumeric(oDef.MaxTemp) AndAlso IsNumeric(oDef.MinTemp) Then
                    NumberType(iRef, .Topic <> "", oMQTT, CDbl(oDef.MinTemp), CDbl(oDef.MaxTemp))
                End If
            End If

            Dim dValue, dRangeStart, dRangeStep As Double
            Dim sSuffix, sFirstLabel As String
            Dim iOldLength As Integer
            If oDef.VGPlist IsNot Nothing AndAlso oDef.VGPlist.Count > 0 Then
                hs.ClearStatusGraphicsByRef(iRef)
                dValue = 0
                dRangeStart = 0
                ' The 0–100 scale is split evenly among the images. With four slider images the
                ' ranges are 0–25, 25.001–50.001, 50.002–75.002 and 75.003–100.003; the extra
                ' 0.001 keeps neighbouring ranges from sharing an endpoint.
                dRangeStep = 100 / oDef.VGPlist.Count
                If oDef.Suffix Is Nothing Then
                    sSuffix = ""
                Else
                    sSuffix = " " & oDef.Suffix
                End If
                ' Short label lists are padded with the first label, so one label and three images
                ' give the same label on all three.
                If aLabels.Length < oDef.VGPlist.Count Then
                    sFirstLabel = aLabels(0)
                    iOldLength = aLabels.Length
                    ReDim Preserve aLabels(oDef.VGPlist.Count - 1)
                    For iIndex = iOldLength To aLabels.Length - 1
                        aLabels(iIndex) = sFirstLabel
                    Next
                End If
                iIndex = 0
                For Each sImage As String In oDef.VGPlist
                    ' These multi-value types give every image the same range, bounded by
                    ' SERIALCLOSE and SERIALOPEN.
                    If .StatusType = StatusTypes.Number OrElse .StatusType = StatusTypes.RGBW OrElse .StatusType = StatusTypes.ColorXY OrElse .StatusType = StatusTypes.Ramp OrElse .StatusType = StatusTypes.ColorPicker OrElse .StatusType = StatusTypes.CSV Then
                        Dim oRange As New ValueRange(SERIALCLOSE, SERIALOPEN) With {.Prefix = "", .Suffix = sSuffix}
                        Dim oGraphic As New StatusGraphic("images/HomeSeer/status/" & sImage, oRange) With {.IsRange = True, .Label = aLabels(iIndex)}
                        hs.AddStatusGraphicToFeature(iRef, oGraphic)
                    ElseIf .StatusType = StatusTypes.Slider Then
                        Dim oRange As New ValueRange(dRangeStart, dRangeStart + dRangeStep) With {.Prefix = "", .DecimalPlaces = 0, .Suffix = sSuffix}
                        Dim oGraphic As New StatusGraphic("images/HomeSeer/status/" & sImage, oRange) With {.IsRange = True, .Label = aLabels(iIndex)}
                        hs.AddStatusGraphicToFeature(iRef, oGraphic)
                        dRangeStart += dRangeStep + 0.001
                    Else
                        ' Discrete types map the images to the values 0, 1, 2 and so on, in list
                        ' order.
                        Dim oGraphic As New StatusGraphic("images/HomeSeer/status/" & sImage, dValue, "") With {.IsRange = False, .Label = aLabels(iIndex)}
                        hs.AddStatusGraphicToFeature(iRef, oGraphic)
                    End If
                    dValue += 1
                    iIndex += 1
                Next
            End If

            ' With no images but a suffix, the existing graphics are taken, cleared and re-added
            ' with the suffix; sliders also lose their decimals.
            If (oDef.VGPlist Is Nothing OrElse oDef.VGPlist.Count <= 0) AndAlso oDef.Suffix IsNot Nothing Then
                Dim lGraphics As List(Of StatusGraphic) = hs.GetStatusGraphicsByRef(iRef)
                If lGraphics.Count > 0 Then
                    hs.ClearStatusGraphicsByRef(iRef)
                    For Each oExisting As StatusGraphic In lGraphics
                        oExisting.TargetRange.Suffix = oDef.Suffix
                        If oDef.DeviceType = StatusTypes.Slider Then oExisting.TargetRange.DecimalPlaces = 0
                        hs.AddStatusGraphicToFeature(iRef, oExisting)
                    Next
                End If
            End If

            ' A slider cover has its controls and graphics replaced. The Down and Up buttons
            ' target 0 and 100, and a slider covers 0.01–99.99; these controls are added only when
            ' there is a publish topic. The three shade graphics are always added.
            If oDef.HomeAssistantType = "cover" AndAlso oDef.DeviceType = StatusTypes.Slider Then
                hs.ClearStatusControlsByRef(iRef)
                hs.ClearStatusGraphicsByRef(iRef)
                Dim aCoverLabels() As String = {"DOWN", "UP"}
                Dim oPartialRange As New ValueRange(0.01, 99.99) With {.Prefix = "Partial ", .DecimalPlaces = 0, .Suffix = "%"}
                Dim sImagePath As String
                Dim oPartialGraphic As StatusGraphic
                If oDef.PubTopic <> "" Then
                    Dim aControlUse() As EControlUse = {EControlUse.Off, EControlUse.On}
                    Dim oSlider As StatusControl
                    For iButton As Integer = 0 To 1
                        Dim oButton As New StatusControl(EControlType.Button)
                        oButton.ControlUse = aControlUse(iButton)
                        oButton.IsRange = False
                        oButton.TargetValue = iButton * 100
                        oButton.Label = aCoverLabels(iButton)
                        hs.AddStatusControlToFeature(iRef, oButton)
                    Next
                    oSlider = New StatusControl(EControlType.ValueRangeSlider) With {.IsRange = True, .ControlUse = EControlUse.Dim, .TargetRange = oPartialRange}
                    hs.AddStatusControlToFeature(iRef, oSlider)
                End If
                sImagePath = "/images/HomeSeer/status/"
                hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sImagePath & "Shades-Closed.png", 0.0, "Down"))
                hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sImagePath & "Shades-Open.png", 100.0, "Up"))
                oPartialGraphic = New StatusGraphic(sImagePath & "Shades-Partially-Open.png", oPartialRange) With {.IsRange = True, .Label = ""}
                hs.AddStatusGraphicToFeature(iRef, oPartialGraphic)
            End If
            ' Called after all features are configured, so the value string is set on the finished
            ' device.
            SetDeviceValueString(oMQTT)
        End With

        If oDef.HomeAssistantType <> "" Then
            ' A clone keyed by the RESULT topic points at the same ref, so command results update
            ' the same feature. For example, "tele/lamp/STATE" becomes "stat/lamp/RESULT". Any
            ' existing entry for that key is replaced.
            If sSourceKey.Contains("/STATE") OrElse (sSourceKey.Contains("/SENSOR") AndAlso oDef.HomeAssistantType = "cover") Then
                Dim sResultKey As String = Replace(Replace(Replace(sSourceKey, "/STATE", "/RESULT"), "/SENSOR", "/RESULT"), "tele/", "stat/")
                If MQTTReceiveDictionary.ContainsKey(sResultKey) Then MQTTReceiveDictionaryRemove(sResultKey)
                Dim oResult As MqttReport = oMQTT.Clone()
                oResult.Source = sResultKey
                MQTTReceiveDictionaryAdd(sResultKey, oResult)
                AddToMQTTRefDictionary(oMQTT.Ref, sResultKey)
                Database.SaveReceive(oResult)
            End If
        End If

        ' A dimmer light whose payload carries HSBColor gets a companion colour-picker device,
        ' unless an accepted entry already exists for the colour key.
        If oDef.HomeAssistantType = "light" AndAlso oDef.Name.EndsWith("Dimmer") Then
            If oMQTT.Accept Then
                If PayloadList.ContainsKey("HSBColor") Then
                    Dim sColorKey As String = Replace(sSourceKey, "Dimmer", "Color")
                    Dim bCreate As Boolean = Not MQTTReceiveDictionary.ContainsKey(sColorKey)
                    If Not bCreate Then
                        If Not MQTTReceiveDictionary(sColorKey).Accept Then
                            MQTTReceiveDictionary.Remove(sColorKey)
                            bCreate = True
                        End If
                    End If
                    If bCreate Then
                        ' The recursive call below looks the definition up by sColorKey, so it
                        ' depends on the renamed SubTopic equalling that key. Because the new name
                        ' ends in "Color", the recursion does not come back into this branch.
                        If TasmotaDictionary.ContainsKey(sColorKey) Then TasmotaDictionary.Remove(sColorKey)
                        Dim oColor As MqttReport
                        With oDef
                            .PubTopic = Replace(.PubTopic, "Dimmer", "Color")
                            .SubTopic = Replace(.SubTopic, "Dimmer", "Color")
                            .Name = Replace(.Name, "Dimmer", "Color")
                            .DeviceType = StatusTypes.ColorPicker
                            .Suffix = ""
                            TasmotaDictionary.Add(.SubTopic, oDef)
                        End With
                        oColor = New MqttReport
                        With oColor
                            .Init()
                            .PluginDevice = 1
                            .Source = sColorKey
                            .Payload = PayloadList("Color")
                        End With
                        MQTTReceiveDictionaryAdd(sColorKey, oColor)
                        ' The value 4 shows up as the From value in the logs of the recursive
                        ' call.
                        SetupHomeAssistantDevice(oColor, sColorKey, 4, PayloadList)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks the text after "shelly" for a model prefix. "shellyplus1pm-a1" leaves "plus1pm-a1"
    ''' and returns True; "shelly1-a1" leaves "1-a1" and returns False.
    ''' </summary>
    Public Function ShellyGen2(sTopic As String) As Boolean
        If sTopic.StartsWith("shelly") Then
            Dim sModel As String = sTopic.Substring(6)
            Return sModel.StartsWith("plus") OrElse sModel.StartsWith("pro") OrElse sModel.StartsWith("plugus") OrElse sModel.StartsWith("mini") OrElse sModel.StartsWith("pmmini") OrElse sModel.StartsWith("1mini") OrElse sModel.StartsWith("1pmmini") OrElse sModel.StartsWith("blugw")
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' ShellyBLU sources always match. Any other source must have exactly four slash-separated
    ''' parts, such as "home/gw/BTtoMQTT/AABBCC", and must start with a configured OMG topic. Unlike
    ''' SetupHomeAssistantDevice, an empty entry is not skipped here, and it matches every such
    ''' source.
    ''' </summary>
    Public Function OMGDevice(sSource As String) As Boolean
        If sSource.StartsWith("ShellyBLU") Then
            Return True
        ElseIf gArrOMGTopic Is Nothing Then
            Return False
        ElseIf Not (sSource.Split("/"c).Length = 4) Then
            Return False
        Else
            For Each sOMGTopic As String In gArrOMGTopic
                If sSource.StartsWith(sOMGTopic) Then Return True
            Next
            Return False
        End If
    End Function

    Private Sub MonitorAssociationTableSize()
        'The association table can grow to be very large, resulting in high memory usage and performance problems
        'Therefore it is good to have a limit beyond which older entries are pruned.

        Dim iTopicCount As Integer = MQTTReceiveDictionary.Count
        If iTopicCount > gTopicLimit Then
            ' The logged figure is the count minus three quarters of the limit: a limit of 1000
            ' and a count of 1200 give 450. It is a Double, so a limit of 1001 prints "449.25".
            ' The actual removal amount is decided by Database.RemoveRecordsThread.
            Dim sCount As String = (iTopicCount - gTopicLimit * 0.75).ToString
            hsCommon.hsWritelog(PLUGIN_NAME, "MQTT Association Table now at " & MQTTReceiveDictionary.Count.ToString & " records.  Warning limit is " & gTopicLimit.ToString & ". Removing " & sCount & "oldest unassociated records.")
            ' The pruning runs on a thread-pool thread, so this method returns at once and may be
            ' called again before the pruning finishes.
            Call ThreadPool.QueueUserWorkItem(Sub() Database.RemoveRecordsThread())
        End If

    End Sub

    Public Enum BroadlinkLeanType
        Unknown = 0
        IR = 1
        RF = 2
        PRONTO = 3
    End Enum

End Module
