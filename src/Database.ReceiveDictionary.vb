' Loads MQTT topic rows from the SQLite MQTT_MESSAGE table into the in-memory lookups the module
' uses at runtime. PopulateMqttReceiveDictionary builds one MqttReport per distinct Source. It
' checks each report against the home automation device its Ref points at, fills shared lists and
' dictionaries (express keys, parent devices, history targets, markers, missing devices) and then
' adds it to MQTTReceiveDictionary. ManageRef finishes each report whose device exists.
' GetMQTTSend reads only rows with PluginDevice=0 into MQTTSendDictionary, keyed by Ref, and sets
' the global callback flags that those rows need.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports Mono.Data.Sqlite
Imports System.Text.RegularExpressions
Imports System.Web.HttpUtility
Imports System.Collections.Generic
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Identification

Partial Module Database

	''' <summary>
	''' Reads either all rows or only accepted ones (Accept=1), building one report per distinct
	''' Source. Queued missing devices are created only on the full (False) call, so anything queued
	''' by accepted-only calls stays in missingDevices until a full call runs.
	''' </summary>
	Public Sub PopulateMqttReceiveDictionary(ByVal bDoOnlyAccepted As Boolean)
		Dim oMQTT As New MqttReport
		Dim sSource As String = ""
		Dim sSQL As String
		Dim sRegexMatch As String
		Dim listDevice As New List(Of String)
		Dim listMarker As New List(Of String)
		Dim bFixSingleDigit As Object
		Dim dictTopicN As Dictionary(Of String, String)

		Try
			' The setting is read once per call and written back as "true" only when the call
			' finishes without an exception. The renumbering of single-digit topic parts below
			' therefore happens only until a load completes.
			bFixSingleDigit = (hs.GetINISetting("General", "FixSingleDigitJSONarray", "false", MQTT_INI_FILE) = "true")
			dictTopicN = New Dictionary(Of String, String)
			Using cn As New SqliteConnection
				If bDoOnlyAccepted Then
					sSQL = "Select * FROM MQTT_MESSAGE WHERE Accept=1"
				Else
					sSQL = "Select * FROM MQTT_MESSAGE"
				End If
				Using cmd As New SqliteCommand(sSQL, cn)
					cn.ConnectionString = sConnectionStringSQLite
					cn.Open()
					Using rs As SqliteDataReader = cmd.ExecuteReader
						Do While rs.Read
							Dim pdRef As Integer = IntegerNotNull(rs, "PluginDevice", 0)
							sSource = StringNotNull(rs, "Source")
							If sSource <> "" Then
								' Sources are stored with ^1 for a single quote and ^2 for a
								' double quote, so they are decoded before any comparison or use
								' as a key.
								sSource = Replace(Replace(sSource, "^1", "'"), "^2", Chr(34))
								If Not bFixSingleDigit Then
									' Each ":"-separated part that is a single digit is lowered by
									' one and zero-padded, e.g. "home/x:3" becomes "home/x:02" and
									' "home/x:0" becomes "home/x:00". The old→new pair is recorded
									' in dictTopicN, and the new form is used from here on.
									Dim sa() As String = sSource.Split(":")
									If sa.Length > 1 Then
										Dim bChange = False
										For i As Integer = 0 To sa.Length - 1
											If sa(i).Length = 1 AndAlso IsNumeric(sa(i)) Then
												If sa(i) <> "0" Then sa(i) = (CInt(sa(i)) - 1).ToString
												sa(i) = "0" & sa(i)
												bChange = True
											End If
										Next
										If bChange Then
											Dim sSourceNew As String = Join(sa, ":")
											dictTopicN(sSource) = sSourceNew
											hsWritelog("branelorMQTT Debug", "Changed Topic from " & sSource & " to " & sSourceNew)
											sSource = sSourceNew
										End If
									End If
								End If
							End If
							Dim iRef As Integer = IntegerNotNull(rs, "Ref", 0)
							' The first row with a given decoded Source wins; later rows with the
							' same Source are skipped.
							If sSource <> "" AndAlso Not MQTTReceiveDictionary.ContainsKey(sSource) Then
								oMQTT = New MqttReport
								With oMQTT
									.Init()

									.Reject = BooleanNotNull(rs, "Reject")
									.Express = BooleanNotNull(rs, "Express")
									.Elevate = IntegerNotNull(rs, "Elevate", 0)
									.ElevateKeys = StringNotNull(rs, "ElevateKeys")
									If .ElevateKeys <> "" Then
										' Keys starting with "*" are kept verbatim. Otherwise each
										' ";"-separated key keeps only the text after its last
										' ":", e.g. "a:b;c:d" → "b;d", and a single "x:y:z" → "z".
										If Not .ElevateKeys.StartsWith("*") Then
											Dim saKeys() As String = .ElevateKeys.Split(";")
											If saKeys.Length > 1 Then
												For i As Integer = 0 To saKeys.Length - 1
													Dim s As String = saKeys(i)
													' InStrRev returns a 1-based position, so
													' Substring(p) starts just after the colon.
													Dim p As Integer = InStrRev(s, ":")
													If p > 0 Then
														saKeys(i) = s.Substring(p)
													End If
												Next
												.ElevateKeys = Join(saKeys, ";")
											Else
												Dim p = InStrRev(.ElevateKeys, ":")
												If p > 0 Then
													.ElevateKeys = .ElevateKeys.Substring(p)
												End If
											End If
										End If
									End If
									.URIEncode = IntegerNotNull(rs, "URIEncode", 0)
									.Accept = BooleanNotNull(rs, "Accept")
									.Ref = iRef
									.StorePayload = IntegerNotNull(rs, "StorePayload", 0)
									.Broker = IntegerNotNull(rs, "Broker", 0)
									.Misc = UIntegerNotNull(rs, "MISC", DEFAULTMISC)
									.StatusType = IntegerNotNull(rs, "StatusType", 0)
									.PluginDevice = pdRef
									.Source = sSource
									.LastDate = DateNotNull(rs, "LastDate")

									.Subscribe = BooleanNotNull(rs, "Subscribe")
									.History = BooleanNotNull(rs, "History")

									' Chart is a bit field: bit 1 selects SQLite charting and bit
									' 2 selects InfluxDB, so 3 enables both. Any non-zero value
									' turns on the global value-change callback.
									Dim iChart As Integer = IntegerNotNull(rs, "Chart", 0)
									If iChart <> 0 Then
										gValueCallback = True
									End If
									.Chart = (iChart And 1) = 1
									.InfluxDB = (iChart And 2) = 2

									.QOS = IntegerNotNull(rs, "QOS", 0)
									.Retain = BooleanNotNull(rs, "RetainFlag")
									.MinSecs = IntegerNotNull(rs, "MinSecs", 0)
									' Topics with a minimum interval are tracked, using the load
									' time as their last message time.
									If .MinSecs > 0 Then
										TopicMinSecsDictionary.Add(sSource, New TimeStamp With {.TopicMinSecs = oMQTT.MinSecs, .DateLastMessage = Now})
									End If
									.Payload = StringNotNull(rs, "Payload")
									.Tag = StringNotNull(rs, "Tag")
									If .Payload <> "" Then .Payload = Replace(Replace(.Payload, "^1", "'"), "^2", Chr(34))

									.Topic = StringNotNull(rs, "Topic")
									If .Topic <> "" Then .Topic = Replace(Replace(.Topic, "^1", "'"), "^2", Chr(34))
									.Template = StringNotNull(rs, "Template")
									If .Template <> "" Then .Template = Replace(Replace(.Template, "^1", "'"), "^2", Chr(34))

									' Regex settings are an array of pattern, replacement and a
									' "1"/"0" match flag. Pattern and replacement use ~1/~2
									' escapes instead of ^1/^2.
									Dim sa(2) As String
									sa(0) = StringNotNull(rs, "Pattern")
									If sa(0) <> "" Then sa(0) = Replace(Replace(sa(0), "~1", "'"), "~2", Chr(34))
									sa(1) = StringNotNull(rs, "Replace")
									If sa(1) <> "" Then sa(1) = Replace(Replace(sa(1), "~1", "'"), "~2", Chr(34))
									sRegexMatch = StringNotNull(rs, "Match")
									If sRegexMatch = "1" Then
										sa(2) = "1"
									Else
										sa(2) = "0"
									End If
									.Regex = sa

									' While the stored VGP items are added, the limit is at least
									' 100. Afterwards .VgpMax is set to the raw column value (or
									' the Init default when the column is null), e.g. 40 gives 100
									' during loading and 40 after.
									Dim iVgpMax As Integer = IntegerNotNull(rs, "VgpMax", .VgpMax)
									If iVgpMax >= 100 Then
										.VgpMax = iVgpMax
									Else
										.VgpMax = 100
									End If

									Dim coVGPItems As VGPItem() = ReadVGP(sSource)
									If coVGPItems IsNot Nothing Then

										For Each oVGPItem As VGPItem In coVGPItems
											oMQTT.AddVGP(oVGPItem)
										Next
										.VGPIsDirty = False
									End If
									.VgpMax = iVgpMax

									If .Topic <> "" Then
										Dim sTopicBuilt As String = ExpandSendTopic(oMQTT)
										AddToMQTTSendTopicList(sTopicBuilt)
									End If

									' Ref -1 means no device is linked. bDeviceExists first means
									' "has a ref" and is replaced by the real existence check once
									' the transform, beacon and sign data have been read.
									Dim bDeviceExists As Boolean = (.Ref <> -1)
									If bDeviceExists Then
										.Transform = ReadTransform(sSource)
										ReadBeacon(oMQTT)
										If .StatusType = StatusTypes.Sign Then
											.Sign = ReadSign(.Ref)
										End If
										bDeviceExists = hs.DoesRefExist(.Ref)
										' A linked device that no longer exists is unlinked,
										' rejected and treated as a plugin feature. IsDirty is set
										' so the change can be persisted.
										If Not bDeviceExists Then
											.Accept = False
											.Ref = -1
											.PluginDevice = 1
											.IsDirty = True
										Else
											' validate the plugin device of the MQTT topic with either another
											' plugin device or a regular home automation device
											Dim hsRelationship As ERelationship = CType(hs.GetPropertyByRef(.Ref, EProperty.Relationship), ERelationship)
											' PluginDevice records ownership: 1 for a feature of
											' this plugin, 2 for a parent device of this plugin,
											' and 0 for a device of another interface. Any
											' correction sets IsDirty.
											If CStr(hs.GetPropertyByRef(.Ref, EProperty.Interface)) = PLUGIN_NAME Then
												If hsRelationship = ERelationship.Feature Then
													If .PluginDevice <> 1 Then
														.PluginDevice = 1
														.IsDirty = True
													End If
												ElseIf hsRelationship = ERelationship.Device Then
													If .PluginDevice <> 2 Then
														.PluginDevice = 2
														.IsDirty = True
													End If
												End If
											Else
												If .PluginDevice <> 0 Then
													.PluginDevice = 0
													.IsDirty = True
												End If
											End If
										End If
									End If

									If .StatusType = StatusTypes.jpgFile AndAlso bDeviceExists Then
										If Not JpgList.Contains(sSource) Then
											JpgList.Add(sSource)
										End If
									End If

									' An unlinked topic cannot be a foreign device, so it falls
									' back to the feature path.
									If .PluginDevice = 0 AndAlso .Ref = -1 Then
										.PluginDevice = 1
									End If
									If .PluginDevice = 1 Then
										If .Accept = True Then
											' Accepted features without a device are queued in
											' missingDevices and are created after the reader is
											' closed.
											If Not bDeviceExists Then
												missingDevices.Add(oMQTT)
											End If
											Dim sPart() As String = sSource.Split("/")
											' OwnTracks latitude topics such as
											' "owntracks/user/phone:lat" are collected so they can
											' be paired with their ":lon" sibling once all rows
											' are loaded.
											If sPart.Length = 3 AndAlso sPart(0) = "owntracks" Then
												If sPart(2).EndsWith(":lat", StringComparison.Ordinal) Then
													listMarker.Add(sSource)
												End If
											End If
										Else
											' Express lookups use the Source up to its first
											' colon, e.g. "home/x:temp" gives "home/x". The stored
											' value is {Ref, PluginDevice}.
											Dim sKey As String = sSource
											Dim p As Integer = InStr(sSource, ":")
											If p > 0 Then
												sKey = sSource.Substring(0, p - 1)
											End If
											If .Express AndAlso Not ExpressDictionary.ContainsKey(sKey) Then
												' put source key in hash table. 
												ExpressDictionary.Add(sKey, {.Ref, .PluginDevice})
											End If
										End If
										' Shelly availability topics (prefix "shellies", suffix
										' "online") get the load time as their last-seen stamp,
										' except those containing "shellyht".
										If sSource.StartsWith("shellies") AndAlso sSource.EndsWith("online") Then
											If InStr(sSource, "shellyht") = 0 Then
												ShellyLWTDictionary.Add(sSource, Now)
											End If
										End If
									ElseIf .PluginDevice = 2 Then
										' Parent devices are mapped Source→Ref in
										' ParentDictionary. One whose device is missing gets a
										' virtual device and is listed in listDevice for saving
										' after the loop.
										If sSource <> "" AndAlso .Ref <> -1 Then
											If Not bDeviceExists Then
												.Ref = UseNextVirtualDevice(sSource, sSource, "MQTT", -1, True)
												listDevice.Add(sSource)
											End If
											If Not ParentDictionary.ContainsKey(sSource) Then
												ParentDictionary.Add(sSource, .Ref)
											End If
										End If
									End If
									.RefList = StringNotNull(rs, "RefList")
									.Energy = IntegerNotNull(rs, "Energy", 0)
									If .Energy <> 0 Then
										If .PluginDevice = 1 Then
											hs.Energy_SetEnergyDevice(oMQTT.Ref, CType(99, HomeSeer.PluginSdk.Constants.enumEnergyDevice))
										End If
									End If
									' Only existing devices become history targets. InfluxDB also
									' needs a non-empty gInfluxIP, and either the global option or
									' the per-topic flag selects each store.
									If gInfluxIP <> "" AndAlso (gDeviceHistoryAll = HistorySaveOption.AllInInfluxDB OrElse .InfluxDB) Then
										If Not InfluxFieldNameDictionary.ContainsKey(.Ref) Then
											If bDeviceExists Then
												AddDeviceToInfluxDictionary(.Ref, .Tag)
											End If
										End If
									End If
									If (gDeviceHistoryAll = HistorySaveOption.AllInSQLite OrElse .Chart) Then
										If Not SQLiteDeviceList.Contains(.Ref) Then
											If bDeviceExists Then
												SQLiteDeviceList.Add(.Ref)
											End If
										End If
									End If
									If bDeviceExists Then
										ManageRef(oMQTT)
									End If
									' The report is added only after all the lookups above are
									' filled, and gSegmentRebuildNeeded is raised for each added
									' report.
									MQTTReceiveDictionaryAdd(sSource, oMQTT)
									gSegmentRebuildNeeded = True
								End With
							End If
						Loop
					End Using
				End Using
			End Using
			' Entries still at Ref -1 are rejected and saved. WLED colour topics
			' ("wled/…/c:RRGGBB") are handled by WLED.HandleColor. The rest get a new sensor
			' device, which is logged and saved.
			If Not bDoOnlyAccepted Then
				For Each rp As MqttReport In missingDevices
					With rp
						Dim iRef As Integer = .Ref
						If .Ref = -1 Then
							.Accept = False
							SaveReceive(rp)
						Else
							If .Source.StartsWith("wled/") AndAlso .Source.EndsWith("/c:RRGGBB") Then
								Dim oWLED As New WLED(.Source, .Broker)
								oWLED.HandleColor()
								oWLED = Nothing
							Else
								.Ref = InitNewSensor(.Source, "")
								hsCommon.hsWritelog(PLUGIN_NAME, "Device " & iRef.ToString & " does not exist. New device " & .Ref.ToString & " created for Topic " & .Source)
								SaveReceive(rp)
							End If
						End If
					End With
				Next
				missingDevices.Clear()
			End If
			' For each ":lat" topic that has a ":lon" entry, the marker is named by the third path
			' part minus its last four characters (":lat"). The ":lat" payload is passed second
			' and the ":lon" payload third.
			For Each sSource In listMarker
				Dim sLat As String = ""
				Dim sLon As String = ""
				sLon = MQTTReceiveDictionary(sSource).Payload
				Dim sLonSource As String = sSource.Replace(":lat", ":lon")
				If MQTTReceiveDictionary.ContainsKey(sLonSource) Then
					sLat = MQTTReceiveDictionary(sLonSource).Payload
					Dim sFriendlyName() As String = sSource.Split("/")
					UpdateMarker(sFriendlyName(2).Substring(0, sFriendlyName(2).Length - 4), sLon, sLat)
				End If
			Next
			' These are saved only now because their virtual device refs were assigned during the
			' read.
			For Each sSource In listDevice
				SaveReceive(MQTTReceiveDictionary(sSource))
			Next
			If Not bFixSingleDigit Then
				hs.SaveINISetting("General", "FixSingleDigitJSONarray", "true", MQTT_INI_FILE)
			End If
		Catch ex As Exception
			' Any exception logs the full trace and skips every remaining step, including the INI
			' update, so the renumbering runs again on the next load.
			hsWritelog("branelorMQTT Debug", "PopulateMqttReceiveDictionary " & ex.ToString)
		End Try
	End Sub
	''' <summary>
	''' Called only for reports whose device exists. It registers ref→Source and adds an express
	''' entry keyed by the Source up to its first colon. For plugin-owned devices whose status is
	''' neither text nor jpg, it clears any AdditionalStatusData.
	''' </summary>
	Private Sub ManageRef(ByVal oMQTT As MqttReport)
		' add to the ref dictionary for quick reference back to the mqtt device
		With oMQTT
			Dim sSource As String = .Source
			Dim p As Integer = InStr(.Source, ":")
			If p > 0 Then
				sSource = .Source.Substring(0, p - 1)
			End If
			AddToMQTTRefDictionary(.Ref, .Source)
			' put source key in hash table. 
			If .Express Then
				If Not ExpressDictionary.ContainsKey(sSource) Then
					ExpressDictionary.Add(sSource, {.Ref, .PluginDevice})
				End If
			End If

			If .StatusType <> StatusTypes.Text AndAlso .StatusType <> StatusTypes.jpgFile Then
				If .PluginDevice <> 0 Then
					If hs.GetPropertyByRef(.Ref, EProperty.AdditionalStatusData).Count > 0 Then
						hs.UpdatePropertyByRef(.Ref, EProperty.AdditionalStatusData, New List(Of String))
					End If
				End If

			End If
		End With
	End Sub
	''' <summary>
	''' Loads publish definitions: only rows with PluginDevice=0, one report per Ref not already in
	''' MQTTSendDictionary. With bValidateRef, refs that no longer exist are cleared, and rows whose
	''' ref belongs to this plugin are left out and deleted.
	''' </summary>
	Public Sub GetMQTTSend(ByVal bValidateRef As Boolean)
		Dim oMQTT As MqttReport
		Dim iRef As Integer = -1
		Dim bRefNotFound As Boolean = False
		Dim bRefIsReceive As Boolean = False
		Dim sTopicBuilt As String
		Dim listDeleted As New List(Of Integer)
		Dim sSQL As String
		Dim sKey As String = ""

		Try
			Using cn As New SqliteConnection,
					cmd As New SqliteCommand("Select * FROM MQTT_MESSAGE WHERE PluginDevice=0", cn)
				cn.ConnectionString = sConnectionStringSQLite
				cn.Open()
				Using rs As SqliteDataReader = cmd.ExecuteReader
					' Set to True for each new row; only the plugin-owned check clears it, which
					' keeps that row out of MQTTSendDictionary.
					Dim bPerformRegex As Boolean = False
					Do While rs.Read
						iRef = IntegerNotNull(rs, "Ref", 0)
						If Not MQTTSendDictionary.ContainsKey(iRef) Then
							bPerformRegex = True
							oMQTT = New MqttReport
							With oMQTT
								.Init()
								.Ref = iRef
								.Reject = BooleanNotNull(rs, "Reject")
								.Express = BooleanNotNull(rs, "Express")
								.Elevate = IntegerNotNull(rs, "Elevate", 0)
								.ElevateKeys = StringNotNull(rs, "ElevateKeys")
								.StorePayload = IntegerNotNull(rs, "StorePayload", 0)
								.URIEncode = IntegerNotNull(rs, "URIEncode", 0)
								.Accept = BooleanNotNull(rs, "Accept")
								.Tag = StringNotNull(rs, "Tag")
								.Energy = IntegerNotNull(rs, "Energy", 0)

								.Source = StringNotNull(rs, "Source")
								If .Source <> "" Then
									.Source = Replace(Replace(.Source, "^1", "'"), "^2", Chr(34))
								End If
								.Topic = StringNotNull(rs, "Topic")
								If .Topic <> "" Then
									.Topic = Replace(Replace(.Topic, "^1", "'"), "^2", Chr(34))
								End If
								.Ref = iRef
								' A ref that no longer exists keeps its report, but with Ref -1,
								' Accept False and empty Source and Topic. A ref owned by this
								' plugin is queued in listDeleted.
								If bValidateRef Then
									If .Ref <> -1 Then
										If Not hs.DoesRefExist(.Ref) Then
											.Ref = -1
											.Accept = False
											.Source = ""
											.Topic = ""
										Else
											' validate the plugin device of the MQTT topic with either another
											' plugin device or a regular home automation device
											If hs.GetPropertyByRef(.Ref, EProperty.Interface) = PLUGIN_NAME Then
												bPerformRegex = False
												listDeleted.Add(.Ref)
											End If
										End If
									End If
								End If
								.History = BooleanNotNull(rs, "History")
								' Uses the same Chart bit layout as the receive load, but the
								' history lists receive iRef, the column value, whether or not
								' validation cleared .Ref.
								Dim iChart As Integer = IntegerNotNull(rs, "Chart", 0)
								.Chart = (iChart And 1) = 1
								If .Chart OrElse gDeviceHistoryAll = HistorySaveOption.AllInSQLite Then
									If Not SQLiteDeviceList.Contains(iRef) Then
										SQLiteDeviceList.Add(iRef)
									End If
								End If
								.InfluxDB = (iChart And 2) = 2
								If .InfluxDB OrElse gDeviceHistoryAll = HistorySaveOption.AllInInfluxDB Then
									If Not InfluxFieldNameDictionary.ContainsKey(iRef) Then
										AddDeviceToInfluxDictionary(iRef, .Tag)
									End If
								End If

								.Broker = IntegerNotNull(rs, "Broker", 0)
								If .Source <> "" Then
									.Transform = ReadTransform(.Source)
								End If
								.StatusType = IntegerNotNull(rs, "StatusType", 0)
								If .StatusType = StatusTypes.Sign Then
									If iRef <> -1 Then
										.Sign = ReadSign(iRef)
									End If
								End If
								.Template = StringNotNull(rs, "Template")
								If .Template <> "" Then
									.Template = Replace(Replace(.Template, "^1", "'"), "^2", Chr(34))
								End If

								.Payload = StringNotNull(rs, "Payload")
								If .Payload <> "" Then
									.Payload = Replace(Replace(.Payload, "^1", "'"), "^2", Chr(34))
								End If
								.ChangeType = IntegerNotNull(rs, "ChangeType", 0)

								Dim sa(2) As String
								sa(0) = StringNotNull(rs, "Pattern")
								If sa(0) <> "" Then sa(0) = Replace(Replace(sa(0), "~1", "'"), "~2", Chr(34))
								sa(1) = StringNotNull(rs, "Replace")
								If sa(1) <> "" Then sa(1) = Replace(Replace(sa(1), "~1", "'"), "~2", Chr(34))
								Dim sRegexMatch As String = StringNotNull(rs, "Match")
								If sRegexMatch = "1" Then
									sa(2) = "1"
								Else
									sa(2) = "0"
								End If
								.Regex = sa
								' For accepted rows, a ChangeType without the EVENTCHANGED bit is
								' converted. Codes 0–7 map to 256, 259, 260, 271, 264, 263, 267
								' and 268, e.g. 2 becomes 260. IsDirty is set for every such row,
								' including codes above 7, which stay unchanged.
								If .Accept Then
									If (.ChangeType And EVENTCHANGED) = 0 Then
										If .ChangeType = 0 Then
											.ChangeType = 256
										ElseIf .ChangeType = 1 Then
											.ChangeType = 259
										ElseIf .ChangeType = 2 Then
											.ChangeType = 260
										ElseIf .ChangeType = 3 Then
											.ChangeType = 271
										ElseIf .ChangeType = 4 Then
											.ChangeType = 264
										ElseIf .ChangeType = 5 Then
											.ChangeType = 263
										ElseIf .ChangeType = 6 Then
											.ChangeType = 267
										ElseIf .ChangeType = 7 Then
											.ChangeType = 268
										End If
										.IsDirty = True
									End If
									' The global callback flags only accumulate through Or, so one
									' row with a bit keeps it on for the rest of the load. Because
									' gLogCallback holds the accumulated value, every accepted row
									' after the first one with LOGCHANGE is also added to
									' LogDeviceDictionary.
									gSetCallback = gSetCallback Or (.ChangeType And VALUESET) <> 0
									gValueCallback = gValueCallback Or (.ChangeType And VALUECHANGE) <> 0
									gStringCallback = gStringCallback Or (.ChangeType And STRINGCHANGE) <> 0
									gLogCallback = gLogCallback Or (.ChangeType And LOGCHANGE) <> 0
									If gLogCallback Then
										If hs.DoesRefExist(.Ref) Then
											' The key joins Location2, Location and Name, e.g.
											' "Floor1"+"Kitchen"+"Lamp". The first ref seen for a
											' key is kept.
											sKey = hs.GetPropertyByRef(.Ref, EProperty.Location2) & hs.GetPropertyByRef(.Ref, EProperty.Location) & hs.GetPropertyByRef(.Ref, EProperty.Name)
											If Not LogDeviceDictionary.ContainsKey(sKey) Then
												LogDeviceDictionary.Add(sKey, .Ref)
											End If
										End If
									End If
								End If

								If .Topic <> "" Then
									sTopicBuilt = ExpandSendTopic(oMQTT)
									AddToMQTTSendTopicList(sTopicBuilt)
								End If

								.QOS = ByteNotNull(rs, "QOS")

								.Retain = BooleanNotNull(rs, "RetainFlag")

								.PluginDevice = 0

								' put source key in hash table. 
								If .Express Then
									If Not ExpressDictionary.ContainsKey(.Source) Then
										ExpressDictionary.Add(.Source, {.Ref, .PluginDevice})
									End If
								End If
								.LastDate = DateNotNull(rs, "LastDate")

							End With
							' The dictionary key is the column ref as text, even when validation
							' set .Ref to -1.
							If bPerformRegex Then
								MQTTSendDictionaryAdd(CStr(iRef), oMQTT)
							End If
						End If
					Loop
				End Using
			End Using
			' Deletion runs after the reader and connection are closed. A failing DELETE is
			' ignored so the remaining ones still run.
			For Each iRef In listDeleted
				sSQL = "DELETE FROM MQTT_MESSAGE WHERE (Ref=" & iRef.ToString & " AND PluginDevice=0)"
				Try
					ExecuteCommand(sSQL)
				Catch
				End Try
			Next
		Catch ex As Exception
			' The log names the last ref read, which is the row being processed when the error
			' occurred.
			hsWritelogEx(PLUGIN_NAME, "GetMQTTSend Ref=" & iRef.ToString, ex)
		End Try
	End Sub
End Module
