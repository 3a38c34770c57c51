' Rebuilds the HomeSeer status controls and status graphics of a device feature from the MQTT
' reports registered for it, looked up by device ref in MQTTReceiveRefDictionary and by topic in
' MQTTReceiveDictionary. ButtonType and ToggleType enter through ButtonOrToggleType. It hands off
' to SliderButtonType when a multi-topic device has both a slider report and a button or toggle
' report; otherwise it runs ButtonOnly once per button topic, or once for the given report. Each
' path reads the device's existing graphics before clearing them, so custom images and labels can
' be reapplied when controls and graphics are re-added per value pair. SignType builds a fixed
' three-value layout, and GetTopicsForDevice lists a ref's topics between a reset and a set of the
' shared receive lock.
Imports System.Threading
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls

Partial Module MqttAppModule

	' MQTTReceiveDictionary stores all the MQTT messages referenced by MQTT topic

	Sub SliderButtonType(iRef As Integer)
		'This deals with multiple input devices (slider buttons mode!)
		Dim aTopics As String() = MQTTReceiveRefDictionary(iRef)

		' Working off, on and stop entries for the report being rebuilt; they are reset at the top
		' of every pass.
		Dim VGPOn As VGPItem
		Dim VGPOff As VGPItem
		Dim VGPBlank As VGPItem
		Dim oMQTT As MqttReport
		' Button and toggle reports of the device, grown one slot at a time; it stays Nothing when
		' the device has neither, and both rebuild loops are then skipped.
		Dim oMQTTRE As MqttReport() = Nothing
		Dim iMQTTRECount As Integer = 0
		' Cleared by any toggle report. While set, each report gets the single-device on/off
		' layout with a stop entry; otherwise it gets the paired open/close layout.
		Dim bSingleTargetDevice As Boolean = True

		Dim VGPKey As String
		' Labels for the open and closed status graphics. The off status of an odd-numbered report
		' replaces the first, and that of an even-numbered report replaces the second.
		Dim MQTTKey As String = "Open"
		Dim MQTTKey2 As String = "Closed"

		Dim oMQTTRE2 As MqttReport
		For Each topic As String In aTopics
			If topic = "" Then
				Continue For
			End If

			oMQTT = MQTTReceiveDictionary(topic)

			' Slider reports are not rebuilt here; only their stored payload is reset.
			Select Case oMQTT.StatusType
				Case StatusTypes.Toggle
					ReDim Preserve oMQTTRE(iMQTTRECount)
					oMQTTRE(iMQTTRECount) = oMQTT
					oMQTTRE(iMQTTRECount).StorePayload = 0
					iMQTTRECount += 1
					bSingleTargetDevice = False
				Case StatusTypes.Button
					ReDim Preserve oMQTTRE(iMQTTRECount)
					oMQTTRE(iMQTTRECount) = oMQTT
					oMQTTRE(iMQTTRECount).StorePayload = 0
					iMQTTRECount += 1
				Case StatusTypes.Slider
					oMQTTRE2 = oMQTT
					oMQTTRE2.StorePayload = 0
			End Select

		Next


		' Cycle through the referencing topics 

		If Not oMQTTRE Is Nothing Then
			' i starts at 1, so i Mod 2 is 1 for the first and third reports (open side) and 0 for
			' the second and fourth (close side).
			For i As Integer = 1 To oMQTTRE.Length

				Dim iVGPEven As Integer = i Mod 2
				VGPOn = Nothing
				VGPOff = Nothing
				VGPBlank = New VGPItem()
				VGPBlank.HSValue = -1
				VGPKey = ""

				For Each oVGP As VGPItem In oMQTTRE(i - 1).GetVGP.Values
					' Besides 1, SYNCTIMEOUT or above and -3 count as on values, and any value at
					' or below zero is the off entry. When several entries match, the last one
					' processed wins.
					If oVGP.HSValue = 1 OrElse oVGP.HSValue >= SYNCTIMEOUT OrElse oVGP.HSValue = -3 Then
						VGPOn.MQTTKey = oVGP.MQTTKey
						VGPOn.HSStatus = oVGP.HSStatus
						VGPOn.HSControl = oVGP.HSControl
						If oVGP.MQTTKey <> "" Then
							If VGPOn.HSStatus = "" Then
								VGPOn.HSStatus = oVGP.MQTTKey
							End If
							If VGPOn.HSControl = "" Then
								VGPOn.HSControl = oVGP.MQTTKey
							End If
						End If
					ElseIf oVGP.HSValue <= 0 Then
						VGPOff.MQTTKey = oVGP.MQTTKey
						VGPOff.HSStatus = oVGP.HSStatus
						VGPOff.HSControl = oVGP.HSControl
						' VGPKey takes the off status before the key fallback, so it stays empty
						' when the off entry has no status of its own.
						VGPKey = VGPOff.HSStatus
						If oVGP.MQTTKey <> "" Then
							If VGPOff.HSStatus = "" Then
								VGPOff.HSStatus = oVGP.MQTTKey
							End If
							If VGPOff.HSControl = "" Then
								VGPOff.HSControl = oVGP.MQTTKey
							End If
						End If
					End If
				Next

				If bSingleTargetDevice Then
					'This is how it was done in V4 - set both options each slider
					VGPOn.HSValue = 101
					VGPOff.HSValue = 0
					If VGPOff.HSStatus = "" Then
						VGPOff.HSStatus = "Off"
					End If
					If VGPOn.HSStatus = "" Then
						VGPOn.HSStatus = "On"
					End If
					If VGPOff.HSControl = "" Then
						VGPOff.HSControl = "Off"
					End If
					If VGPOn.HSControl = "" Then
						VGPOn.HSControl = "On"
					End If

					'define a denoting stop VPair. HSValue as 255
					VGPBlank.HSControl = "Last"
					VGPBlank.HSStatus = "Last"
					VGPBlank.MQTTKey = "Last"
					VGPBlank.HSValue = 255
				Else
					VGPOff.HSValue = 0
					' Example with two reports: the first gets on value 101 with Opened/Open, and
					' the second gets 102 with Closed/Close. Both share off value 0.
					VGPOn.HSValue = 100 + i
					If VGPKey <> "" Then
						If iVGPEven = 0 Then
							MQTTKey2 = VGPKey
						Else
							MQTTKey = VGPKey
						End If
					End If
					If VGPOn.HSStatus = "" Then
						If iVGPEven = 0 Then
							VGPOn.HSStatus = "Closed"
						Else
							VGPOn.HSStatus = "Opened"
						End If
					End If
					If VGPOn.HSControl = "" Then
						If iVGPEven = 0 Then
							VGPOn.HSControl = "Close"
						Else
							VGPOn.HSControl = "Open"
						End If
					End If
				End If
				If VGPOn.MQTTKey = "" Then
					VGPOn.MQTTKey = "ON"
				End If
				If VGPOff.MQTTKey = "" Then
					VGPOff.MQTTKey = "OFF"
				End If
				' Replaces the report's pairs with off, on and, where set, stop; the control loop
				' further down reads them back.
				oMQTTRE(i - 1).ClearVGP()
				oMQTTRE(i - 1).AddVGP(VGPOff)
				oMQTTRE(i - 1).AddVGP(VGPOn)
				' VGPBlank starts at -1 on every pass, so the stop entry is appended only in
				' single-target mode.
				If VGPBlank.HSValue = 255 Then oMQTTRE(i - 1).AddVGP(VGPBlank)

			Next
		End If

		'GRAPHICS PART
		'Handle the simper scenario first of a single file
		Dim existingButtonStatusGraphics = GetExistingButtonGraphics(iRef)
		' These are read before any clearing, so the counts and lookups below reflect what the
		' device had configured.
		Dim existingRangeStatusGraphics = GetExistingRangeGraphics(iRef)
		Dim lstControls As List(Of StatusControl) = hs.GetStatusControlsByRef(iRef)
		Dim lstGraphics As List(Of StatusGraphic) = hs.GetStatusGraphicsByRef(iRef)
		Dim bConfigure As Boolean = True

		' The failure value sits just above the highest on value: with two reports it is 101 + 2 =
		' 103.
		Dim BRANELORVals As Integer() = {0, SYNCTIMEOUT, 101 + iMQTTRECount}
		Dim BRANELORIcons As String() = {"images/HomeSeer/status/Garage-Closed.png",
									"images/HomeSeer/status/Garage-Open.png",
									"images/HomeSeer/status/alarm.png"}
		Dim BRANELORLabels As String() = {MQTTKey2, MQTTKey, "Failure"}
		If bSingleTargetDevice = True Then
			' With fewer than two range graphics, the graphics are cleared and handed to
			' LuminanceIcons; otherwise they are kept.
			If existingRangeStatusGraphics.Count < 2 Then
				hs.ClearStatusGraphicsByRef(iRef)
				'clear and replace with an BRANELOR relevant interface (an G)
				LuminanceIcons(iRef, SYNCTIMEOUT, bConfigure)
			End If
		Else
			If existingRangeStatusGraphics.Count = 0 Then
				hs.ClearStatusGraphicsByRef(iRef)
				' The partial graphic covers the values strictly between the closed value 0 and
				' 100.
				hs.AddStatusGraphicToFeature(iRef, New StatusGraphic("images/HomeSeer/status/Garage-Partial.png", 0.01, 99.99))
				' Each value gets one graphic, however many existing button graphics there are.
				If existingButtonStatusGraphics.Count > 0 Then
					For Each intval As Integer In BRANELORVals
						' The graphics were just cleared, so the existing one is looked up in the
						' list read before the clear.
						Dim oExisting As StatusGraphic = lstGraphics.Find(Function(g) Not g.IsRange AndAlso g.Value = intval)
						Dim sGraphic As String
						Dim sLabel As String
						' A value that already has a button graphic keeps that image and its
						' label. The others get the default icon and label at the same position in
						' the BRANELOR arrays.
						If existingButtonStatusGraphics.ContainsKey(intval) Then
							sGraphic = existingButtonStatusGraphics(intval)
							sLabel = oExisting.Label
						Else
							sGraphic = BRANELORIcons(Array.IndexOf(BRANELORVals, intval))
							sLabel = BRANELORLabels(Array.IndexOf(BRANELORVals, intval))
						End If
						hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sGraphic, intval, sLabel))
					Next
				End If

			End If

			' With no button graphics the dictionary is empty, so every value gets the default
			' icon and label.
			If existingButtonStatusGraphics.Count = 0 Then
				For Each intval As Integer In BRANELORVals
					Dim oExisting As StatusGraphic = hs.GetStatusGraphicForValue(iRef, intval)
					Dim sGraphic As String
					Dim sLabel As String
					If existingButtonStatusGraphics.ContainsKey(intval) Then
						sGraphic = existingButtonStatusGraphics(intval)
						sLabel = oExisting.Label
					Else
						sGraphic = BRANELORIcons(Array.IndexOf(BRANELORVals, intval))
						sLabel = BRANELORLabels(Array.IndexOf(BRANELORVals, intval))
					End If
					hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sGraphic, intval, sLabel))
				Next
			End If
		End If
		' Controls are cleared only after lstControls was captured at the start, so matching controls keep
		' their labels when re-added.
		hs.ClearStatusControlsByRef(iRef)

		If Not oMQTTRE Is Nothing Then
			' Second pass over the rebuilt pairs: each pair becomes a button. An existing
			' non-range control with the same target value is reused, so its label and use are
			' kept.
			For i As Integer = 1 To oMQTTRE.Length

				Dim iVGPEven As Integer = i Mod 2
				'Add extra VGP pairs
				Dim lstVGPPair = oMQTTRE(i - 1).GetVGP
				Dim statCtl As StatusControl = Nothing
				Dim existingControl As Boolean = False
				For Each oVGP As VGPItem In lstVGPPair.Values
					Dim hsVal As Double = oVGP.HSValue
					existingControl = False
					For Each statusControl In lstControls
						If Not statusControl.IsRange AndAlso statusControl.TargetValue = hsVal Then
							statCtl = statusControl
							existingControl = True
							Exit For
						End If
					Next

					If Not existingControl Then
						statCtl = New StatusControl(EControlType.Button) With {.IsRange = False}
						statCtl.TargetValue = oVGP.HSValue
						statCtl.Label = oVGP.HSControl
					End If

					' In multi-target mode, off pairs only get their use set and are never added,
					' so the device gets no off button there.
					If oVGP.HSValue <= 0 Then
						If Not existingControl Then statCtl.ControlUse = EControlUse.Off

						If bSingleTargetDevice Then
							If hs.GetStatusGraphicForValue(iRef, 0) Is Nothing Then
								hs.AddStatusGraphicToFeature(iRef, New StatusGraphic("images/HomeSeer/status/off.gif", 0, oVGP.HSStatus))
							End If
							hs.AddStatusControlToFeature(iRef, statCtl)
						End If
					Else
						' In single-target mode the stop entry (255) also lands here. The on
						' graphic sits at value 100 and is added once, labelled by the first
						' positive pair that reaches it.
						If bSingleTargetDevice Then
							If Not existingControl Then statCtl.ControlUse = EControlUse.On
							If hs.GetStatusGraphicForValue(iRef, 100) Is Nothing Then
								hs.AddStatusGraphicToFeature(iRef, New StatusGraphic("images/HomeSeer/status/on.gif", 100, oVGP.HSStatus))
							End If
							hs.AddStatusControlToFeature(iRef, statCtl)
						Else
							' Even-numbered reports get a closing graphic and odd ones an opening
							' graphic, each at the report's own on value, e.g. 102 and 101.
							If iVGPEven = 0 Then
								If Not existingControl Then statCtl.ControlUse = EControlUse.Off
								If hs.GetStatusGraphicForValue(iRef, oVGP.HSValue) Is Nothing Then
									hs.AddStatusGraphicToFeature(iRef, New StatusGraphic("images/HomeSeer/status/Garage-Closing.png", oVGP.HSValue, "--> " & oVGP.HSStatus))
								End If
							Else
								If Not existingControl Then statCtl.ControlUse = EControlUse.On
								If hs.GetStatusGraphicForValue(iRef, oVGP.HSValue) Is Nothing Then
									hs.AddStatusGraphicToFeature(iRef, New StatusGraphic("images/HomeSeer/status/Garage-Opening.png", oVGP.HSValue, "--> " & oVGP.HSStatus))
								End If
							End If
							hs.AddStatusControlToFeature(iRef, statCtl)
						End If
					End If
				Next
			Next
		End If
		' Keeps the last existing range control whose minimum is 1, or else creates a 1–100% dim
		' slider, so the feature ends with a range control either way.
		Dim existing As StatusControl = Nothing
		For Each statusCon In lstControls
			If statusCon.IsRange = True Then
				If statusCon.TargetRange.Min = 1 Then
					existing = statusCon
				End If
			End If
		Next
		If existing Is Nothing Then
			existing = New StatusControl(EControlType.ValueRangeSlider) With {.IsRange = True}
			Dim rng As New ValueRange(1, 100) With {.Prefix = "", .Suffix = "%"}
			existing.ControlUse = EControlUse.Dim
			existing.TargetRange = rng
		End If
		hs.AddStatusControlToFeature(iRef, existing)


	End Sub

	''' <summary>
	''' StatusType is written only after the rebuild, so ButtonOrToggleType runs before the report
	''' is marked as a toggle.
	''' </summary>
	Sub ToggleType(iRef As Integer, bControlable As Boolean, VGPList As Dictionary(Of String, VGPItem), oMQTT As MqttReport)
		ButtonOrToggleType(iRef, bControlable, VGPList, oMQTT, True)
		oMQTT.StatusType = StatusTypes.Toggle
	End Sub


	Sub ButtonType(iRef As Integer, bControlable As Boolean, VGPList As Dictionary(Of String, VGPItem), oMQTT As MqttReport)
		ButtonOrToggleType(iRef, bControlable, VGPList, oMQTT, False)
		oMQTT.StatusType = StatusTypes.Button
	End Sub

	''' <summary>
	''' The topic scan runs only when the ref has more than one topic. It delegates to
	''' SliderButtonType as soon as it has seen both a slider topic and a button or toggle topic. A
	''' single-topic device always goes to ButtonOnly with the given report.
	''' </summary>
	Private Sub ButtonOrToggleType(iRef As Integer, bControlable As Boolean, VGPList As Dictionary(Of String, VGPItem), oMQTT As MqttReport, bToggle As Boolean)
		Dim oTempMQTT As MqttReport
		Dim aTopics As String() = MQTTReceiveRefDictionary(iRef)
		Dim iButtonTopics As Integer = 0
		Dim iGarageTopics As Integer = 0

		'Iterate through the topics and work out how many button and garage topics we have

		If aTopics.Length > 1 Then
			For Each topic As String In aTopics
				If topic = "" Then
					Continue For
				End If

				oTempMQTT = New MqttReport()

				' TryGetValue overwrites oTempMQTT, so topics missing from the dictionary are
				' simply skipped.
				If MQTTReceiveDictionary.TryGetValue(topic, oTempMQTT) Then
					If oTempMQTT.StatusType = StatusTypes.Button OrElse oTempMQTT.StatusType = StatusTypes.Toggle Then iButtonTopics += 1
					If oTempMQTT.StatusType = StatusTypes.Slider Then iGarageTopics += 1

					'Found one garage and one button
					If iGarageTopics > 0 AndAlso iButtonTopics > 0 Then
						SliderButtonType(iRef)
						Exit Sub
					End If
				End If


			Next
		End If

		hs.ClearStatusControlsByRef(iRef)

		' This is read between the two clears: the controls are gone but the graphics still exist,
		' so ButtonOnly can reapply custom images.
		Dim existingButtonStatusGraphics = GetExistingButtonGraphics(iRef)

		hs.ClearStatusGraphicsByRef(iRef)

		' With several button or toggle topics, every topic of the ref is rebuilt, because the
		' graphics of all of them were just cleared.
		If iButtonTopics > 1 Then						' this is for deviceref's with more than 1 mqtt topic

			For Each topic As String In aTopics
				If topic = "" Then
					Continue For
				End If
				oTempMQTT = New MqttReport()
				If MQTTReceiveDictionary.TryGetValue(topic, oTempMQTT) Then	'This should just get the single topic.

					If topic = oMQTT.Source Then						' Need to process policly in the case the source topic.
						ButtonOnly(bControlable, VGPList, oTempMQTT, bToggle, existingButtonStatusGraphics)
					Else
						' Other topics are rebuilt from a copy of their own stored pairs, so
						' ButtonOnly receives a dictionary separate from the report's.
						Dim vgplist2 As New Dictionary(Of String, VGPItem)
						For Each vgp In oTempMQTT.GetVGP
							vgplist2.Add(vgp.Key, vgp.Value)
						Next
						ButtonOnly(bControlable, vgplist2, oTempMQTT, bToggle, existingButtonStatusGraphics)		' other topics just need things setup tight
					End If
				End If
			Next
		Else
			ButtonOnly(bControlable, VGPList, oMQTT, bToggle, existingButtonStatusGraphics)
		End If


	End Sub

	''' <summary>
	''' Maps each pair value used by the ref's topics to the image of an existing non-range graphic
	''' at that value. The first graphic found per value wins, and values without one are absent.
	''' </summary>
	Private Function GetExistingButtonGraphics(iRef As Integer) As Dictionary(Of Integer, String)

		Dim dict = New Dictionary(Of Integer, String)
		Dim SGs As List(Of Devices.StatusGraphic) = hs.GetStatusGraphicsByRef(iRef)

		Dim aTopics As String() = MQTTReceiveRefDictionary(iRef)

		For Each topic As String In aTopics
			If topic = "" Then
				Continue For
			End If

			Dim oMQTT = New MqttReport()
			If MQTTReceiveDictionary.TryGetValue(topic, oMQTT) Then

				For Each oPair In oMQTT.GetVGP.Values
					Dim vgpValue As Double = oPair.HSValue
					For Each g In SGs
						If Not g.IsRange AndAlso g.Value = vgpValue AndAlso Not dict.ContainsKey(oPair.HSValue) Then
							dict.Add(oPair.HSValue, g.Graphic)
						End If
					Next
				Next
			End If
		Next

		Return dict
	End Function

	''' <summary>
	''' Range graphics are keyed by their minimum; Dictionary.Add throws ArgumentException if two of
	''' them share one.
	''' </summary>
	Private Function GetExistingRangeGraphics(iRef As Integer) As Dictionary(Of Double, String)

		Dim dict = New Dictionary(Of Double, String)
		Dim SGs As List(Of Devices.StatusGraphic) = hs.GetStatusGraphicsByRef(iRef)

		For Each g In SGs
			If g.IsRange Then
				dict.Add(g.RangeMin, g.Graphic)
			End If
		Next

		Return dict
	End Function

	' Builds a slider (must be 0 and 1 payloads)
	Public Sub ButtonOnly(bControlable As Boolean, VGPList As Dictionary(Of String, VGPItem), oMQTT As MqttReport, bToggle As Boolean, sgList As Dictionary(Of Integer, String))

		Dim bConfigure As Boolean = True
		Dim whichPair As String = ""
		Dim hsValue As Integer
		Dim hsStatus As String
		Dim sFound As Boolean = False

		' The target ref comes from the report, not from the caller.
		Dim iref As Integer = oMQTT.Ref
		oMQTT.StorePayload = 0

		' Example: an empty list with payload "100" yields the pairs "0"→0 and "100"→1. The second
		' pair is added only when VgpMax exceeds 1.
		If VGPList.Count = 0 Then
			' No Values used on the HomeSeer device, so apply a default set.
			Dim VGP1 As New VGPItem
			Dim VGPPairs As String()
			Dim sPayload As String = oMQTT.Payload
			Select Case sPayload
				Case "0", "1"
					VGPPairs = {"0", "1"}
				Case "100"
					VGPPairs = {"0", "100"}
				Case ""
					VGPPairs = {"Off", "On"}
				Case Else
					VGPPairs = GetPairs(sPayload)
			End Select
			VGP1.MQTTKey = VGPPairs(0)
			VGP1.HSValue = 0
			oMQTT.AddVGP(VGP1)
			If oMQTT.VgpMax > 1 Then
				VGP1.MQTTKey = VGPPairs(1)
				VGP1.HSValue = 1
				oMQTT.AddVGP(VGP1)
			End If
		Else
			'Push all the VGplist into the oMQTT device check.
			For Each whichPair In VGPList.Keys
				With VGPList.Item(whichPair)
					hsValue = .HSValue
					hsStatus = .HSStatus
					If hsStatus = "" Then
						hsStatus = .MQTTKey
					End If
				End With

				' Looks for an on word mapped to value 0, which marks reversed values. ToUpper
				' makes the match case-insensitive, and Exit For leaves whichPair on that key for
				' GetPairs below.
				Select Case hsStatus.ToUpper
					Case "ON", "OPEN", "ARMED", "ONLINE", "TRUE", "ACTIVE"		'On values
						If hsValue = 0 Then
							sFound = True
							Exit For
						End If
				End Select
			Next

			Dim VGP1 As New VGPItem
			If sFound Then
				' A reversed configuration is replaced by fresh pairs at 0 and 1 with empty texts,
				' so the labels fall back to the MQTT keys further down.
				Dim VGPPairs As String() = GetPairs(whichPair)
				VGP1.MQTTKey = VGPPairs(0)
				VGP1.HSValue = 0
				VGP1.HSStatus = ""
				VGP1.HSControl = ""

				If bToggle Then
					VGP1.HSControl = "Toggle"
				End If

				oMQTT.AddVGP(VGP1)
				If oMQTT.VgpMax > 1 Then
					VGP1.MQTTKey = VGPPairs(1)
					VGP1.HSValue = 1
					If bToggle AndAlso VGP1.HSControl = "" Then
						VGP1.HSControl = "Toggle"
					End If
					oMQTT.AddVGP(VGP1)
				End If
			Else
				' Otherwise each configured pair is copied as is, with the dictionary key as its
				' MQTT key. Toggles get "Toggle" wherever no control text is set.
				For Each vPair In VGPList
					Dim VGP1b As New VGPItem
					VGP1b.MQTTKey = vPair.Key
					VGP1b.HSValue = vPair.Value.HSValue
					VGP1b.HSStatus = vPair.Value.HSStatus
					VGP1b.HSControl = vPair.Value.HSControl

					If bToggle AndAlso VGP1b.HSControl = "" Then VGP1b.HSControl = "Toggle"

					oMQTT.AddVGP(VGP1b)
				Next
			End If

		End If

		Dim sImgFolder As String = "images/HomeSeer/status/"
		Dim aTopics = GetTopicsForDevice(iref)

		Dim toggleCtrlAdded = False
		' Get the "off" graphic and label, used if there is no suitable existing graphic, or no label defined in config
		Dim sgOff = hs.GetStatusGraphicForValue(iref, 0)

		'Always have to clear the graphics and controls as the value can change and graphics can change depending on action.
		For Each vPair In oMQTT.GetVGP
			Dim sc1 As New StatusControl(EControlType.Button)
			Dim iHSValue As Integer = vPair.Value.HSValue
			Dim parts = GetGraphic(vPair.Key)
			'Generate the graphic 
			Dim sgGraphic As String
			' Values are sorted into off (0, -2, SERIALCLOSE), on (1, -3, SERIALOPEN) or dim. The
			' off and on images come from GetGraphic of the pair's key.
			If iHSValue = 0 OrElse iHSValue = -2 OrElse iHSValue = SERIALCLOSE Then
				sgGraphic = parts(0)
				sc1.ControlUse = EControlUse.Off
			ElseIf iHSValue = 1 OrElse iHSValue = -3 OrElse iHSValue = SERIALOPEN Then
				sgGraphic = parts(1)
				sc1.ControlUse = EControlUse.On
			Else
				' Subtraction binds tighter than &, so value 5 gives "dim-" & 4 & "0.gif", which
				' is dim-40.gif.
				sgGraphic = "dim-" & iHSValue - 1 & "0.gif"
				sc1.ControlUse = EControlUse.Dim
			End If
			sc1.IsRange = False
			sc1.TargetValue = vPair.Value.HSValue
			If vPair.Value.HSControl <> "" Then
				sc1.Label = vPair.Value.HSControl
			Else
				sc1.Label = vPair.Value.MQTTKey
			End If

			If bControlable Then
				' A toggle gets only the first control, while a button gets one per pair. Nothing
				' is added when the device is not controllable.
				If bToggle AndAlso toggleCtrlAdded Then
					' Do not add this additional status control for a toggle
				Else
					hs.AddStatusControlToFeature(iref, sc1)
					toggleCtrlAdded = True
				End If
			End If

			'append the user label.
			Dim sFullGraphic = sImgFolder & sgGraphic
			' When the device already had a graphic at this value, its stored path replaces the
			' default image as is, without the folder prefix.
			For Each dictPair In sgList
				If dictPair.Key = iHSValue Then
					sFullGraphic = dictPair.Value
					Exit For
				End If
			Next

			Dim templabel As String
			If vPair.Value.HSStatus = "" Then
				templabel = vPair.Value.MQTTKey
			Else
				templabel = vPair.Value.HSStatus
			End If


			' Each pair gets one graphic at its control's value, whether or not the control itself
			' was added.
			Dim sg As New StatusGraphic(sFullGraphic, sc1.TargetValue, templabel)
			hs.AddStatusGraphicToFeature(iref, sg)
		Next

	End Sub

	''' <summary>
	''' Brackets the scan: it pushes a marker, resets MQTTReceiveDictionaryLock, and sets it again
	''' only after the scan. Any exception during enumeration is swallowed, and the topics gathered
	''' so far are returned.
	''' </summary>
	Public Function GetTopicsForDevice(iRef As Integer) As List(Of String)
		Dim listTopics As New List(Of String)
		' Hold on to this code lock for now
		gReceiveProtected.Push(-35)
		MQTTReceiveDictionaryLock.Reset()

		Try
			For Each MqttPair As KeyValuePair(Of String, MqttReport) In MQTTReceiveDictionary
				Dim oMQTT As MqttReport = MqttPair.Value
				If oMQTT.Ref = iRef Then
					listTopics.Add(MqttPair.Key)
				End If
			Next
		Catch
		End Try

		gReceiveProtected2 = -35
		If gReceiveProtected.Count > 0 Then
			gReceiveProtected.Pop()
		End If
		MQTTReceiveDictionaryLock.Set()

		Return listTopics
	End Function

	Public Sub SignType(iRef As Integer, oMQTT As MqttReport)
		' The three fixed values 0, 1 and 2 become buttons labelled Off, Row1 and Row2.
		Dim sMQTTValues() As String = {"Off", "Row1", "Row2"}
		Dim sLabels() As String = {"Off", "On", "On"}
		Dim sImgFolder As String = "images/HomeSeer/status/"
		Dim sImageFile As String
		hs.ClearStatusGraphicsByRef(iRef)
		hs.ClearStatusControlsByRef(iRef)

		oMQTT.StorePayload = 0
		For i As Integer = 0 To sMQTTValues.Length - 1

			Dim sc1 As New StatusControl(EControlType.Button)
			sc1.IsRange = False
			sc1.TargetValue = CDbl(i)
			sc1.Label = sMQTTValues(i)
			If i = 0 Then
				sImageFile = sLabels(0)
				sc1.ControlUse = EControlUse.Off
			Else
				sImageFile = sLabels(1)
				sc1.ControlUse = EControlUse.On
			End If
			sc1.ControlUse = EControlUse.NotSpecified

			hs.AddStatusControlToFeature(iRef, sc1)

			' The image chosen above is replaced by nostatus.gif and the label by the button's
			' text, so every value shows the same image with its own label.
			Dim sg As New StatusGraphic(sImgFolder & sImageFile, sc1.TargetValue, "")
			sg.Label = sMQTTValues(i)
			sg.Graphic = "/images/HomeSeer/status/nostatus.gif"
			hs.AddStatusGraphicToFeature(iRef, sg)
		Next

		oMQTT.StatusType = StatusTypes.Sign
	End Sub


End Module
