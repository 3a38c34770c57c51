' Keeps HomeSeer features in step with an Abode security account. It logs in over the REST API,
' reads the panel and the device list, and creates HomeSeer features keyed in
' MQTTReceiveDictionary as "Abode/<id>:<feature>". It then follows the socket.io event stream over
' a WebSocket. The constructor starts newTimer, whose handler runs login and then GetState. Login
' connects the socket, and each message goes through wsMessage to ParseEvent, which updates
' features directly or queues device ids and image downloads for eventTimer and cameraTimer to
' handle. The shared `state` structure holds the session token, access token, cookies and socket
' status that DoHttpRequest and connectEventSocket read. Ping, socket-check and refresh timers
' keep the stream alive and log in again when the token is lost, and SendAbodeCommand turns
' HomeSeer control changes into REST calls.
#Region "Imports"
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json
Imports Broadlink.NET
Imports HomeSeer
Imports HomeSeer.PluginSdk.Devices

#End Region

Public Class Abode

#Region "Locals"
	''' <summary>
	''' Base address for every REST request, read from the AbodeURL key of the General section in
	''' the plugin INI file. DoHttpRequest appends the request path to it, but sets the Host header
	''' to a fixed name whatever this value is.
	''' </summary>
	Private ABODE_BASE_URL As String = hs.GetINISetting("General", "AbodeURL", "https://my.goabode.com", MQTT_INI_FILE)
	''' <summary>
	''' Web path prefix put in front of every icon file name whenever a status graphic is added to a
	''' feature.
	''' </summary>
	Private Const sGraphicPath = "/images/HomeSeer/status/"  'Default graphics path
	''' <summary>
	''' Feature suffix used by devices that have a single state feature, giving keys such as
	''' "Abode/ZB^12:event_type". VSPProperties treats this suffix specially and names such a
	''' feature after the device alone.
	''' </summary>
	Private Const EVENT_TYPE As String = "event_type"
	''' <summary>
	''' Dictionary key of the panel's area 1 mode feature, built by CreateHSPanelDevices as
	''' "Abode/Panel" plus ":" plus "Area1 Mode". ParseEvent writes gateway mode changes and keypad
	''' or key fob events to it, so the text must match that feature name exactly.
	''' </summary>
	Private Const PANEL_MODE_TOPIC As String = "Abode/Panel:Area1 Mode"
	''' <summary>
	''' Value that every newly created feature's Misc field is ANDed with, right after the report is
	''' added to the dictionary.
	''' </summary>
	Private UPDATELASTCHANGE As String = CStr(61439L)

	''' <summary>
	''' Fault texts by position. UpdateHSFault appends entry i for each flag that is set, and
	''' AddFaults gives entry i the value 2^(i-1), so entries 1 to 7 match values 1, 2, 4 up to 64.
	''' Entry 0 is the text for no faults and value 0.
	''' </summary>
	Private arrFault() As String = {
		"No Faults",
		"low_battery",
		"tempered",
		"supervision",
		"out_of_order",
		"no_response",
		"jammed",
		"zwave_fault"
	}

	''' <summary>
	''' Sent as the mfa_code field of the login body. Unlike the user name and password, it is
	''' inserted without JSON escaping.
	''' </summary>
	Private sMfa_code As String = ""

	''' <summary>
	''' Every timer is created stopped in New, and each Elapsed event is handled in the Timers
	''' region. System.Timers raises those events on thread pool threads, so handlers can run
	''' alongside the socket callbacks.
	''' </summary>
	Private WithEvents socketTimer As System.Timers.Timer
	Private WithEvents refreshTimer As System.Timers.Timer
	Private WithEvents pingTimer As System.Timers.Timer
	Private WithEvents eventTimer As System.Timers.Timer
	Private WithEvents panelTimer As System.Timers.Timer
	Private WithEvents cameraTimer As System.Timers.Timer
	Private WithEvents exitTimer As System.Timers.Timer
	Private WithEvents entryTimer As System.Timers.Timer
	Private WithEvents newTimer As System.Timers.Timer
	Private WithEvents motionTimer As System.Timers.Timer

	''' <summary>
	''' WebSocket wrapper. connectEventSocket replaces it with a new instance on every call, and
	''' TerminateEventSocket, sendPing and sendPong always act on the latest one.
	''' </summary>
	Private oNetwork As HttpURL
	''' <summary>
	''' Device array from the last successful ParseDevices. CreateHSDevices iterates it.
	''' </summary>
	Private oAbodeDevices() As AbodeDevice
	''' <summary>
	''' Panel read by the last ParsePanel or by a panel fault check. CountdownExit reads its area
	''' mode delays, so it has to be filled before the first arming event arrives.
	''' </summary>
	Private oAbodePanel As AbodePanel
	''' <summary>
	''' Checked by checkSocketTimeout, restartEventSocket, sendPing and sendPong so they stop acting
	''' while Shutdown runs. Only Shutdown sets it.
	''' </summary>
	Private bShutdown As Boolean = False
	''' <summary>
	''' Re-entry guard for Refresh, which can be entered from the refresh timer and from the
	''' socket's "Not Authorized" path. Shutdown clears it to end a running retry loop.
	''' </summary>
	Private bRefreshActive As Boolean
	''' <summary>
	''' Ends the retry loop in login. Shutdown sets it, and only a login that receives a token
	''' clears it.
	''' </summary>
	Private bLoginAbort As Boolean = False
	Private oDevices As AbodeDevices
	''' <summary>
	''' Device ids taken from device update events, waiting for eventTimer to fetch them. Each id is
	''' held once. ParseEvent and eventTimer_Elapsed lock the list before touching it.
	''' </summary>
	Private PendingEventList As New List(Of String)
	''' <summary>
	''' Image and video captures waiting for cameraTimer. The queue is locked both when ParseEvent
	''' enqueues and when DownloadImage dequeues.
	''' </summary>
	Private imageQueue As New Queue(Of Abode.ImageInfo)

	''' <summary>
	''' Refs of the panel's Exit Timer and Entry Timer features. CreateHSPanelDevices sets them, and
	''' the countdown methods read and write the feature values through them.
	''' </summary>
	Private iExitTimerRef As Integer
	Private iEntryTimerRef As Integer
	''' <summary>
	''' Source key of the panel mode feature the user last commanded through SendAbodeCommand.
	''' ParseEvent copies each gateway mode change onto that feature as well.
	''' </summary>
	Private sLastModeCommandTopic As String = ""
	''' <summary>
	''' Ref of the panel Connection feature. receivePong writes 0 to it on each pong. It stays -1
	''' until the constructor lookup or CreateHSPanelDevices finds the feature.
	''' </summary>
	Private iHeartbeatRef As Integer
	''' <summary>
	''' Refs of motion features that were set to 1 and are waiting for motionTimer to set them back
	''' to 0. The list is locked on every access.
	''' </summary>
	Private motionList As New List(Of Integer)
	''' <summary>
	''' Session data shared by the REST and socket code: login token, access token and expiry,
	''' cookies, uuid, and the socket's status and timing.
	''' </summary>
	Private state As New StateInfo
	Private user As New UserInfo
#End Region


#Region "Public Methods"

	''' <summary>
	''' Creates every timer stopped, with its interval and repeat mode, and looks up the heartbeat
	''' feature. Only newTimer is started, with a 100 ms delay, so login and the first state read
	''' run on a timer thread instead of blocking the constructor.
	''' </summary>
	Public Sub New()
		state.webSocketConnectAttempt = False

		pingTimer = New System.Timers.Timer
		With pingTimer
			.Stop()
			' Ping interval before the server says otherwise. When the socket.io open packet
			' arrives, wsMessage replaces it with the server's pingInterval.
			.Interval = 25000
			.AutoReset = False
		End With

		refreshTimer = New System.Timers.Timer
		With refreshTimer
			.Stop()
			' One-shot delay of 5 s before Refresh. restartEventSocket restarts it, so a burst of
			' restarts produces a single Refresh.
			.Interval = 5000
			.AutoReset = False
		End With

		socketTimer = New System.Timers.Timer
		With socketTimer
			.Stop()
			' Repeating socket health check, every 2 minutes at first. When the open packet
			' arrives, wsMessage changes it to twice the server's pingTimeout.
			.Interval = 120000
			.AutoReset = True
		End With

		cameraTimer = New System.Timers.Timer
		With cameraTimer
			.Stop()
			' One-shot 10 ms delay. ParseEvent starts it after queueing a capture, so the download
			' and file work run on a timer thread instead of the socket thread.
			.Interval = 10
			.AutoReset = False
		End With

		exitTimer = New System.Timers.Timer
		With exitTimer
			.Stop()
			' Exit and entry countdowns tick once per second and stop themselves when the feature
			' value reaches 0.
			.Interval = 1000
			.AutoReset = True
		End With

		entryTimer = New System.Timers.Timer
		With entryTimer
			.Stop()
			.Interval = 1000
			.AutoReset = True
		End With

		motionTimer = New System.Timers.Timer
		With motionTimer
			.Stop()
			' Motion features drop back to 0 10 s after the last motion report. Each report stops
			' and restarts this timer, so the 10 s always count from the latest motion.
			.Interval = 10000
			.AutoReset = False
		End With

		eventTimer = New System.Timers.Timer
		With eventTimer
			.Stop()
			' One-shot 1 s window that gathers device update ids before they are fetched together.
			.Interval = 1000
			.AutoReset = False
		End With

		panelTimer = New System.Timers.Timer
		With panelTimer
			.Stop()
			' One-shot 60 s delay. A gateway mode event starts it, and when it fires the panel is
			' read again.
			.Interval = 60000
			.AutoReset = False
		End With

		Dim rptValue As New MqttReport
		' Uses the Connection feature if it already exists from an earlier run. Otherwise
		' CreateHSPanelDevices sets the ref when it creates the feature.
		iHeartbeatRef = -1
		If MQTTReceiveDictionary.TryGetValue("Abode/Panel:Connection", rptValue) Then
			iHeartbeatRef = rptValue.Ref
		End If

		newTimer = New System.Timers.Timer
		With newTimer
			.Stop()
			.Interval = 100
			.AutoReset = False
			.Start()
		End With
		hsWritelog("branelorMQTT Debug", "Abode New object created")
	End Sub

	''' <summary>
	''' Sets the stop flags before closing the socket, so the close and error callbacks and the
	''' socket check do not reconnect, then stops the timers and the network object. Any exception
	''' is swallowed so that shutdown always completes.
	''' </summary>
	Public Sub Shutdown()
		Try
			bRefreshActive = False
			bLoginAbort = True
			bShutdown = True			'So we don't try to connect the event socket again.
			hsWritelog("branelorMQTT Debug", "Abode Shutdown")
			TerminateEventSocket()
			socketTimer.Stop()
			cameraTimer.Stop()
			pingTimer.Stop()
			refreshTimer.Stop()
			eventTimer.Stop()
			entryTimer.Stop()
			exitTimer.Stop()
			panelTimer.Stop()

			If Not IsNothing(oNetwork) Then
				oNetwork.Shutdown()
			End If
		Catch ex As Exception
		End Try
		' Puts bShutdown back to False once teardown has finished. From then on, only gShutdown
		' stops the socket checks, pings and pongs.
		bShutdown = False
	End Sub


#End Region

#Region "Private Methods"

	''' <summary>
	''' Creates the device uuid that is sent in the login body and as a socket header, and clears
	''' the stored cookies. login calls it only while the uuid is empty, so the same uuid is reused
	''' on every retry.
	''' </summary>
	Private Sub Initialize()
		state.uuid = System.Guid.NewGuid().ToString()
		state.cookies = ""
	End Sub

	''' <summary>
	''' Exchanges the login token for an access token, which every other REST call sends as a Bearer
	''' header. DoHttpRequest marks failures with a "~" prefix. On success the expiry is now plus
	''' Expires_in seconds, so 3600 at 10:00:00 gives 11:00:00. On failure the previous access token
	''' stays, and ValidateSession depends on that to report no change.
	''' </summary>
	Private Sub GetAccessToken()
		Dim sResponse As String = DoHttpRequest("GET", "/api/auth2/claims", Nothing)
		If Not sResponse.StartsWith("~") Then
			Dim oToken As AbodeToken = ToClass(Of AbodeToken)(sResponse, Nothing)
			state.expires = DateAdd(DateInterval.Second, oToken.Expires_in, Now)
			state.access_token = oToken.Access_token
			hsWritelog("branelorMQTT Debug", "Abode GetAccessToken success, token expires " & oToken.Expires_in.ToString & " in minutes " & state.expires.ToString)
		Else
			hsWritelog("branelorMQTT Debug", "Abode GetAccessToken Failure " & sResponse)
		End If
	End Sub

	''' <summary>
	''' Stores the session token from the login reply. DoHttpRequest sends it as the ABODE-API-KEY
	''' header, so an empty token means later requests carry no API key.
	''' </summary>
	Private Sub ParseLogin(ByVal sReply As String)
		state.token = GetJSONItem("token", sReply)
		If state.token = "" Then
			hsWritelog("branelorMQTT Debug", "ParseLogin could not find token")
		End If
	End Sub

	Private Function GetPanel() As String
		Return DoHttpRequest("GET", "/api/v1/panel", Nothing)
	End Function

	''' <summary>
	''' Deserializes the panel and rebuilds or refreshes all panel features from it. A reply
	''' starting with "~" is a request failure and leaves oAbodePanel as it was.
	''' </summary>
	Private Sub ParsePanel(ByVal sPanel As String)
		If sPanel.StartsWith("~") Then
			hsWritelog("branelorMQTT Debug", "Unable to parse Panel " & sPanel)
			Return
		End If

		hsWritelog("branelorMQTT Debug", "Abode Panel " & sPanel)
		oAbodePanel = ToClass(Of AbodePanel)(sPanel, Nothing)

		CreateHSPanelDevices(oAbodePanel)

	End Sub

	Private Function GetUser() As String
		Return DoHttpRequest("GET", "/api/v1/user", Nothing)
	End Function

	''' <summary>
	''' Keeps only the user id, plan and MFA flag from the user reply. Parse errors are logged and
	''' swallowed, which leaves the earlier values in place.
	''' </summary>
	Private Sub ParseUser(ByVal sUser As String)
		If sUser.StartsWith("~") Then
			hsWritelog("branelorMQTT Debug", "Unable to Parse User " & sUser)
			Return
		End If
		Try
			hsWritelog("branelorMQTT Debug", "Abode User " & sUser)
			Dim oLogin As AbodeLogin = ToClass(Of AbodeLogin)(sUser, Nothing)
			user.id = oLogin.User.Id
			user.plan = oLogin.User.Plan
			user.mfa_enabled = oLogin.User.Mfa_enabled
		Catch ex As Exception
			hsWritelogEx("branelorMQTT Debug", "ParseUser", ex)
		End Try
	End Sub

	''' <summary>
	''' The device list comes back as a bare JSON array, so it is wrapped as an object before
	''' deserializing: "[{..},{..}]" becomes "{"Devices":[{..},{..}]}". It then creates missing
	''' features or refreshes existing ones for every device.
	''' </summary>
	Private Sub ParseDevices(ByVal sReply As String)
		If sReply.StartsWith("~") Then
			hsWritelog("branelorMQTT Debug", "Unable to Parse Devices " & sReply)
			Return
		End If
		Try
			hsWritelog("branelorMQTT Debug", "Abode Devices " & sReply)
			oDevices = ToClass(Of AbodeDevices)("{""Devices"":" & sReply & "}", Nothing)
			oAbodeDevices = oDevices.Devices
			CreateHSDevices()
		Catch ex As Exception
			hsWritelogEx("branelorMQTT Debug", "ParseDevices", ex)
		End Try

	End Sub

	Private Function GetDevices() As String
		Return DoHttpRequest("GET", "/api/v1/devices", Nothing)
	End Function

	''' <summary>
	''' Refreshes the features of devices in a reply using the same wrapping as ParseDevices. It
	''' never creates features, so a device that has no feature yet is skipped. Keys replace ":" in
	''' the id with "^": id "ZB:12" looks up "Abode/ZB^12:event_type".
	''' </summary>
	Private Sub ParseDevice(ByVal sReply As String)
		If sReply.StartsWith("~") Then
			hsWritelog("branelorMQTT Debug", "Unable to Parse Device " & sReply)
			Return
		End If
		Try
			Dim oDevs As AbodeDevices = ToClass(Of AbodeDevices)("{""Devices"":" & sReply & "}", Nothing)
			Dim oDevices() As AbodeDevice = oDevs.Devices

			For Each oDevice As AbodeDevice In oDevices
				Dim rptValue As New MqttReport
				Dim sDevice As String = "Abode/" & oDevice.Id.Replace(":", "^")
				Select Case oDevice.Type
					' Single-state types share one event_type feature. For Motion Sensor,
					' UpdateHSDevice sets the value to 1 and restarts the reset timer.
					Case "Contact Sensor",
						 "Remote Controller",
						 "Panic Button",
						 "Occupancy",
						 "Smoke Detector",
						 "Water Sensor",
						 "Door Contact",
						 "Siren",
						 "Keypad",
						 "Status Display",
						 "Motion Sensor",
						 "GLASS"
						Dim sName As String = sDevice & ":" & EVENT_TYPE
						If MQTTReceiveDictionary.TryGetValue(sName, rptValue) Then
							UpdateHSDevice(oDevice, rptValue)
						End If

					' Multi-feature types try each feature key in turn, and each feature found is
					' refreshed separately from the same device data.
					Case "Abode Cam 2"
						Dim arrFeatures() As String = {"snapshot", "privacy"}
						For Each sFeature As String In arrFeatures
							Dim sName As String = sDevice & ":" & sFeature
							If MQTTReceiveDictionary.TryGetValue(sName, rptValue) Then
								UpdateHSDevice(oDevice, rptValue)
							End If
						Next

					Case "LM"
						Dim arrFeatures() As String = {"temperature", "lux", "humidity"}
						For Each sFeature As String In arrFeatures
							Dim sName As String = sDevice & ":" & sFeature
							If MQTTReceiveDictionary.TryGetValue(sName, rptValue) Then
								UpdateHSDevice(oDevice, rptValue)
							End If
						Next

					Case "Light Bulb"
						Dim arrFeatures() As String = {"switch", "hue", "saturation", "brightness", "color_temp"}
						For Each sFeature As String In arrFeatures
							Dim sName As String = sDevice & ":" & sFeature
							If MQTTReceiveDictionary.TryGetValue(sName, rptValue) Then
								UpdateHSDevice(oDevice, rptValue)
							End If
						Next

					Case "Door Lock"
						Dim arrFeatures() As String = {"open"}
						For Each sFeature As String In arrFeatures
							Dim sName As String = sDevice & ":" & sFeature
							If MQTTReceiveDictionary.TryGetValue(sName, rptValue) Then
								UpdateHSDevice(oDevice, rptValue)
							End If
						Next

					Case "Secure Barrier"
						Dim arrFeatures() As String = {"barrier"}
						For Each sFeature As String In arrFeatures
							Dim sName As String = sDevice & ":" & sFeature
							If MQTTReceiveDictionary.TryGetValue(sName, rptValue) Then
								UpdateHSDevice(oDevice, rptValue)
							End If
						Next
				End Select
			Next

		Catch ex As Exception
			hsWritelogEx("branelorMQTT Debug", "ParseDevices", ex)
		End Try
	End Sub

	''' <summary>
	''' Fetches one device by its raw id, colons included. It logs the reply of the first request
	''' and returns the reply of a second, identical request.
	''' </summary>
	Private Function GetDevice(ByVal sDeviceId As String) As String
		Dim sDevice As String = DoHttpRequest("GET", "/api/v1/devices/" & sDeviceId, Nothing)
		hsWritelog("branelorMQTT Debug", "GetDevice " & sDeviceId & "=" & sDevice)
		Return DoHttpRequest("GET", "/api/v1/devices/" & sDeviceId, Nothing)
	End Function

	''' <summary>
	''' Returns True only when GetAccessToken stored a token different from the one held before. A
	''' failed request leaves the token unchanged, so it returns False, and so does a new token
	''' equal to the old one.
	''' </summary>
	Private Function ValidateSession() As Boolean  'Used after Login when access token is issued.
		Dim sToken As String = state.access_token
		GetAccessToken()
		hsWritelog("branelorMQTT Debug", "Abode ValidateSession token changed " & (state.access_token <> sToken).ToString)
		Return (state.access_token <> sToken)
	End Function

	Private Sub Unschedule()
		'  Nothing for now.
	End Sub

	''' <summary>
	''' Clears both tokens so DoHttpRequest sends no API key or Bearer header. The cookies and the
	''' uuid are kept.
	''' </summary>
	Private Sub StateClear()
		state.token = ""
		state.access_token = ""
	End Sub

	Private Sub ClearLoginState()
		StateClear()
		Unschedule()
	End Sub

	Private Function GetDataValue(ByVal sKey As String) As String
		Dim sResponse As String = GetUser()
		Dim ok As Boolean = (user.id <> "")
		If Not ok Then
			If state.token <> "" Then
				ClearLoginState()
			End If
		Else
			ParseUser(sResponse)
			GetAccessToken()
		End If
		Return ok
	End Function

	''' <summary>
	''' Posts a logout only when a session token exists and a fresh access token can still be
	''' obtained. The local login state is cleared in either case.
	''' </summary>
	Private Sub logout()
		If ((state.token <> "") AndAlso ValidateSession()) Then
			Dim sResult As String = DoHttpRequest("POST", "/api/v1/logout", Nothing)
			hsWritelog("branelorMQTT Debug", "Abode Logout")
			TerminateEventSocket()
		Else
		End If
		ClearLoginState()
	End Sub

	''' <summary>
	''' bRefreshActive blocks re-entry from the refresh timer and from the socket error path. A new
	''' access token reloads the panel and reconnects the socket if it is down; without one it logs
	''' in again, retrying every five seconds. Shutdown clears the flag to end the loop.
	''' </summary>
	Private Sub Refresh()
		If bRefreshActive Then Return
		bRefreshActive = True

		' Either gShutdown or a cleared bRefreshActive ends the loop after the current pass.
		While Not gShutdown And bRefreshActive

			' ValidateSession fetches a new access token with the existing session. A new token
			' means the session is still valid, and only the panel and the socket need restoring.
			If ValidateSession() Then
				ParsePanel(GetPanel())
				If Not state.webSocketConnected Then
					connectEventSocket()
				End If
				Exit While
			End If
			' No new access token: the session itself has gone, so log in again (which connects
			' the socket too).
			ClearLoginState()
			login()
			If state.access_token <> "" Then
				ParsePanel(GetPanel())
				Exit While
			End If

			' Blocks whichever thread called Refresh, the refresh timer's or the socket
			' callback's, for 5 s before the next attempt.
			Threading.Thread.Sleep(5000)
		End While

		bRefreshActive = False
	End Sub

	''' <summary>
	''' Posts the credentials until a token arrives, the server asks for MFA, or shutdown or
	''' bLoginAbort stops the loop. It retries every 5 s with no limit on attempts. When it returns
	''' with no token, the caller carries on without an access token.
	''' </summary>
	Private Sub login()
		Dim iLoginFailure As Integer = 0
		While (Not gShutdown And Not bLoginAbort)
			If state.uuid = "" Then
				Initialize()
			End If

			' Builds the login JSON by hand. The user name and password go through JsonEscape so
			' quotes and backslashes in them cannot break the body. Example:
			' {"id":"a@b","password":"p\"w","mfa_code":"","uuid":"<guid>","remember_me":1}.
			Dim oJson As New StringBuilder
			oJson.Append("{")
			oJson.Append("""id"":""")
			oJson.Append(JsonEscape(gAbodeUsername))
			oJson.Append("""")
			oJson.Append(",")
			oJson.Append("""password"":""")
			oJson.Append(JsonEscape(gAbodePassword))
			oJson.Append("""")
			oJson.Append(",")
			oJson.Append("""mfa_code"":""")
			oJson.Append(sMfa_code)
			oJson.Append("""")
			oJson.Append(",")
			oJson.Append("""uuid"":""")
			oJson.Append(state.uuid)
			oJson.Append("""")
			oJson.Append(",")
			oJson.Append("""remember_me"":1}")
			Dim sHttpBody As String = oJson.ToString
			oJson = Nothing

			hsWritelog("branelorMQTT Debug", "Abode Login")

			Dim sReply As String = DoHttpRequest("POST", "/api/auth2/login", sHttpBody)
			' A reply carrying mfa_type is an MFA challenge. It holds no token, so the method logs
			' what is required and returns without retrying.
			Dim sMfaType As String = GetJSONItem("mfa_type", sReply)
			If sMfaType <> "" Then
				user.mfa_enabled = "1"
				Console.WriteLine(gAbodeUsername & " is logged in and requires " & sMfaType & " Multi-Factor Authentication")
				hsWritelog(PLUGIN_NAME, gAbodeUsername & " is logged in and requires " & sMfaType & " Multi-Factor Authentication")
				Return
			End If
			' Order matters here. The session token must be stored before GetAccessToken, which
			' sends it as the API key header. The socket connects last, because it reads the
			' SESSION cookie that those replies stored.
			If sReply.Contains("token") Then
				hsWritelog("branelorMQTT Debug", "Abode Login Token delivered")
				ParseLogin(sReply)
				GetAccessToken() 'Establish Access Token.  Required for All REST calls.
				connectEventSocket()
				bLoginAbort = False
				Return
			End If
			iLoginFailure += 1
			' The counter only limits logging to the first four failures. The loop itself keeps
			' retrying.
			If iLoginFailure < 5 Then
				hsWritelog("branelorMQTT Debug", "Abode Login Faied to deliver a token on attempt " & iLoginFailure.ToString)
			End If
			Threading.Thread.Sleep(5000)
		End While
	End Sub

	''' <summary>
	''' JsonConvert.ToString returns the value as a quoted JSON string, and dropping the first and
	''' last characters leaves just the escaped content. Example: a"b becomes "a\"b", which is
	''' returned as a\"b. Nothing becomes an empty string.
	''' </summary>
	Private Function JsonEscape(ByVal sValue As String) As String
		If sValue Is Nothing Then Return ""
		Dim sQuoted As String = JsonConvert.ToString(sValue)
		Return sQuoted.Substring(1, sQuoted.Length - 2)
	End Function

	''' <summary>
	''' Reads the devices first and then the panel. Exceptions are logged, so a failure in either
	''' step does not reach the timer thread that called it.
	''' </summary>
	Public Sub GetState()
		Try
			Dim sState As String = GetDevices()
			ParseDevices(sState)

			sState = GetPanel()
			ParsePanel(sState)
		Catch ex As Exception
			hsWritelogEx("branelorMQTT Debug", "Abode GetState", ex)
		End Try
	End Sub

	Private Sub storeCookies(ByVal cookies As String)
		state.cookies = cookies
	End Sub

	''' <summary>
	''' Sends one REST call and returns the reply body. For paths ending in .jpg it returns the web
	''' path of the saved image instead. A request failure returns "~" plus the error text, which
	''' every caller tests with StartsWith("~"). A failure while writing a POST or PUT body returns
	''' an empty string instead.
	''' </summary>
	Private Function DoHttpRequest(ByVal method As String, ByVal path As String, Optional ByVal body As String = Nothing) As String
		Dim sPath As String
		' Makes sure the path is joined to the base URL with a slash: "api/v1/panel" becomes
		' "/api/v1/panel". Paths starting with "?" are left as they are.
		If (Not path.StartsWith("/") AndAlso Not path.StartsWith("?")) Then
			sPath = "/" & path
		Else
			sPath = path
		End If

		Dim sError As String = ""
		Dim sReply As String = ""
		Dim sFileName As String = ""
		Dim arrHeader As New List(Of String)

		' Each credential header is added only when its value is present: the login token as the
		' API key, the access token as Bearer, and the last Set-Cookie value as Cookie.
		If state.token <> "" Then arrHeader.Add("ABODE-API-KEY:" & state.token)
		If state.access_token <> "" Then arrHeader.Add("Authorization: Bearer " & state.access_token)
		If state.cookies <> "" Then arrHeader.Add("Cookie:" & state.cookies)
		' These ServicePointManager settings apply to the whole process and are set again on every
		' call. They force TLS 1.2 and turn off Expect: 100-continue, so a body is sent straight
		' after the headers.
		ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
		' The callback accepts a server certificate only when SslPolicyErrors is None.
		ServicePointManager.ServerCertificateValidationCallback = Function(se As Object, cert As X509Certificate, chain As X509Chain, sslerror As SslPolicyErrors) sslerror = SslPolicyErrors.None
		ServicePointManager.Expect100Continue = False

		Dim req As HttpWebRequest = HttpWebRequest.Create(ABODE_BASE_URL & sPath)
		req.Method = method
		' Requests time out after 10 s.
		req.Timeout = 10000
		req.UserAgent = "branelorMQTT"

		For Each sHdr As String In arrHeader
			req.Headers.Add(sHdr)
		Next
		req.Host = "my.goabode.com"

		Dim errText As String = ""
		Dim body64 As String = ""
		Dim res As HttpWebResponse = Nothing  'So we can ensure Close and Dispose later.
		' A body is written only for POST or PUT with a non-null body. The content type depends on
		' the first character: "{" means JSON, anything else is sent as form data.
		If (method = "POST" OrElse method = "PUT") AndAlso body IsNot Nothing Then
			If body.StartsWith("{") Then
				req.ContentType = "application/json"
			Else
				req.ContentType = "application/x-www-form-urlencoded"
			End If
			Dim postBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(body)
			req.ContentLength = postBytes.Length
			Dim os As IO.Stream = Nothing
			Try
				os = req.GetRequestStream()
				os.Write(postBytes, 0, postBytes.Length)

			Catch ex As Exception
				errText = ex.Message
				hsWritelogEx("branelorMQTT Debug", "Abode POST Error", ex)
			Finally
				If os IsNot Nothing Then
					os.Close()
				End If
			End Try
		End If

		If errText = "" Then
			Try
				res = req.GetResponse
				' For image paths the body argument names the target folder instead of a request
				' body. GET "/x/y/123.jpg" with body "cam^1" saves html/<plugin>/cam^1/123.jpg
				' under the HomeSeer path and returns "<plugin>/cam^1/123.jpg", with "/"
				' separators for web use.
				If sPath.EndsWith(".jpg") Then 'Grab image and store in html path so it can appear in web ui.
					Using bReader As New BinaryReader(res.GetResponseStream)
						' Reads exactly the byte count given in the Content-Length header.
						Dim sPictureContents As Byte() = bReader.ReadBytes(CInt(res.ContentLength))
						' InStrRev returns the 1-based position of the last "/", so Substring from
						' that position starts just after it. For "/x/y/123.jpg" that is position
						' 5, giving "123.jpg".
						Dim iPos As Integer = InStrRev(sPath, "/")
						Dim sTargetPath As String = PLUGIN_NAME & slash & body & slash & sPath.Substring(iPos)
						Dim sTargetFilePath As String = gHomeseerPath & slash & "html" & slash & sTargetPath
						' Overwrites any file already at that name. The folder is the one
						' CreateHSDevice makes for each camera.
						My.Computer.FileSystem.WriteAllBytes(sTargetFilePath, sPictureContents, False)
						sReply = sTargetPath.Replace(slash, "/")
					End Using
				Else
					Using sR As StreamReader = New StreamReader(res.GetResponseStream)
						sReply = sR.ReadToEnd
					End Using
				End If
				sReply = sReply

				Try
					' Only the Set-Cookie header of the latest response is kept, and it replaces
					' the earlier cookies. A response without the header leaves the stored cookies
					' unchanged.
					Dim cookies As String = res.Headers("Set-Cookie")

					If cookies IsNot Nothing AndAlso cookies <> "" Then
						storeCookies(cookies)

					End If
				Catch
				End Try
			Catch ex As Exception
				' The inner exception's message is added because the outer one is often generic.
				' The "~" prefix then marks the reply as a failure for callers.
				errText = ex.Message
				If ex.InnerException IsNot Nothing Then
					errText += " " & ex.InnerException.Message
				End If
				sReply = "~" & errText
				hsWritelogEx("branelorMQTT Debug", "Abode REST path " & path, ex)
			Finally
				' The response is closed in Finally so the connection is released on both the
				' success path and the error path.
				If res IsNot Nothing Then
					res.Close()
					res.Dispose()
				End If
			End Try
		End If

		Return sReply
	End Function

	''' <summary>
	''' Opens a new socket.io WebSocket and hands its four callbacks to the HttpURL wrapper. The
	''' SESSION cookie is sent as a header so the socket joins the REST session. Exceptions are
	''' logged, and because webSocketConnected stays False the next socket check tries again.
	''' </summary>
	Private Sub connectEventSocket()
		hsWritelog("branelorMQTT Debug", "Abode ConnectEventSocket cookies present " & (state.cookies <> "").ToString)
		Try
			oNetwork = New HttpURL

			Dim sSession As String = ""
			If state.cookies <> "" Then
				' Pulls the SESSION value out of the cookie string. For "SESSION=abc123; Path=/",
				' InStr gives 1, the value starts at position 9, ";" is at 15, and Substring(8, 6)
				' yields "abc123". If no ";" follows the value, no session header is sent.
				Dim iStart As Integer = InStr(state.cookies, "SESSION=")
				If iStart > 0 Then
					iStart += 8
					Dim iEnd As String = InStr(iStart, state.cookies, ";")
					If iEnd > 0 Then
						sSession = state.cookies.Substring(iStart - 1, iEnd - iStart)
					End If
				End If
			End If

			' Headers are passed as name=value strings. The SESSION value is quoted and appended
			' as a third entry only when one was found.
			Dim arrHeader() As String = {
				"Origin=https://my.goabode.com",
				"uuid=" & state.uuid
			}
			If sSession <> "" Then
				ReDim Preserve arrHeader(2)
				arrHeader(2) = "SESSION=""" & sSession & """"
			End If

			hsWritelog("branelorMQTT Debug", "Abode ConnectEventSocket start header count " & arrHeader.Length.ToString)

			' The socket URL comes from the AbodeWSURL key of the INI file, with a socket.io
			' WebSocket transport URL as the default.
			oNetwork.CreateWebSocket(hs.GetINISetting("General", "AbodeWSURL", "wss://my.goabode.com/socket.io/?EIO=3&transport=websocket", MQTT_INI_FILE),
									 arrHeader,
									 New HttpURL.wsCallback(AddressOf wsMessage),
									 New HttpURL.wsCallbackOpen(AddressOf wsOpen),
									 New HttpURL.wsCallbackClose(AddressOf wsClose),
									 New HttpURL.wsCallbackError(AddressOf wsError)
				)

		Catch ex As Exception
			hsWritelogEx("branelorMQTT Debug", "WebSocket connection to Abode event socket failed", ex)
		End Try
	End Sub

	''' <summary>
	''' Marks the socket as connected and ends the connect attempt. Pings do not begin until the
	''' socket.io connect packet "40" arrives in wsMessage.
	''' </summary>
	Public Sub wsOpen()
		hsWritelog("branelorMQTT Debug", "Abode WebSocket Open")
		Console.WriteLine("WS Open")
		state.webSocketConnected = True
		state.webSocketConnectAttempt = False
	End Sub

	''' <summary>
	''' Marks the socket as down. checkSocketTimeout then reconnects on its next tick.
	''' </summary>
	Public Sub wsClose()
		hsWritelog("branelorMQTT Debug", "Abode WebSocket Close")
		state.webSocketConnected = False
		state.webSocketConnectAttempt = False
	End Sub

	Public Sub wsError()
		hsWritelog("branelorMQTT Debug", "Abode WebSocket Error Attempts " & state.webSocketConnectAttempt.ToString)
		' Marks the socket as down, so the next checkSocketTimeout reconnects instead of checking
		' for a timeout.
		state.webSocketConnected = False
		state.webSocketConnectAttempt += 1  'false becomes 1 as integer
	End Sub

	''' <summary>
	''' Handles socket.io over engine.io framing. The first character is the engine packet type, and
	''' for a message ("4") the second is the socket.io packet type. For example "42[...]" is an
	''' event, and everything after the first two characters goes to ParseEvent.
	''' </summary>
	Public Sub wsMessage(ByVal sData As String)
		Console.WriteLine("WS Receive " & sData)
		hsWritelog("branelorMQTT Debug", "Abode Event " & sData)
		' Every message counts as life on the socket. checkSocketTimeout measures its deadline
		' from this time.
		state.lastMsgReceived = Now
		Select Case sData.Substring(0, 1)
			Case "0"
				' Open packet: the server's sid, pingInterval and pingTimeout, all in
				' milliseconds. The check interval becomes pingTimeout added to itself, so a
				' pingTimeout of 60000 gives a socket check every 120000 ms.
				state.webSocketSid = GetJSONItem("sid", sData)
				state.webSocketPingInterval = CInt(GetJSONItem("pingInterval", sData))
				pingTimer.Interval = state.webSocketPingInterval
				state.webSocketPingTimeout = CInt(GetJSONItem("pingTimeout", sData))
				socketTimer.Interval = state.webSocketPingTimeout + state.webSocketPingTimeout

			Case "1" 'Disconnect 
				restartEventSocket()

			Case "2" 'Ping
				sendPong() 'Respond with a pong

			Case "3" 'Pong
				receivePong()

			Case "4" 'Message
				Select Case sData.Substring(1, 1)
					Case "0" 'Connect
						' Connect: starts the ping cycle, and restarts socketTimer so the next
						' check counts from the connect.
						pingTimer.Start()
						socketTimer.Stop()
						socketTimer.Start()

					Case "1" 'Disconnect
						hsWritelog("branelorMQTT Debug", "Abode WebSocket Disconnected")
					Case "2" 'Event
						ParseEvent(sData.Substring(2))
					Case "4" 'Error
						hsWritelog("branelorMQTT Debug", "Abode WebSocket Error " & sData.Substring(2))
						' An authorization error drops the socket, and Refresh runs on this socket
						' thread to get a new token or log in again.
						If sData.Contains("Not Authorized") Then
							TerminateEventSocket()
							Refresh()
						End If
					Case Else
						hsWritelog("branelorMQTT Debug", "Abode WebSocket Unknown Message " & sData)
				End Select
		End Select
	End Sub

#End Region

#Region "Timers"

	''' <summary>
	''' Runs once, 100 ms after construction. login blocks until a token arrives, an MFA challenge
	''' comes back, or it is aborted, and GetState runs after it in every case.
	''' </summary>
	Private Sub newTimer_Elapsed(Sender As Object, e As Timers.ElapsedEventArgs) Handles newTimer.Elapsed
		login()
		GetState()
	End Sub

	''' <summary>
	''' Reads the panel again 60 s after a gateway mode event, so the mode and fault features catch
	''' up with the panel's settled state.
	''' </summary>
	Private Sub panelTimer_Elapsed(Sender As Object, e As Timers.ElapsedEventArgs) Handles panelTimer.Elapsed
		ParsePanel(GetPanel())
	End Sub

	Private Sub socketTimer_Elapsed(Sender As Object, e As Timers.ElapsedEventArgs) Handles socketTimer.Elapsed
		checkSocketTimeout()
	End Sub

	Private Sub cameraTimer_Elapsed(Sender As Object, e As Timers.ElapsedEventArgs) Handles cameraTimer.Elapsed
		DownloadImage()
	End Sub

	''' <summary>
	''' Passing 0 as the value sends CountdownExit down its once-per-second decrement branch.
	''' </summary>
	Private Sub exitTimer_Elapsed(Sender As Object, e As Timers.ElapsedEventArgs) Handles exitTimer.Elapsed
		CountdownExit("", 0)
	End Sub

	''' <summary>
	''' An empty string sends CountdownEntry down its decrement branch.
	''' </summary>
	Private Sub entryTimer_Elapsed(Sender As Object, e As Timers.ElapsedEventArgs) Handles entryTimer.Elapsed
		CountdownEntry("")
	End Sub
	Private Sub motionTimer_Elapsed(Sender As Object, e As Timers.ElapsedEventArgs) Handles motionTimer.Elapsed
		MotionReset()
	End Sub

	Private Sub pingTimer_Elapsed(Sender As Object, e As Timers.ElapsedEventArgs) Handles pingTimer.Elapsed
		sendPing()
	End Sub

	''' <summary>
	''' The delayed Refresh requested by restartEventSocket.
	''' </summary>
	Private Sub refreshTimer_Elapsed(Sender As Object, e As Timers.ElapsedEventArgs) Handles refreshTimer.Elapsed
		Refresh()
	End Sub

#End Region

#Region "Event Processing"
	''' <summary>
	''' Sets each listed motion feature back to 0, then clears the list. ParseEvent and
	''' UpdateHSDevice add refs under the same lock, so a motion that arrives during the reset waits
	''' and is kept for the next cycle.
	''' </summary>
	Private Sub MotionReset()
		SyncLock motionList
		Try
			hsWritelog("branelorMQTT Debug", "MotionReset List Size=" & motionList.Count.ToJson(False, Nothing))
			For Each Index As Integer In motionList
				hsWritelog("branelorMQTT Debug", "MotionReset to 0 Ref " & Index.ToString)
				hs.UpdateFeatureValueByRef(Index, 0)
			Next
		Catch ex As Exception
			hsWritelogEx("branelorMQTT Debug", "MotionReset ListCount " & motionList.Count.ToString, ex)
		End Try
		motionList.Clear()
		End SyncLock
	End Sub
	''' <summary>
	''' Drains the capture queue. The lock is held only to dequeue, so the HTTP fetch and the file
	''' work run outside it and ParseEvent can keep queueing meanwhile. Each image is fetched
	''' through DoHttpRequest with the camera id as the folder argument.
	''' </summary>
	Private Sub DownloadImage()
		While True
			Dim img As Abode.ImageInfo
			SyncLock imageQueue
				If imageQueue.Count = 0 Then Exit While
				img = imageQueue.Dequeue()
			End SyncLock
			Dim sFile As String = DoHttpRequest("GET", "/" & img.Filepath, img.CameraId)
			If Not sFile.StartsWith("~") Then
				Dim sName As String = "Abode/" & img.CameraId & ":snapshot"
				' DoHttpRequest returned a web-relative path with "/" separators. It is turned
				' back into a file path under the HomeSeer html folder.
				Dim sFilePath As String = gHomeseerPath & slash & "html" & slash & sFile.Replace("/", slash)
				Dim sPluginPath As String = PLUGIN_NAME & slash & img.CameraId & ".jpg"
				Dim sTargetFilePath As String = gHomeseerPath & slash & "html" & slash & sPluginPath

				Dim rptReceive As New MqttReport
				If MQTTReceiveDictionary.TryGetValue(sName, rptReceive) Then
					If gAbodeCamFolder <> "" Then
						'copy to Abode cam folder if specified.
						Dim arrSegments() As String = sFilePath.Split(slash)
						' The second-last path segment is the camera folder and the last is the
						' image file name.
						Dim sFolder As String = arrSegments(arrSegments.Length - 2)
						Dim sFile2 As String = arrSegments(arrSegments.Length - 1)
						If Not System.IO.Directory.Exists(gAbodeCamFolder & slash & sFolder) Then
							System.IO.Directory.CreateDirectory(gAbodeCamFolder & slash & sFolder)
						End If
						If Not System.IO.File.Exists(gAbodeCamFolder & slash & sFolder & slash & sFile2) Then
							System.IO.File.Copy(sFilePath, gAbodeCamFolder & slash & sFolder & slash & sFile2)
						End If
					End If
					'Normally we would update the ref oject, but I want to create a thumbnail of it, so can't. 
					'Thus I'll do it manually, as odd as this may be.
					If System.IO.File.Exists(sTargetFilePath) Then System.IO.File.Delete(sTargetFilePath)
					' Moves the capture to html/<plugin>/<camera id>.jpg, replacing the previous
					' snapshot, and writes a thumbnail beside it as <camera id>x.jpg.
					System.IO.File.Move(sFilePath, sTargetFilePath)
					Dim sThumbTarget As String = Replace(sTargetFilePath, ".jpg", "x.jpg")
					Dim sThumbPlugin As String = Replace(sPluginPath, ".jpg", "x.jpg")
					' The status text is an HTML link to the full image that shows the thumbnail.
					Dim vgp As String = "<a href='" & sPluginPath & "'><img src='" & sThumbPlugin.Replace(slash, "/") & "'></a>"
					MakeThumbnailFile(sTargetFilePath, sThumbTarget)
					With rptReceive
						.Payload = sFile
						.LastDate = Now
						.IsDirty = True
						hs.UpdateFeatureValueStringByRef(.Ref, vgp)
						' The value goes up by one on each capture, for example 4 to 5, so the
						' feature's value changes with every new image.
						hs.UpdateFeatureValueByRef(.Ref, hs.GetPropertyByRef(.Ref, EProperty.Value) + 1)
					End With
				Else
					hsWritelog("branelorMQTT Debug", "Abode DownloadImage could not find Ref for Camera " & img.CameraId)
				End If
			Else
				hsWritelog("branelorMQTT Debug", "Abode DownloadImage " & sFile)
			End If
		End While
	End Sub

	''' <summary>
	''' Runs on every socketTimer tick. It renews the session before the access token expires,
	''' restarts a socket that has gone quiet, and reconnects one that is down.
	''' </summary>
	Private Sub checkSocketTimeout()
		If (gShutdown OrElse bShutdown) Then
			hsWritelog("branelorMQTT Debug", "Abode CheckSocketTimeout Terminate Shutdown=" & gShutdown.ToString & " " & bShutdown.ToString)
			TerminateEventSocket()
			Return
		End If

		'  We have an event socket task that monitors the status of the event socket and restarts it as needed.
		If (DateDiff(DateInterval.Second, Now, state.expires) < 300) Then
			restartEventSocket() 'Access Token is about to expire.
		End If
		hsWritelog("branelorMQTT Debug", "Abode CheckSocketTimeout Connected " & state.webSocketConnected.ToString)
		If state.webSocketConnected Then
			' The deadline is the last message time plus 30 s plus pingTimeout in seconds. With a
			' pingTimeout of 60000 ms, the socket restarts after 90 s with no message.
			Dim nTimeout As Date = DateAdd(DateInterval.Second, 30 + state.webSocketPingTimeout / 1000, state.lastMsgReceived)
			hsWritelog("branelorMQTT Debug", "Abode CheckSocketTimeout TimeoutDate " & nTimeout.ToString)
			If Now > nTimeout Then
				'  The WebSocket should always be returning events and at a minimum ping/pong events
				'  If we timeout on this then our connection to something has been lost.  So let's 
				'  restart out connection to everything. 
				hsWritelog("branelorMQTT Debug", "Abode event socket timeout - Restarting Abode event socket")
				restartEventSocket()
			End If
		Else
			'WebSocket to Abode Portal Event Stream is down. Try reconnecting
			'Appears to be here when the home network goes down, with a number of attempts in a short period of time
			connectEventSocket()
		End If
	End Sub

	''' <summary>
	''' Stops the socket and resets both socket flags. It does nothing when no socket object has
	''' been created yet. A failure to stop is logged rather than thrown, so restart and shutdown
	''' carry on.
	''' </summary>
	Private Sub TerminateEventSocket()
		hsWritelog("branelorMQTT Debug", "Abode TerminateEventSocket - Disconnecting Abode event socket")
		Try
			If Not IsNothing(oNetwork) Then
				oNetwork.StopWebSocket()
				state.webSocketConnected = False
				state.webSocketConnectAttempt = False 'When abandoning connecting event socket stop connection attempt state as well
				hsWritelog("branelorMQTT Debug", "Abode TerminateEventSocket - connection terminated")
			End If
		Catch ex As Exception
			hsWritelogEx("branelorMQTT Debug", "Abode TerminateEventSocket - Disconnect of WebSocket from Abode portal failed", ex)
		End Try
	End Sub

	''' <summary>
	''' Always drops the socket. Unless shutdown is under way, it stops and starts the 5 s refresh
	''' timer so the countdown begins again, and Refresh then renews the token and reconnects.
	''' </summary>
	Private Sub restartEventSocket()
		hsWritelog("branelorMQTT Debug", "Abode RestartEventSocket shutdown=" & gShutdown.ToString & " " & bShutdown.ToString)
		TerminateEventSocket()
		If (gShutdown OrElse bShutdown) Then Return

		refreshTimer.Stop()
		refreshTimer.Start()
	End Sub

	''' <summary>
	''' The engine.io ping is the single character "2". pingTimer is one-shot and is started again
	''' only by a pong or a connect packet, so pings continue only while the server answers. No ping
	''' is sent while gAbodeDisconnect is nonzero.
	''' </summary>
	Private Sub sendPing()
		If (Not gShutdown AndAlso Not bShutdown AndAlso gAbodeDisconnect = 0) Then
			'This seems to be all that is required for a ping.
			oNetwork.wsSendText("2")
		End If
	End Sub

	''' <summary>
	''' Answers a server ping with the engine.io pong "3".
	''' </summary>
	Private Sub sendPong()
		If (Not gShutdown AndAlso Not bShutdown) Then
			'This seems to be all that is required for a pong. 
			oNetwork.wsSendText("3")
		End If
	End Sub

	''' <summary>
	''' Arms the next ping, records the heartbeat time, and sets the Connection feature to 0, which
	''' CreateHSPanelDevices labels "Normal".
	''' </summary>
	Private Sub receivePong()
		pingTimer.Start()
		gAbodeHeartbeatDate = Now
		hs.UpdateFeatureValueByRef(iHeartbeatRef, 0)
	End Sub
	Private Function DevicesToIgnore() As String()
		Return {
			"Iota Cam"
		}
	End Function
	Private Function EventsToIgnore() As String()
		Return {
			"alarm.add",
			"alarm.ignore",
			"alarm.del",
			"nest.refresh.true"
		}
	End Function
	''' <summary>
	''' Timeline events carry a JSON object after the first comma and are handled in full before
	''' returning. All other events are converted, then checked in turn for a mode change, an entry
	''' timer, a device update and an alarm; more than one of these checks can act on the same
	''' event.
	''' </summary>
	Private Sub ParseEvent(ByVal sData As String)
		Dim bTimeline As String = sData.Contains("com.goabode.gateway.timeline")
		If bTimeline Then
			Try
				' For ["t",{"a":1}], the 1-based position of the first comma is 5, and
				' Substring(5, 13 - 5 - 1) gives {"a":1}. It starts just after the comma and
				' leaves out the closing "]".
				Dim iEnd As Integer = InStr(sData, ",")
				Dim oEvent As AbodeEvent = ToClass(Of AbodeEvent)(sData.Substring(iEnd, sData.Length - iEnd - 1), Nothing)
				Dim sDeviceId As String
				Dim sEvent As String = EVENT_TYPE
				' An event with no device id belongs to the panel and is written to the
				' "Abode/Panel:Area1 Mode" feature.
				If oEvent.Device_id = "" Then
					sDeviceId = "Panel"
					sEvent = "Area1 Mode"
				Else
					sDeviceId = oEvent.Device_id
				End If
				' A timeline event for a device removes any pending update for it, so eventTimer
				' does not fetch that device again.
				SyncLock PendingEventList
					If PendingEventList.Contains(sDeviceId) Then
						PendingEventList.Remove(sDeviceId)
					End If
				End SyncLock
				Dim rptValue As New MqttReport
				Dim sDevice As String = "Abode/" & sDeviceId.Replace(":", "^")
				' Image and video captures both queue a download of the event's file path and
				' update the camera's hasFaults feature.
				If oEvent.Event_type = "Image Capture" Then
					Dim img As New ImageInfo
					img.Filepath = oEvent.File_path
					img.CameraId = oEvent.Device_id.Replace(":", "^")
					SyncLock imageQueue
						imageQueue.Enqueue(img)
					End SyncLock
					cameraTimer.Start()
					DoFaultUpdate(oEvent)
				ElseIf oEvent.Event_type = "Video Capture" Then
					Dim img As New ImageInfo
					img.Filepath = oEvent.File_path
					img.CameraId = oEvent.Device_id.Replace(":", "^")
					SyncLock imageQueue
						imageQueue.Enqueue(img)
					End SyncLock
					cameraTimer.Start()
					DoFaultUpdate(oEvent)
				Else
					Select Case oEvent.Device_type
						Case "Panel",
							 "Contact Sensor",
							 "Remote Controller",
							 "Panic Button",
							 "KeyFob",
							 "Occupancy",
							 "Smoke Detector",
							 "Water Sensor",
							 "Door Contact",
							 "Abode Cam 2",
							 "Siren",
							 "Keypad",
							 "Status Display",
							 "GLASS"
							Dim sName As String = sDevice & ":" & sEvent
							If MQTTReceiveDictionary.TryGetValue(sName, rptValue) Then
								With rptValue
									' The payload is the event text with "Gateway " removed and
									' "Opened" shortened to "Open". For example, "Gateway Opened"
									' becomes "Open".
									.Payload = Replace(Replace(oEvent.Event_type, "Gateway ", ""), "Opened", "Open")
									.LastDate = Now
									.IsDirty = True
									'The Status graphic may need to be updated 
									Dim oDict As Dictionary(Of String, VGPItem) = .GetVGP
									' An event type the feature has not seen before becomes a new
									' status entry keyed by the raw event text. The report is
									' saved, and a status graphic is added that reuses the image
									' shown for value 0.
									If Not oDict.ContainsKey(oEvent.Event_type) Then
										.VgpMax = oDict.Count + 1
										.AddVGPNew(oEvent.Event_type, oEvent.Event_type, "")
										SaveReceive(rptValue)
										Dim sgr As HomeSeer.PluginSdk.Devices.StatusGraphic = hs.GetStatusGraphicForValue(rptValue.Ref, 0)
										If sgr IsNot Nothing Then
											hs.AddStatusGraphicToFeature(rptValue.Ref, New HomeSeer.PluginSdk.Devices.StatusGraphic(sgr.Graphic, oDict.Count - 1, oEvent.Event_type))
										End If
									End If
									DoFaultUpdate(oEvent)
								End With
								SetDeviceValueString(rptValue)
								' Keypad and key fob events also set the area 1 mode feature, and
								' the exit countdown is aligned with the new mode text.
								If oEvent.Device_type = "KeyFob" OrElse oEvent.Device_type = "Keypad" Then
									Dim sStatus As New MqttReport
									If MQTTReceiveDictionary.TryGetValue(PANEL_MODE_TOPIC, sStatus) Then
										With sStatus
											.Payload = rptValue.Payload
											.LastDate = Now
											.IsDirty = True
										End With
										SetDeviceValueString(sStatus)
									End If
									CountdownExit(rptValue.Payload, -1)
								ElseIf oEvent.Device_type = "Panel" Then  'The Panel device itself changes to Disarm instantly.  So we look for that here and update the timer to align.
									CountdownExit(rptValue.Payload, -1)
								End If
								Console.WriteLine("ParseEvent " & rptValue.Ref.ToString & " " & rptValue.Payload)
							End If
						' Motion events set the feature to 1 and restart the 10 s reset timer. The
						' ref is listed only once however many events arrive.
						Case "Motion Sensor"
							Dim sName As String = sDevice & ":" & sEvent
							If MQTTReceiveDictionary.TryGetValue(sName, rptValue) Then
								With rptValue
									.Payload = "1"
									.LastDate = Now
									.IsDirty = True
								End With
								DoFaultUpdate(oEvent)
								SetDeviceValueString(rptValue)
								SyncLock motionList
									If Not motionList.Contains(rptValue.Ref) Then motionList.Add(rptValue.Ref)
								End SyncLock
								motionTimer.Stop()
								motionTimer.Start()
							End If
						' These types carry no state in the event itself, so the device is fetched
						' and its features are refreshed from the reply.
						Case "LM"
							ParseDevice(GetDevice(oEvent.Device_id))
						Case "Light Bulb"
							ParseDevice(GetDevice(oEvent.Device_id))
						Case "Door Lock"
							ParseDevice(GetDevice(oEvent.Device_id))
						Case "Secure Barrier"
							ParseDevice(GetDevice(oEvent.Device_id))
						Case Else
							'Might be new device or feature to handle
					End Select
				End If
			Catch ex As Exception
				hsWritelogEx("branelorMQTT Debug", "ParseEvent" & sData, ex)
			End Try
			Return
		End If

		' Turns commas into colons so the event name reads as a key followed by its value. For
		' example ["com.goabode.gateway.mode","away"] becomes ["com.goabode.gateway.mode":"away"],
		' and GetJSONItem returns "away".
		sData = sData.Replace(",", ":")

		Dim sMode As String = GetJSONItem("com.goabode.gateway.mode", sData)
		If sMode <> "" Then
			Dim rptValue As New MqttReport
			Dim sDevice As String = "Abode/Panel"
			Dim sFeature As String = PANEL_MODE_TOPIC
			If MQTTReceiveDictionary.TryGetValue(sFeature, rptValue) Then
				With rptValue
					' "away" maps to "Armed - Away", "home" to "Armed - Home", and anything else
					' to "Disarmed - Standby".
					.Payload = ModeToStatus(sMode)
					.LastDate = Now
					.IsDirty = True
				End With
				SetDeviceValueString(rptValue)
				Console.WriteLine("Gateway Panel Event Mode " & rptValue.Payload)
				'Due to includingTimeStamps and timing, we may be out of sync, so we can examine that here. 
				CountdownExit(rptValue.Payload, -1)
				panelTimer.Start()
				' After a user command, the feature that sent it also receives the confirmed mode,
				' so it shows the same text as the panel.
				If sLastModeCommandTopic <> "" Then  'User initiated command so we immediately update device 
					Dim rptDevice As New MqttReport
					If MQTTReceiveDictionary.TryGetValue(sLastModeCommandTopic, rptDevice) Then
						With rptDevice
							.Payload = rptValue.Payload
							.LastDate = Now
							.IsDirty = True
						End With
						SetDeviceValueString(rptDevice)
					End If
				End If
			End If
		End If

		If sData.Contains("com.goabode.gateway.entry.timer") Then
			' Everything after the first ":" except the final "]" is passed on.
			' ["com.goabode.gateway.entry.timer":{"timer":30}] yields {"timer":30}, which starts a
			' 30 s countdown.
			Dim start As Integer = InStr(sData, ":")
			Dim sEntryTimer As String = sData.Substring(start, sData.Length - start - 1)
			CountdownEntry(sEntryTimer)
		End If

		' When the event is not a device update, the id is empty. It is still added once and the
		' timer restarted, and eventTimer_Elapsed skips empty ids.
		Dim sUpdateDeviceId As String = GetJSONItem("com.goabode.device.update", sData)
		SyncLock PendingEventList
		If Not PendingEventList.Contains(sUpdateDeviceId) Then
			PendingEventList.Add(sUpdateDeviceId)
			eventTimer.Stop()
			eventTimer.Start()  'Timer will batch all these together and process them once. if one timer is already running, just let it fire for as many as there are. 
		End If
		End SyncLock
		If sData.Contains("com.goabode.alarm") Then
			'This is an Alarm add (3) or Alarm delete (4)
			'We don't know if this is a single alarm or global alarm.
			Dim sDeviceName As String = "Abode/Panel:alarm"  'Alarm is a single panel feature today.
			Dim rptvalue As New MqttReport
			If MQTTReceiveDictionary.TryGetValue(sDeviceName, rptvalue) Then
				Dim sTest As String = ""
				' ".add" sets the alarm feature to 1 and ".del" sets it to 0. Any other alarm
				' event leaves the feature unchanged.
				If sData.Contains(".add") Then
					sTest = "1"
				ElseIf sData.Contains(".del") Then
					sTest = "0"
				End If

				If sTest <> "" Then
					'The date on feature is critical for Autocancel
					With rptvalue
						.Payload = sTest
						.LastDate = Now
						.IsDirty = True
					End With
					SetDeviceValueString(rptvalue)
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' For device events that have a hasFaults feature, a nonzero fault flag triggers a fetch of
	''' the device so the individual faults can be decoded. For panel events whose type contains
	''' "Fault", the panel is read again and its fault sum is written.
	''' </summary>
	Private Sub DoFaultUpdate(ByVal oEvent As AbodeEvent)
		Dim sId As String
		If oEvent.Device_id = "" Then
			sId = "Panel"
		Else
			sId = oEvent.Device_id
		End If
		Dim sDevice As String = "Abode/" & sId.Replace(":", "^")
		If oEvent.Device_id <> "" Then
			Dim rptValue As New MqttReport
			Dim sName As String = sDevice & ":hasFaults"
			If MQTTReceiveDictionary.TryGetValue(sName, rptValue) Then
				Dim sFaults As String = oEvent.HasFaults
				If sFaults <> "0" Then
					' The device is fetched by its raw id, colons included, because the REST path
					' uses the original id and not the "^" form used in feature keys.
					Dim sDevice2 As String = GetDevice(sId)
					hsWritelog("branelorMQTT Debug", "Abode GetDevice for Faults " & sId & " " & sDevice2)
					If Not sDevice2.StartsWith("~") Then
						Dim objResponse As AbodeDevices = ToClass(Of AbodeDevices)("{""Devices"":" & sDevice2 & "}", Nothing)
						' Only the first device in the reply is used.
						Dim oFaults As AbodeDeviceFaults = objResponse.Devices(0).Faults
						UpdateHSFault(sId, oFaults)
					End If
				Else
					' A zero fault flag sets the payload to 0 and the text to No Faults. In both
					' branches the current payload is then written to the device.
					rptValue.Payload = "0"
					hs.UpdateFeatureValueStringByRef(rptValue.Ref, arrFault(0))
				End If
				SetDeviceValueString(rptValue)
			End If
		Else
			If oEvent.Event_type.Contains("Fault") Then
				Dim sPanel As String = GetPanel()
				If Not sPanel.StartsWith("~") Then
					oAbodePanel = ToClass(Of AbodePanel)(sPanel, Nothing)
					Dim nFaultStatus As Integer = FaultToStatus(oAbodePanel)
					Dim rptFault As New MqttReport
					Dim sPanelName As String = sDevice & ":hasFaults"
					If MQTTReceiveDictionary.TryGetValue(sPanelName, rptFault) Then
						With rptFault
							.Payload = nFaultStatus.ToString
							.LastDate = Now
							.IsDirty = True
						End With
						SetDeviceValueString(rptFault)
					End If
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Copies and clears the pending ids under the lock, then fetches each device outside it, so
	''' ParseEvent is not blocked during the HTTP calls. Ids that arrive meanwhile wait for the next
	''' tick.
	''' </summary>
	Private Sub eventTimer_Elapsed(Sender As Object, e As Timers.ElapsedEventArgs) Handles eventTimer.Elapsed
		Dim arr As String()
		SyncLock PendingEventList
			arr = PendingEventList.ToArray
			PendingEventList.Clear()
		End SyncLock
		For Each sDeviceId As String In arr
			Console.WriteLine("Pending event " & sDeviceId)
			If sDeviceId <> "" Then
				Dim sDevice As String = GetDevice(sDeviceId)
				ParseDevice(sDevice)
			End If
		Next
	End Sub

	''' <summary>
	''' Adds a value for each panel fault: battery 128, AC failure 256, jam 32. Battery and jam
	''' together give 160. These values match the single-fault entries in CreateHSPanelDevices.
	''' </summary>
	Private Function FaultToStatus(ByVal oPanel As AbodePanel) As Integer
		Dim iReturn As Integer = 0
		If oPanel.Battery <> "0" Then iReturn = 128
		If oPanel.Ac_fail <> "0" Then iReturn += 256
		If oPanel.Jam <> "0" Then iReturn += 32
		Return iReturn
	End Function

	''' <summary>
	''' Matching ignores case. An empty or unknown mode reads as disarmed.
	''' </summary>
	Private Function ModeToStatus(ByVal sModeIn As String) As String
		Select Case sModeIn.ToLower
			Case "away"
				Return "Armed - Away"
			Case "home"
				Return "Armed - Home"
			Case Else
				Return "Disarmed - Standby"
		End Select
	End Function

#End Region

#Region "Create HS Devices"


	''' <summary>
	''' Runs on every ParsePanel. It creates the seven panel features the first time and, on every
	''' call, sets their current values and records the timer and heartbeat refs. arrFeature and
	''' arrType are read by the same index, so they must keep the same length and order.
	''' </summary>
	Private Sub CreateHSPanelDevices(ByVal oPanel As AbodePanel)
		Dim sId As String = "Panel"
		Dim sDevice As String = "Abode/" & sId
		Dim sName As String
		Dim arrICon() As String

		Dim FaultValues() As Integer = {0, 32, 128, 256}

		Dim arrModes() As String = {
			"Disarmed - Standby",
			"Arming - Away (Exit Timer Started)",
			"Arming - Home (Exit Timer Started)",
			"Arming w/ Fault(s) - Away (Exit Timer Started)",
			"Arming w/ Fault(s) - Home (Exit Timer Started)",
			"Armed - Away",
			"Armed - Home",
			"Armed w/ Faults(s) - Away",
			"Armed w/ Faults(s) - Home"
		}

		Dim arrFaults() As String = {
			"No Faults",
			"Jam",
			"Battery",
			"AC Fail"
		}

		Dim arrHeartBeat() As String = {
			"Normal",
			"Inactive",
			"Failed"
		}
		Dim arrSwitch() As String = {
			"Off",
			"On"
		}

		Dim arrType() As String = {
			"area",
			"area",
			"exit",
			"entry",
			"fault",
			"alarm",
			"monitor"
		}
		Dim nCurrent As String
		Dim arrFeature() As String = {"Area1 Mode", "Area2 Mode", "Exit Timer", "Entry Timer", "hasFaults", "Alarm", "Connection"}
		Dim sType As String
		Dim bNew As Boolean = False
		For index As Integer = 0 To arrFeature.Length - 1
			sType = arrType(index)
			Dim arrIcons As New List(Of VGPItem)
			' 1-based area number used in the mode command path. Index 0 gives
			' "api/v1/panel/mode/1/$$LABEL:".
			Dim sStart As String = (index + 1).ToString
			If sType = "fault" Then
				nCurrent = FaultToStatus(oPanel).ToString
				For index2 As Integer = 0 To arrFaults.Length - 1
					Dim vgp As New VGPItem
					vgp.MQTTKey = arrFaults(index2)
					vgp.HSValue = FaultValues(index2)
					vgp.HSControl = arrFaults(index2)
					vgp.HSStatus = arrFaults(index2)
					arrIcons.Add(vgp)
				Next
				Dim arrFaultIcons() As String = {"alarmtest.png", "battery_0.png", "alarm.png", "alarm.png"}
				arrICon = arrFaultIcons
			ElseIf sType = "alarm" Then
				nCurrent = arrSwitch(0)
				For index2 As Integer = 0 To arrSwitch.Length - 1
					Dim vgp As New VGPItem
					vgp.MQTTKey = arrSwitch(index2)
					vgp.HSValue = index2
					vgp.HSControl = arrSwitch(index2)
					vgp.HSStatus = arrSwitch(index2)
					arrIcons.Add(vgp)
				Next
				Dim arrSwitchIcons() As String = {"alarmtest.png", "AuxHeat.png"}
				arrICon = arrSwitchIcons
			ElseIf sType = "monitor" Then
				nCurrent = arrHeartBeat(0)
				For index2 As Integer = 0 To arrHeartBeat.Length - 1
					Dim vgp As New VGPItem
					vgp.MQTTKey = arrHeartBeat(index2)
					vgp.HSValue = index2
					vgp.HSControl = arrHeartBeat(index2)
					vgp.HSStatus = arrHeartBeat(index2)
					arrIcons.Add(vgp)
				Next
				Dim arrHearableIcons() As String = {"valveopen.png", "valveclosed.png", "valveclosed.png"}
				arrICon = arrHearableIcons
			ElseIf sType = "entry" OrElse sType = "exit" Then
				nCurrent = "0"
				Dim arrHomeIcons() As String = {"timers.png"}
				arrICon = arrHomeIcons
			Else
				' Index 1 is the Area2 Mode feature, so it takes the area 2 mode. Every other mode
				' feature takes area 1.
				If index = 1 Then
					nCurrent = ModeToStatus(oPanel.Mode.Area_2)
				Else
					nCurrent = ModeToStatus(oPanel.Mode.Area_1)
				End If
				For index2 As Integer = 0 To arrModes.Length - 1
					Dim vgp As New VGPItem
					vgp.MQTTKey = arrModes(index2)
					vgp.HSValue = index2
					vgp.HSControl = arrModes(index2)
					vgp.HSStatus = arrModes(index2)
					arrIcons.Add(vgp)
				Next
				Dim arrModeIcons() As String = {
					"partitioninalarm.png",
					"away.png",
					"home.png",
					"away.png",
					"home.png",
					"away.png",
					"home.png",
					"away.png",
					"home.png"
				}
				arrICon = arrModeIcons
			End If

			sName = sDevice & ":" & arrFeature(index)
			Dim rptValue As New MqttReport
			' Only a missing feature is built. An existing one keeps its configuration and is
			' refreshed below.
			If Not MQTTReceiveDictionary.TryGetValue(sName, rptValue) Then
				bNew = True
				rptValue = New MqttReport
				With rptValue
					.Init()
					If sType = "exit" OrElse sType = "entry" Then
						.StatusType = PluginSdk.Enums.eStatusType.Heartbeat
					Else
						.StatusType = PluginSdk.Enums.eStatusType.Static
					End If
					.Source = sName
					.VgpMax = arrIcons.Count
					For Each icon As VGPItem In arrIcons
						.AddVGP(icon)
					Next
					.Template = ""
					' Only the two area mode features can send commands. SendAbodeCommand replaces
					' $$LABEL: with the control label, so pressing "away" sends PUT
					' "/api/v1/panel/mode/1/away".
					If index > 1 Then
						.Topic = ""
					Else
						.Topic = "api/v1/panel/mode/" & sStart & "/$$LABEL:"
					End If
					.Accept = True
					.PluginDevice = 1
					.Payload = nCurrent
					.Misc = .Misc And UPDATELASTCHANGE
					MQTTReceiveDictionaryAdd(sName, rptValue)
					.Ref = InitNewSensor(sName, "")
				End With

				' Entry and exit features have no status entries, so VSPProperties gives them a 0
				' to 60 sec range graphic.
				VSPProperties(arrFeature(index), sId, "1", rptValue, arrIcons, arrICon)

				hs.UpdatePropertyByRef(rptValue.Ref, EProperty.Location, "Abode")
				'Create a Control
				If index < 2 Then
					'update the control array
					Dim arrNames() As String = {"standby", "away", "home"}
					' The three buttons have values 0, 1 and 2. Their labels are the words put in
					' place of $$LABEL: in the mode command.
					Dim arrUSes() As HomeSeer.PluginSdk.Devices.Controls.EControlUse
					arrUSes = {
						HomeSeer.PluginSdk.Devices.Controls.EControlUse.Off,
						HomeSeer.PluginSdk.Devices.Controls.EControlUse.On,
						HomeSeer.PluginSdk.Devices.Controls.EControlUse.OnAlternate
					}
					hs.ClearStatusControlsByRef(rptValue.Ref)
					For iTemp As Integer = 0 To arrNames.Length - 1
						Dim sc As New HomeSeer.PluginSdk.Devices.Controls.StatusControl(HomeSeer.PluginSdk.Devices.Controls.EControlType.Button)
						sc.IsRange = False
						sc.ControlUse = arrUSes(iTemp)
						sc.TargetValue = iTemp
						sc.Label = arrNames(iTemp)
						Dim stg As HomeSeer.PluginSdk.Devices.Controls.StatusControl = sc
						hs.AddStatusControlToFeature(rptValue.Ref, stg)
					Next
				End If
			End If
			' The refs are captured on every pass, so the countdowns and the heartbeat find
			' features that already existed as well as new ones.
			If sType = "exit" Then
				iExitTimerRef = rptValue.Ref
			ElseIf sType = "entry" Then
				iEntryTimerRef = rptValue.Ref
			ElseIf sType = "monitor" Then
				iHeartbeatRef = rptValue.Ref
			End If
			' Every panel read writes the current values again. The exit and entry timer features
			' are set back to "0" each time.
			With rptValue
				.LastDate = Now
				.IsDirty = True
				.Payload = nCurrent
			End With
			SetDeviceValueString(rptValue)

		Next
		If bNew Then  'In my test instance I get a New device named Sensor 3 created otherwise 
			If MQTTReceiveDictionary.ContainsKey(sDevice) Then
				Dim iChildRef As Integer = MQTTReceiveDictionary(sDevice).Ref
				hs.UpdatePropertyByRef(iChildRef, EProperty.Location, "Abode")
				hs.UpdatePropertyByRef(iChildRef, EProperty.Name, "Abode Panel")
			End If
		End If
	End Sub

	''' <summary>
	''' For each device, checks the feature key of each of its features. A missing one calls
	''' CreateHSDevice, which builds every feature of that device, and an existing one is refreshed
	''' from the device data.
	''' </summary>
	Private Sub CreateHSDevices()
		For Each oDevice As AbodeDevice In oAbodeDevices
			Dim sName As String = oDevice.Name
			Dim rptValue As New MqttReport
			Dim sDevice As String = "Abode/" & oDevice.Id.Replace(":", "^")
			Select Case oDevice.Type
				Case "Contact Sensor",
					 "Remote Controller",
					 "Panic Button",
					 "Occupancy",
					 "Smoke Detector",
					 "Water Sensor",
					 "Door Contact",
					 "Siren",
					 "Keypad",
					 "Status Display",
					 "GLASS",
					 "Motion Sensor"
					Dim sRef As String = sDevice & ":" & EVENT_TYPE
					If Not MQTTReceiveDictionary.TryGetValue(sRef, rptValue) Then
						rptValue = New MqttReport
						rptValue.Init()
						CreateHSDevice(oDevice)
					Else
						UpdateHSDevice(oDevice, rptValue)
					End If
				Case "Abode Cam 2"
					Dim arrFeatures() As String = {"snapshot", "privacy"}
					For Each sFeature As String In arrFeatures
						Dim sRef As String = sDevice & ":" & sFeature
						If Not MQTTReceiveDictionary.TryGetValue(sRef, rptValue) Then
							rptValue = New MqttReport
							rptValue.Init()
							CreateHSDevice(oDevice)
						Else
							UpdateHSDevice(oDevice, rptValue)
						End If
					Next

				Case "LM"
					Dim arrFeatures() As String = {"temperature", "lux", "humidity"}
					For Each sFeature As String In arrFeatures
						Dim sRef As String = sDevice & ":" & sFeature
						If Not MQTTReceiveDictionary.TryGetValue(sRef, rptValue) Then
							rptValue = New MqttReport
							rptValue.Init()
							CreateHSDevice(oDevice)
						Else
							UpdateHSDevice(oDevice, rptValue)
						End If
					Next

				Case "Light Bulb"
					Dim arrFeatures() As String = {"switch", "hue", "saturation", "brightness", "color_temp"}
					For Each sFeature As String In arrFeatures
						Dim sRef As String = sDevice & ":" & sFeature
						If Not MQTTReceiveDictionary.TryGetValue(sRef, rptValue) Then
							rptValue = New MqttReport
							rptValue.Init()
							CreateHSDevice(oDevice)
						Else
							UpdateHSDevice(oDevice, rptValue)
						End If
					Next


				Case "Door Lock"
					Dim arrFeatures() As String = {"open"}
					For Each sFeature As String In arrFeatures
						Dim sRef As String = sDevice & ":" & sFeature
						If Not MQTTReceiveDictionary.TryGetValue(sRef, rptValue) Then
							rptValue = New MqttReport
							rptValue.Init()
							CreateHSDevice(oDevice)
						Else
							UpdateHSDevice(oDevice, rptValue)
						End If
					Next

				Case "Secure Barrier"
					Dim arrFeatures() As String = {"barrier"}
					For Each sFeature As String In arrFeatures
						Dim sRef As String = sDevice & ":" & sFeature
						If Not MQTTReceiveDictionary.TryGetValue(sRef, rptValue) Then
							rptValue = New MqttReport
							rptValue.Init()
							CreateHSDevice(oDevice)
						Else
							' A barrier's command topic and template are refreshed from its
							' control URL on every pass, so a changed URL is picked up without
							' recreating the feature.
							With rptValue
								.Topic = CStr(oDevice.Control_url)
								.Template = "$$VALUE:"
							End With
							UpdateHSDevice(oDevice, rptValue)
						End If
					Next

				Case Else
					' Might be new device or feature to handle
					hsWritelog(PLUGIN_NAME, "Abode Device " & oDevice.Type & " has Not yet been implemented.  Please provide debug data For inclusion.")
			End Select
		Next

	End Sub

	''' <summary>
	''' Adds one bit per fault flag and joins the fault texts. Low battery plus no response gives 1
	''' + 16 = 17 and "low_battery no_response", and no flags give 0 and "No Faults". The feature is
	''' written only when the number changes.
	''' </summary>
	Private Sub UpdateHSFault(ByVal sDeviceId As String, ByVal oDevice As AbodeDeviceFaults)
		Dim rptValue As New MqttReport
		Dim sName As String = "Abode/" & sDeviceId.Replace(":", "^") & ":hasFaults"
		If MQTTReceiveDictionary.TryGetValue(sName, rptValue) Then
			Dim nFault As Integer = 0
			Dim sFaults As String = ""
			If oDevice.Low_battery <> 0 Then
				nFault += 1
				sFaults += " " & arrFault(1)
			End If
			If oDevice.Tempered <> 0 Then
				nFault += 2
				sFaults += " " & arrFault(2)
			End If
			If oDevice.Supervision <> 0 Then
				nFault += 4
				sFaults += " " & arrFault(3)
			End If
			If oDevice.Out_of_order <> 0 Then
				nFault += 8
				sFaults += " " & arrFault(4)
			End If
			If oDevice.No_response <> 0 Then
				nFault += 16
				sFaults += " " & arrFault(5)
			End If
			If oDevice.Jammed <> 0 Then
				nFault += 32
				sFaults += " " & arrFault(6)
			End If
			If oDevice.Zwave_fault <> 0 Then
				nFault += 64
				sFaults += " " & arrFault(7)
			End If
			If sFaults <> "" Then
				sFaults = sFaults.Trim
			Else
				sFaults = arrFault(0)
			End If
			With rptValue
				If .Payload <> nFault.ToString Then 'Only update if the numeric value has changed.
					.Payload = nFault.ToString
					.LastDate = Now
					.IsDirty = True
					SetDeviceValueString(rptValue)
					hs.UpdateFeatureValueStringByRef(rptValue.Ref, sFaults)
				End If
			End With
		Else
			hsWritelog("branelorMQTT Debug", "UpdateHSFault " & sDeviceId & " Is Not recognized")
		End If
	End Sub

	''' <summary>
	''' Sets the feature's payload from the device data. The status "Online" or "Offline" gets "
	''' (Device)" added. Multi-feature types pick the field from the text after the last ":" of the
	''' feature's Source, so "Abode/ZB^12:humidity" reads the humidity status.
	''' </summary>
	Private Sub UpdateHSDevice(ByVal oDevice As AbodeDevice, ByVal oMQTT As MqttReport)
		Dim sStatus As String = oDevice.Status
		If sStatus = "Online" Then
			sStatus = "Online (Device)"
		ElseIf sStatus = "Offline" Then
			sStatus = "Offline (Device)"
		End If
		With oMQTT
			Select Case oDevice.Type
				Case "Occupancy"
					' The untyped statuses object is serialized back to JSON and read into a typed
					' class to reach its fields.
					Dim json As String = JsonConvert.SerializeObject(oDevice.statuses)
					Dim sStatuses As AbodeDeviceOccupancyStatuses = ToClass(Of AbodeDeviceOccupancyStatuses)(json, Nothing)
					.Payload = sStatuses.Motion
					.LastDate = Date.Now
					.IsDirty = True
					SetDeviceValueString(oMQTT)
				Case "Smoke Detector"
					.Payload = sStatus
					.LastDate = Date.Now
					.IsDirty = True
					SetDeviceValueString(oMQTT)
				Case "Keypad"
					.Payload = sStatus
					.LastDate = Date.Now
					.IsDirty = True
					SetDeviceValueString(oMQTT)
				Case "Siren"
					.Payload = sStatus
					.LastDate = Date.Now
					.IsDirty = True
					SetDeviceValueString(oMQTT)
				Case "Abode Cam 2"
					Dim sRef As String = oMQTT.Source
					Dim iStart As Integer = InStrRev(sRef, ":")
					sRef = sRef.Substring(iStart)
					Select Case sRef
						Case "snapshot"
							.Payload = sStatus
							.LastDate = Date.Now
							.IsDirty = True
							SetDeviceValueString(oMQTT)
						Case "privacy"
							.Payload = oDevice.privacy 'type
							.LastDate = Date.Now
							.IsDirty = True
							SetDeviceValueString(oMQTT)

					End Select

				Case "Status Display"
					.Payload = sStatus
					.LastDate = Date.Now
					.IsDirty = True
					SetDeviceValueString(oMQTT)
				Case "Water Sensor"
					.Payload = sStatus
					.LastDate = Date.Now
					.IsDirty = True
					SetDeviceValueString(oMQTT)
				Case "LM"
					Dim sFeature As String = oMQTT.Source
					Dim nIndex As Integer = InStrRev(sFeature, ":")
					sFeature = sFeature.Substring(nIndex)
					Dim json As String = JsonConvert.SerializeObject(oDevice.statuses)
					Dim oStatus As AbodeDeviceLMStatuses = ToClass(Of AbodeDeviceLMStatuses)(json, Nothing)
					Dim sValue As String
					Select Case sFeature
						Case "temperature"
							sValue = oStatus.Temperature
							' Keeps the number before the first space, so "45 %" becomes "45".
							Dim sArr() As String = sValue.Split(" "c)
							sValue = sArr(0)
						Case "humidity"
							sValue = oStatus.Humidity
							Dim sArr() As String = sValue.Split(" "c)
							sValue = sArr(0)
						Case "lux"
							sValue = oStatus.Lux
							Dim sArr() As String = sValue.Split(" "c)
							sValue = sArr(0)
						Case Else
							sValue = ""
					End Select
					.Payload = sValue
					.LastDate = Date.Now
					.IsDirty = True
					SetDeviceValueString(oMQTT)
				Case "Contact Sensor", "Door Contact"
					.Payload = sStatus
					.LastDate = Date.Now
					.IsDirty = True
					SetDeviceValueString(oMQTT)
				Case "KeyFob"
					.Payload = sStatus
					.LastDate = Date.Now
					.IsDirty = True
					SetDeviceValueString(oMQTT)
				Case "Remote Controller"
					.Payload = sStatus
					.LastDate = Date.Now
					.IsDirty = True
					SetDeviceValueString(oMQTT)
				Case "Panic Button"
					.Payload = sStatus
					.LastDate = Date.Now
					.IsDirty = True
					SetDeviceValueString(oMQTT)
				Case "Light Bulb"
					Dim sFeature As String = oMQTT.Source
					Dim nIndex As Integer = InStrRev(sFeature, ":")
					sFeature = sFeature.Substring(nIndex)
					Dim json As String = JsonConvert.SerializeObject(oDevice.statuses)
					Dim oStatus As AbodeDeviceBulbStatuses = ToClass(Of AbodeDeviceBulbStatuses)(json, Nothing)
					Dim sValue As String
					Select Case sFeature
						Case "switch"
							sValue = sStatus
						Case "hue"
							sValue = oStatus.Hue
						Case "saturation"
							sValue = oStatus.Saturation
						Case "brightness"
							sValue = oStatus.Level
						Case "color_temp"
							sValue = oStatus.Color_temp
						Case "color_mode"
							sValue = oStatus.Color_mode
						Case Else
							sValue = ""
					End Select

					.Payload = sValue
					.LastDate = Date.Now
					.IsDirty = True
					SetDeviceValueString(oMQTT)
				' Every refresh counts as motion. The 10 s reset timer turns the value back to 0.
				Case "Motion Sensor"
					.Payload = "1" 'Just set to 1. Then set timer to 0 in 10 seconds.
					.LastDate = Date.Now
					.IsDirty = True
					SetDeviceValueString(oMQTT)
					SyncLock motionList
						If Not motionList.Contains(oMQTT.Ref) Then motionList.Add(oMQTT.Ref)
					End SyncLock
					motionTimer.Stop()
					motionTimer.Start()
				Case "GLASS"
					.Payload = sStatus
					.LastDate = Date.Now
					.IsDirty = True
					SetDeviceValueString(oMQTT)
				Case "Door Lock"
					.Payload = sStatus
					.LastDate = Date.Now
					.IsDirty = True
					SetDeviceValueString(oMQTT)
				Case "Secure Barrier"
					.Payload = sStatus
					.LastDate = Date.Now
					.IsDirty = True
					SetDeviceValueString(oMQTT)

			End Select
		End With
	End Sub

	''' <summary>
	''' For each device type, builds the status entries (key, value, label), fills a report, adds it
	''' to the dictionary, creates the HomeSeer feature, sets names and icons through VSPProperties,
	''' and writes the first value. After the Select, the report in rptValue is saved, the parent
	''' device is renamed, and a hasFaults feature is added once.
	''' </summary>
	Private Sub CreateHSDevice(ByVal oDevice As AbodeDevice)
		Dim sId As String = oDevice.Id.Replace(":", "^")
		Dim sDevice As String = "Abode/" & sId

		Dim rptValue As New MqttReport
		Dim arrIcons As New List(Of VGPItem)
		Dim fileget() As String
		Dim filepost() As String
		Dim sType As String = "?"
		rptValue.Init()
		Select Case oDevice.Type
			Case "Occupancy"
				sType = "Motion"
				' Occupancy entries are keyed "0" and "1", while the label pairs value 0 with
				' offline and value 1 with online.
				filepost = {"Offline (Device)", "Online (Device)"}
				fileget = {"motion.gif", "nomotion.gif"}
				For index As Integer = 0 To filepost.Length - 1
					Dim vgp As New VGPItem
					vgp.MQTTKey = CStr(index)
					vgp.HSValue = index
					vgp.HSControl = filepost(index)
					vgp.HSStatus = filepost(index)
					arrIcons.Add(vgp)
				Next

				Dim sName As String = sDevice & ":" & EVENT_TYPE
				With rptValue
					.StatusType = PluginSdk.Enums.eStatusType.Static
					.Source = sName
					.VgpMax = arrIcons.Count
					For Each icon As VGPItem In arrIcons
						.AddVGP(icon)
					Next
					.Template = ""
					.Accept = True
					.PluginDevice = 1
					MQTTReceiveDictionaryAdd(sName, rptValue)
					.Misc = .Misc And UPDATELASTCHANGE
					.Ref = InitNewSensor(sName, "")
				End With

				VSPProperties(oDevice.Name, sId, oDevice.Area, rptValue, arrIcons, fileget)
				UpdateHSDevice(oDevice, rptValue)

			Case "Smoke Detector"
				sType = "Smoke"
				filepost = {"Offline (Device)", "Online (Device)"}
				fileget = {"alarmsmoke.png", "blue.png"}
				For index As Integer = 0 To filepost.Length - 1
					Dim vgp As New VGPItem
					vgp.MQTTKey = filepost(index)
					vgp.HSValue = index
					vgp.HSControl = filepost(index)
					vgp.HSStatus = filepost(index)
					arrIcons.Add(vgp)
				Next
				Dim sName As String = sDevice & ":" & EVENT_TYPE
				With rptValue
					.StatusType = PluginSdk.Enums.eStatusType.Static
					.Source = sName
					.VgpMax = arrIcons.Count
					For Each icon As VGPItem In arrIcons
						.AddVGP(icon)
					Next
					.Template = ""
					.Accept = True
					.PluginDevice = 1
					If oDevice.Status = "Online" Then
						.Payload = "Online (Device)"
					Else
						.Payload = "Offline (Device)"
					End If

					MQTTReceiveDictionaryAdd(sName, rptValue)
					.Misc = .Misc And UPDATELASTCHANGE
					.Ref = InitNewSensor(sName, "")
				End With

				VSPProperties(oDevice.Name, sId, oDevice.Area, rptValue, arrIcons, fileget)
				UpdateHSDevice(oDevice, rptValue)

			Case "Keypad"
				sType = "Keypad"
				filepost = {
					"Disarmed - Standby",
					"Arming - Away (Exit Timer Started)",
					"Arming - Home (Exit Timer Started)",
					"Arming w/ Fault(s) - Away (Exit Timer Started)",
					"Arming w/ Fault(s) - Home (Exit Timer Started)",
					"Armed - Away",
					"Armed - Home"
				}
				Dim arrModeIcons() As String = {"partitioninalarm.png", "away.png", "home.png", "away.png", "home.png", "away.png", "home.png"}
				fileget = arrModeIcons
				For index As Integer = 0 To filepost.Length - 1
					Dim vgp As New VGPItem
					vgp.MQTTKey = filepost(index)
					vgp.HSValue = index
					vgp.HSControl = filepost(index)
					vgp.HSStatus = filepost(index)
					arrIcons.Add(vgp)
				Next
				Dim sName As String = sDevice & ":" & EVENT_TYPE
				With rptValue
					.StatusType = PluginSdk.Enums.eStatusType.Static
					.Source = sName
					.VgpMax = arrIcons.Count
					For Each icon As VGPItem In arrIcons
						.AddVGP(icon)
					Next
					.Template = ""
					.Accept = True
					If oDevice.Status = "Online" Then
						.Payload = "Online (Device)"
					Else
						.Payload = "Offline (Device)"
					End If
					.PluginDevice = 1
					MQTTReceiveDictionaryAdd(sName, rptValue)
					.Misc = .Misc And UPDATELASTCHANGE
					.Ref = InitNewSensor(sName, "")
				End With

				VSPProperties(oDevice.Name, sId, oDevice.Area, rptValue, arrIcons, fileget)
				UpdateHSDevice(oDevice, rptValue)

			Case "Status Display"
			Case "Siren"
				sType = "Siren"
				arrIcons.Clear()
				fileget = {"mute.png", "volumeup.png"}
				filepost = {"Online (Device)", "Offline (Device)"}
				For index As Integer = 0 To filepost.Length - 1
					Dim vgp As New VGPItem
					vgp.MQTTKey = filepost(index)
					vgp.HSValue = index
					vgp.HSControl = filepost(index)
					vgp.HSStatus = filepost(index)
					arrIcons.Add(vgp)
				Next
				Dim sName As String = sDevice & ":" & EVENT_TYPE
				With rptValue
					.StatusType = PluginSdk.Enums.eStatusType.Static
					.Source = sName
					.VgpMax = arrIcons.Count
					For Each icon As VGPItem In arrIcons
						.AddVGP(icon)
					Next
					.Template = ""
					.Accept = True
					If oDevice.Status = "Online" Then
						.Payload = "Online (Device)"
					Else
						.Payload = "Offline (Device)"
					End If
					.PluginDevice = 1
					MQTTReceiveDictionaryAdd(sName, rptValue)
					.Misc = .Misc And UPDATELASTCHANGE
					.Ref = InitNewSensor(sName, "")
				End With

				VSPProperties(oDevice.Name, sId, oDevice.Area, rptValue, arrIcons, fileget)
				UpdateHSDevice(oDevice, rptValue)

			Case "Abode Cam 2"
				sType = "snapshot"
				filepost = {"Snapshot"}
				fileget = {"play.png"}
				For index As Integer = 0 To filepost.Length - 1
					Dim vgp As New VGPItem
					vgp.MQTTKey = filepost(index)
					vgp.HSValue = index
					vgp.HSControl = filepost(index)
					vgp.HSStatus = filepost(index)
					arrIcons.Add(vgp)
				Next
				' The snapshot feature commands through the camera's snapshot URL, or through its
				' general control URL when there is none.
				Dim sName As String = sDevice & ":" & sType
				Dim sTopic As String = CStr(oDevice.Control_url_snapshot)
				If sTopic = "" Then sTopic = CStr(oDevice.Control_url)
				With rptValue
					.StatusType = PluginSdk.Enums.eStatusType.Static
					.Source = sName
					.Topic = sTopic
					.VgpMax = arrIcons.Count
					For Each icon As VGPItem In arrIcons
						.AddVGP(icon)
					Next
					.Template = ""
					.Accept = True
					If oDevice.Status = "Online" Then
						.Payload = "Online (Device)"
					Else
						.Payload = "Offline (Device)"
					End If
					.PluginDevice = 1
					MQTTReceiveDictionaryAdd(sName, rptValue)
					.Misc = .Misc And UPDATELASTCHANGE
					.Ref = InitNewSensor(sName, "")
				End With

				VSPProperties(oDevice.Name, sId, oDevice.Area, rptValue, arrIcons, fileget)
				Dim sOnline As String = "Online (Device)"
				Dim sOffline As String = "Offline (Device)"
				'Remove the Snapshot button Not required.
				With rptValue
					' Values 1 and 2 are added for online and offline with play and stop graphics,
					' and the control for value 1 is deleted.
					.VgpMax = 3
					.AddVGP(New VGPItem With {
						.MQTTKey = 1,
						.HSValue = 1,
						.HSControl = sOnline,
						.HSStatus = sOnline
					})
					hs.AddStatusGraphicToFeature(rptValue.Ref, New HomeSeer.PluginSdk.Devices.StatusGraphic(sGraphicPath & "play.png", 1, sOnline))
					.AddVGP(New VGPItem With {
						.MQTTKey = 2,
						.HSValue = 2,
						.HSControl = sOffline,
						.HSStatus = sOffline
					})
					hs.AddStatusGraphicToFeature(rptValue.Ref, New HomeSeer.PluginSdk.Devices.StatusGraphic(sGraphicPath & "stop.png", 2, sOffline))
					hs.DeleteStatusControlByValue(rptValue.Ref, 1)
				End With
				UpdateHSDevice(oDevice, rptValue)

				'Privacy
				Dim sPrivacy As String = gHomeseerPath & slash & "html" & slash & PLUGIN_NAME & slash & sId
				If Not System.IO.Directory.Exists(sPrivacy) Then
					System.IO.Directory.CreateDirectory(sPrivacy)
				End If
				sType = "privacy"
				filepost = {"Viewing", "Privacy"}
				fileget = {"white-cool.png", "nighttime.png"}
				arrIcons.Clear()
				For index As Integer = 0 To filepost.Length - 1
					Dim vgp As New VGPItem
					vgp.MQTTKey = filepost(index)
					vgp.HSValue = index
					vgp.HSControl = filepost(index)
					vgp.HSStatus = filepost(index)
					arrIcons.Add(vgp)
				Next

				sName = sDevice & ":" & sType
				sTopic = "api/v1/devices_beta/" & oDevice.Id
				rptValue = New MqttReport
				With rptValue
					.Init()
					.StatusType = PluginSdk.Enums.eStatusType.Static
					.Source = sName
					.Topic = sTopic
					.VgpMax = arrIcons.Count
					For Each icon As VGPItem In arrIcons
						.AddVGP(icon)
					Next
					' SendAbodeCommand replaces $$VALUE: with the control value, so value 1 sends
					' "privacy":"1" along with the camera's mac and id.
					.Template = "{""mac"":""" & oDevice.Camera_mac & """,""privacy"":""$$VALUE:"",""action"":""setParam"",""id"":""" & oDevice.Id & """}"
					.Accept = True
					.Payload = oDevice.privacy 'type
					.PluginDevice = 1
					MQTTReceiveDictionaryAdd(sName, rptValue)
					.Misc = .Misc And UPDATELASTCHANGE
					.Ref = InitNewSensor(sName, "")
				End With

				VSPProperties(oDevice.Name, sId, oDevice.Area, rptValue, arrIcons, fileget)
				UpdateHSDevice(oDevice, rptValue)

			Case "Water Sensor"
				sType = "Water"
				filepost = {"Online (Device)", "Offline (Device)"}
				fileget = {"water.gif", "white.png"}
				For index As Integer = 0 To filepost.Length - 1
					Dim vgp As New VGPItem
					vgp.MQTTKey = filepost(index)
					vgp.HSValue = index
					vgp.HSControl = filepost(index)
					vgp.HSStatus = filepost(index)
					arrIcons.Add(vgp)
				Next
				Dim sName As String = sDevice & ":" & EVENT_TYPE
				With rptValue
					.StatusType = PluginSdk.Enums.eStatusType.Static
					.Source = sName
					.VgpMax = arrIcons.Count
					For Each icon As VGPItem In arrIcons
						.AddVGP(icon)
					Next
					.Template = ""
					.Accept = True
					.PluginDevice = 1
					MQTTReceiveDictionaryAdd(sName, rptValue)
					.Misc = .Misc And UPDATELASTCHANGE
					.Ref = InitNewSensor(sName, "")
				End With

				VSPProperties(oDevice.Name, sId, oDevice.Area, rptValue, arrIcons, fileget)
				UpdateHSDevice(oDevice, rptValue)

			Case "Contact Sensor", "Door Contact"
				' Is_window "0" gives door icons, and any other value gives window icons. The five
				' labels are the same for both.
				If oDevice.Is_window = "0" Then
					sType = "Door"
					fileget = {"closed.png", "open.png", "tamperingcoverremoved.png", "tamperingcoverremoved.png", "tamperingcoverremoved.png"}
				Else
					sType = "Window"
					fileget = {"windowclosed.png", "windowopen.png", "tamperingcoverremoved.png", "tamperingcoverremoved.png", "tamperingcoverremoved.png"}
				End If
				filepost = {"Closed", "Open", "Entry Timer Started", "Interior Alarm Activated", "Perimeter Alarm Activated"}

				For index As Integer = 0 To filepost.Length - 1
					Dim vgp As New VGPItem
					vgp.MQTTKey = filepost(index)
					vgp.HSValue = index
					vgp.HSControl = filepost(index)
					vgp.HSStatus = filepost(index)
					arrIcons.Add(vgp)
				Next
				Dim sName As String = sDevice & ":" & EVENT_TYPE
				With rptValue
					.StatusType = PluginSdk.Enums.eStatusType.Static
					.Source = sName
					.VgpMax = arrIcons.Count
					For Each icon As VGPItem In arrIcons
						.AddVGP(icon)
					Next
					.Template = ""
					.Accept = True
					.PluginDevice = 1

					MQTTReceiveDictionaryAdd(sName, rptValue)
					.Misc = .Misc And UPDATELASTCHANGE
					.Ref = InitNewSensor(sName, "")

				End With


				VSPProperties(oDevice.Name, sId, oDevice.Area, rptValue, arrIcons, fileget)
				UpdateHSDevice(oDevice, rptValue)

			Case "KeyFob"
			Case "Remote Controller"
				sType = "Fob"
				filepost = {
					"Disarmed - Standby",
					"Arming - Away (Exit Timer Started)",
					"Arming - Home (Exit Timer Started)",
					"Arming w/ Fault(s) - Away (Exit Timer Started)",
					"Arming w/ Fault(s) - Home (Exit Timer Started)",
					"Armed - Away",
					"Armed - Home"
				}
				Dim arrModeIcons() As String = {"partitioninalarm.png", "away.png", "home.png", "away.png", "home.png", "away.png", "home.png"}
				fileget = arrModeIcons
				For index As Integer = 0 To filepost.Length - 1
					Dim vgp As New VGPItem
					vgp.MQTTKey = filepost(index)
					vgp.HSValue = index
					vgp.HSControl = filepost(index)
					vgp.HSStatus = filepost(index)
					arrIcons.Add(vgp)
				Next
				Dim sName As String = sDevice & ":" & EVENT_TYPE
				With rptValue
					.StatusType = PluginSdk.Enums.eStatusType.Static
					.Source = sName
					.VgpMax = arrIcons.Count
					For Each icon As VGPItem In arrIcons
						.AddVGP(icon)
					Next
					.Template = ""
					.Accept = True
					If oDevice.Status = "Online" Then
						.Payload = "Online (Device)"
					Else
						.Payload = "Offline (Device)"
					End If
					.PluginDevice = 1
					MQTTReceiveDictionaryAdd(sName, rptValue)
					.Misc = .Misc And UPDATELASTCHANGE
					.Ref = InitNewSensor(sName, "")
				End With

				VSPProperties(oDevice.Name, sId, oDevice.Area, rptValue, arrIcons, fileget)
				UpdateHSDevice(oDevice, rptValue)

			Case "Panic Button"
				sType = "Panic"
				filepost = {"Offline (Device)", "Online (Device)"}
				fileget = {"Scene-Released.png", "Scene-Held.png"}
				For index As Integer = 0 To filepost.Length - 1
					Dim vgp As New VGPItem
					vgp.MQTTKey = filepost(index)
					vgp.HSValue = index
					vgp.HSControl = filepost(index)
					vgp.HSStatus = filepost(index)
					arrIcons.Add(vgp)
				Next

				Dim sName As String = sDevice & ":" & EVENT_TYPE
				With rptValue
					.StatusType = PluginSdk.Enums.eStatusType.Static
					.Source = sName
					.VgpMax = arrIcons.Count
					For Each icon As VGPItem In arrIcons
						.AddVGP(icon)
					Next
					.Template = ""
					.Accept = True
					If oDevice.Status = "Online" Then
						.Payload = "Online (Device)"
					Else
						.Payload = "Offline (Device)"
					End If
					.PluginDevice = 1
					MQTTReceiveDictionaryAdd(sName, rptValue)
					.Misc = .Misc And UPDATELASTCHANGE
					.Ref = InitNewSensor(sName, "")
				End With

				VSPProperties(oDevice.Name, sId, oDevice.Area, rptValue, arrIcons, fileget)
				UpdateHSDevice(oDevice, rptValue)

			' Creates three numeric features from one device: temperature, humidity and lux. Each
			' is named after the device and ranges from 0 to 16777215. The temperature suffix
			' follows the global scale setting.
			Case "LM"
				Dim sTopic As String = ""
				Dim sFeature As String = sDevice & ":temperature"

				With rptValue
					.StatusType = PluginSdk.Enums.eStatusType.HeartBeat
					.Source = sFeature
					.Topic = sTopic
					.Template = ""
					.Accept = True
					.PluginDevice = 1
					MQTTReceiveDictionaryAdd(sFeature, rptValue)
					.Misc = .Misc And UPDATELASTCHANGE
					.Ref = InitNewSensor(sFeature, "")
					hs.UpdatePropertyByRef(.Ref, EProperty.Name, oDevice.Name & " Temperature")

				End With
				Dim sControl As String
				If gGlobalTempScaleF Then
					sControl = " " & Chr(176) & "F"
				Else
					sControl = " " & Chr(176) & "C"
				End If
				NumberProperties(oDevice, rptValue, 0, 16777215, "Thermometer-00.png", sControl)
				UpdateHSDevice(oDevice, rptValue)


				sFeature = sDevice & ":" & "humidity"
				rptValue = New MqttReport
				With rptValue
					.Init()
					.StatusType = PluginSdk.Enums.eStatusType.HeartBeat
					.Source = sFeature
					.Topic = ""
					' arrIcons is still empty in this branch, so the humidity feature gets no
					' status entries.
					.VgpMax = arrIcons.Count
					For Each icon As VGPItem In arrIcons
						.AddVGP(icon)
					Next
					.Template = ""
					.Accept = True
					.PluginDevice = 1
					MQTTReceiveDictionaryAdd(sFeature, rptValue)
					.Misc = .Misc And UPDATELASTCHANGE
					.Ref = InitNewSensor(sFeature, "")
					hs.UpdatePropertyByRef(.Ref, EProperty.Name, oDevice.Name & " Humidity")
				End With

				NumberProperties(oDevice, rptValue, 0, 16777215, "water.gif", " %")
				UpdateHSDevice(oDevice, rptValue)

				sFeature = sDevice & ":" & "lux"
				sTopic = ""
				rptValue = New MqttReport
				With rptValue
					.Init()
					.StatusType = PluginSdk.Enums.eStatusType.HeartBeat
					.Source = sFeature
					.Topic = sTopic
					.Template = ""
					.Accept = True
					.PluginDevice = 1
					MQTTReceiveDictionaryAdd(sFeature, rptValue)
					.Misc = .Misc And UPDATELASTCHANGE
					.Ref = InitNewSensor(sFeature, "")
					hs.UpdatePropertyByRef(.Ref, EProperty.Name, oDevice.Name & " Lux")

				End With
				NumberProperties(oDevice, rptValue, 0, 16777215, "luminance-50.png", " lx")
				UpdateHSDevice(oDevice, rptValue)



			Case "Light Bulb"
				filepost = {"Off", "On"}
				fileget = {"off.gif", "on.gif"}
				Dim sTopic As String
				For index As Integer = 0 To filepost.Length - 1
					Dim vgp As New VGPItem
					vgp.MQTTKey = index.ToString
					vgp.HSValue = index
					vgp.HSControl = filepost(index)
					vgp.HSStatus = filepost(index)
					arrIcons.Add(vgp)
				Next
				sType = "switch"
				Dim sName As String = sDevice & ":" & sType
				' Every bulb command goes to the integrations path of the bulb's uuid. The switch
				' replaces $$LABEL: with the lowercased button label, so "On" sends
				' {"action":"on"}.
				sTopic = "integrations/v1/devices/" & oDevice.Uuid
				With rptValue
					.StatusType = PluginSdk.Enums.eStatusType.Static
					.Source = sName
					.Topic = sTopic
					.VgpMax = arrIcons.Count
					For Each icon As VGPItem In arrIcons
						.AddVGP(icon)
					Next
					.Template = "{""action"":""$$LABEL:""}"
					.Accept = True
					.PluginDevice = 1
					MQTTReceiveDictionaryAdd(sName, rptValue)
					.Misc = .Misc And UPDATELASTCHANGE
					.Ref = InitNewSensor(sName, "")
					hs.UpdatePropertyByRef(.Ref, EProperty.Name, oDevice.Name & " Switch")
				End With

				VSPProperties(oDevice.Name, sId, oDevice.Area, rptValue, arrIcons, fileget)
				UpdateHSDevice(oDevice, rptValue)


				rptValue = New MqttReport
				sType = "brightness"
				sName = sDevice & ":" & sType
				With rptValue
					.Init()
					.StatusType = PluginSdk.Enums.eStatusType.Commandable
					.Source = sName
					.Topic = sTopic
					.Template = "{""action"":""setpercent"",""percentage"":$$VALUE:}"
					.Accept = True
					.PluginDevice = 1
					MQTTReceiveDictionaryAdd(sName, rptValue)
					.Misc = .Misc And UPDATELASTCHANGE
					.Ref = InitNewSensor(sName, "")
					hs.UpdatePropertyByRef(.Ref, EProperty.Name, oDevice.Name & " Brightness")
				End With

				NumberProperties(oDevice, rptValue, 0, 100, "blue.png", " %")
				'To make life easy, I will keep the same icon for percentage
				hs.ClearStatusGraphicsByRef(rptValue.Ref)
				LuminanceIcons(rptValue.Ref, 100, False)
				UpdateHSDevice(oDevice, rptValue)

				sType = "hue"
				sName = sDevice & ":" & sType
				rptValue = New MqttReport
				With rptValue
					.Init()
					.StatusType = PluginSdk.Enums.eStatusType.Commandable
					.Source = sName
					.Topic = "integrations/v1/devices/" & oDevice.Uuid
					' Setting the hue also sends the saturation feature's current payload through
					' the <<$$PAYLOAD:(...):>> token, which ExpandedPayload fills in
					' SendAbodeCommand. The saturation feature does the reverse with the hue.
					.Template = "{""action"":""setcolor"",""hue"":$$VALUE:,""saturation"":<<$$PAYLOAD:(" & sDevice & ":saturation):>>}"
					.Accept = True
					.PluginDevice = 1
					MQTTReceiveDictionaryAdd(sName, rptValue)
					.Misc = .Misc And UPDATELASTCHANGE
					.Ref = InitNewSensor(sName, "")
					hs.UpdatePropertyByRef(.Ref, EProperty.Name, oDevice.Name & " Hue")
				End With

				NumberProperties(oDevice, rptValue, 0, 360, "blue.png", " " & Chr(176))
				UpdateHSDevice(oDevice, rptValue)

				sType = "saturation"
				sName = sDevice & ":" & sType
				rptValue = New MqttReport
				With rptValue
					.Init()
					.StatusType = PluginSdk.Enums.eStatusType.Commandable
					.Source = sName
					.Topic = "integrations/v1/devices/" & oDevice.Uuid
					.Template = "{""action"":""setcolor"",""saturation"":$$VALUE:,""hue"":<<$$PAYLOAD:(" & sDevice & ":hue):>>}"
					.Accept = True
					.PluginDevice = 1
					MQTTReceiveDictionaryAdd(sName, rptValue)
					.Misc = .Misc And UPDATELASTCHANGE
					.Ref = InitNewSensor(sName, "")
				End With
				NumberProperties(oDevice, rptValue, 0, 100, "magenta.png", " %")
				UpdateHSDevice(oDevice, rptValue)

				sType = "color_temp"
				sName = sDevice & ":" & sType
				rptValue = New MqttReport
				With rptValue
					.Init()
					.StatusType = PluginSdk.Enums.eStatusType.Commandable
					.Source = sName
					.Topic = sTopic
					.Accept = True
					.Template = "{""action"":""setcolortemperature"",""colorTemperature"":$$VALUE:}"
					.PluginDevice = 1
					MQTTReceiveDictionaryAdd(sName, rptValue)
					.Misc = .Misc And UPDATELASTCHANGE
					.Ref = InitNewSensor(sName, "")
				End With
				' Colour temperature ranges from 1800 to 6500 K.
				NumberProperties(oDevice, rptValue, 1800, 6500, "white-warm.png", " " & Chr(176) & "K")
				UpdateHSDevice(oDevice, rptValue)

				arrIcons = New List(Of VGPItem)
				' Colour mode values 0, 1 and 2 display as color, ?, temp.
				filepost = {"color", "?", "temp"}
				fileget = {"custom-color.png", "yellow.png", "white-cool.png"}
				For index As Integer = 0 To filepost.Length - 1
					Dim vgp As New VGPItem
					vgp.MQTTKey = index.ToString
					vgp.HSValue = index
					vgp.HSControl = filepost(index)
					vgp.HSStatus = filepost(index)
					arrIcons.Add(vgp)
				Next
				sType = "color_mode"
				sName = sDevice & ":" & sType

				rptValue = New MqttReport
				With rptValue
					.Init()
					.StatusType = PluginSdk.Enums.eStatusType.Static
					.Source = sName
					.Topic = ""
					.VgpMax = arrIcons.Count
					For Each icon As VGPItem In arrIcons
						.AddVGP(icon)
					Next
					.Template = ""
					.Accept = True
					.PluginDevice = 1
					MQTTReceiveDictionaryAdd(sName, rptValue)
					.Misc = .Misc And UPDATELASTCHANGE
					.Ref = InitNewSensor(sName, "")
				End With
				VSPProperties(oDevice.Name, sId, oDevice.Area, rptValue, arrIcons, fileget)
				UpdateHSDevice(oDevice, rptValue)

			Case "Door Lock"
				sType = "DoorLock"
				fileget = {"unlocked.gif", "locked.gif"}
				filepost = {"unlock", "lock"}
				' The status key differs from the control label: value 0 shows LockOpen with the
				' control "unlock", and value 1 shows LockClosed with "lock". The template sends
				' {"status":0} or {"status":1}.
				Dim arrFeature() As String = {"LockOpen", "LockClosed"}
				For index As Integer = 0 To filepost.Length - 1
					Dim vgp As New VGPItem
					vgp.MQTTKey = arrFeature(index)
					vgp.HSValue = index
					vgp.HSControl = filepost(index)
					vgp.HSStatus = arrFeature(index)
					arrIcons.Add(vgp)
				Next

				'Add locks
				Dim sFeature As String = sDevice & ":open"
				Dim sTopic As String = CStr(oDevice.Control_url)
				With rptValue
					.StatusType = PluginSdk.Enums.eStatusType.Static
					.Source = sFeature
					.Topic = sTopic
					.VgpMax = arrIcons.Count
					For Each icon As VGPItem In arrIcons
						.AddVGP(icon)
					Next
					.Template = "{""status"":$$VALUE:}"
					.Accept = True
					.PluginDevice = 1
					MQTTReceiveDictionaryAdd(sFeature, rptValue)
					.Misc = .Misc And UPDATELASTCHANGE
					.Ref = InitNewSensor(sFeature, "")
				End With
				VSPProperties(oDevice.Name, sId, oDevice.Area, rptValue, arrIcons, fileget)
				UpdateHSDevice(oDevice, rptValue)

			Case "Motion Sensor"
				sType = "MotionSensor"
				filepost = {"No Motion", "Motion"}
				fileget = {"nomotion.gif", "motion.gif"}
				For index As Integer = 0 To filepost.Length - 1
					Dim vgp As New VGPItem
					vgp.MQTTKey = index.ToString
					vgp.HSValue = index
					vgp.HSControl = filepost(index)
					vgp.HSStatus = filepost(index)
					arrIcons.Add(vgp)
				Next
				Dim sName As String = sDevice & ":" & EVENT_TYPE
				With rptValue
					.StatusType = PluginSdk.Enums.eStatusType.Static
					.Source = sName
					.VgpMax = arrIcons.Count
					For Each icon As VGPItem In arrIcons
						.AddVGP(icon)
					Next
					.Template = ""
					.Accept = True
					.PluginDevice = 1
					.Payload = "0"
					MQTTReceiveDictionaryAdd(sName, rptValue)
					.Misc = .Misc And UPDATELASTCHANGE
					.Ref = InitNewSensor(sName, "")
				End With

				VSPProperties(oDevice.Name, sId, oDevice.Area, rptValue, arrIcons, fileget)
				UpdateHSDevice(oDevice, rptValue)

			Case "Secure Barrier"
				sType = "SecureBarrier"
				fileget = {"zonerestored.png", "zoneopened.png"}
				filepost = {"close", "open"}
				Dim arrFeature() As String = {"Closed", "Open"}
				For index As Integer = 0 To filepost.Length - 1
					Dim vgp As New VGPItem
					vgp.MQTTKey = arrFeature(index)
					vgp.HSValue = index
					vgp.HSControl = filepost(index)
					vgp.HSStatus = arrFeature(index)
					arrIcons.Add(vgp)
				Next

				'Add Secure Barrier Control
				Dim sFeature As String = sDevice & ":barrier"
				Dim sTopic As String = CStr(oDevice.Control_url)
				With rptValue
					.StatusType = PluginSdk.Enums.eStatusType.Static
					.Source = sFeature
					.Topic = sTopic
					.VgpMax = arrIcons.Count
					For Each icon As VGPItem In arrIcons
						.AddVGP(icon)
					Next
					.Template = "{""status"":$$VALUE:}"
					.Accept = True
					.PluginDevice = 1
					MQTTReceiveDictionaryAdd(sFeature, rptValue)
					.Misc = .Misc And UPDATELASTCHANGE
					.Ref = InitNewSensor(sFeature, "")
				End With
				VSPProperties(oDevice.Name, sId, oDevice.Area, rptValue, arrIcons, fileget)
				UpdateHSDevice(oDevice, rptValue)

			Case "GLASS"
				sType = "Glass"
				filepost = {"Offline (Device)", "Online (Device)"}
				fileget = {"Glass-Breakage.png", "white.png"}
				For index As Integer = 0 To filepost.Length - 1
					Dim vgp As New VGPItem
					vgp.MQTTKey = filepost(index)
					vgp.HSValue = index
					vgp.HSControl = filepost(index)
					vgp.HSStatus = filepost(index)
					arrIcons.Add(vgp)
				Next
				Dim sName As String = sDevice & ":" & EVENT_TYPE
				With rptValue
					.StatusType = PluginSdk.Enums.eStatusType.Static
					.Source = sName
					.VgpMax = arrIcons.Count
					For Each icon As VGPItem In arrIcons
						.AddVGP(icon)
					Next
					.Template = ""
					.Accept = True
					.PluginDevice = 1
					If oDevice.Status = "Online" Then
						.Payload = "Online (Device)"
					Else
						.Payload = "Offline (Device)"
					End If
					MQTTReceiveDictionaryAdd(sName, rptValue)
					.Misc = .Misc And UPDATELASTCHANGE
					.Ref = InitNewSensor(sName, "")
				End With

				VSPProperties(oDevice.Name, sId, oDevice.Area, rptValue, arrIcons, fileget)
				UpdateHSDevice(oDevice, rptValue)

			Case Else
				' Might be new device Or feature to handle
		End Select
		' Saves whatever report rptValue holds at this point. For a multi-feature type that is the
		' last feature built.
		SaveReceive(rptValue)
		' The parent device is named "Abode <raw id> <device name>".
		If MQTTReceiveDictionary.ContainsKey(sDevice) Then
			Dim iChildRef As Integer = MQTTReceiveDictionary(sDevice).Ref
			hs.UpdatePropertyByRef(iChildRef, EProperty.Name, "Abode " & oDevice.Id & " " & oDevice.Name)
		End If
		AddFaults(oDevice.Id, oDevice.Name, oDevice.Area)
	End Sub

	''' <summary>
	''' Names the feature after the device name, adding the Source suffix unless it equals the name
	''' or is event_type. Source "Abode/ZB^12:privacy" with name "Porch" gives "Porch privacy", and
	''' "Abode/Panel:Area1 Mode" with name "Area1 Mode" gives "Area1 Mode". It also sets locations,
	''' one icon per status entry, and the Sensor type.
	''' </summary>
	Private Sub VSPProperties(ByVal sName As String, ByVal sId As String, ByVal sArea As String, ByVal oMQTT As MqttReport, ByVal vspList As List(Of VGPItem), ByVal arrIcon() As String)
		Dim iStart As Integer = InStrRev(oMQTT.Source, ":")
		Dim sFeature As String = oMQTT.Source.Substring(iStart)
		If sFeature <> sName AndAlso sFeature <> EVENT_TYPE Then
			sFeature = sName & " " & sFeature
		Else
			sFeature = sName
		End If
		Dim sDevice As String = "Abode/" & sId
		hs.UpdatePropertyByRef(oMQTT.Ref, EProperty.Name, sFeature)
		hs.UpdatePropertyByRef(oMQTT.Ref, EProperty.Location, "Abode Area " & sArea)
		hs.UpdatePropertyByRef(oMQTT.Ref, EProperty.Location2, "Abode")


		If MQTTReceiveDictionary.ContainsKey(sDevice) Then
			Dim iChildRef As Integer = MQTTReceiveDictionary(sDevice).Ref
			hs.UpdatePropertyByRef(iChildRef, EProperty.Location, "Abode Area " & sArea)
			hs.UpdatePropertyByRef(iChildRef, EProperty.Name, "Abode " & sId & " " & sName)
		End If
		Dim nIndex As Integer = 0
		For Each icon As VGPItem In vspList
			Dim sIcon As String
			' Icons are paired with status entries by position, and an entry with no icon of its
			' own uses the first icon.
			If nIndex < arrIcon.Length Then
				sIcon = arrIcon(nIndex)
			Else
				sIcon = arrIcon(0)
			End If
			hs.AddStatusGraphicToFeature(oMQTT.Ref, New HomeSeer.PluginSdk.Devices.StatusGraphic(sGraphicPath & sIcon, icon.HSValue, icon.HSStatus))
			nIndex += 1
		Next
		' A feature with no status entries gets a 0 to 60 sec range graphic instead. The exit and
		' entry timers use it.
		If nIndex = 0 Then
			hs.ClearStatusGraphicsByRef(oMQTT.Ref)
			Dim vr As New HomeSeer.PluginSdk.Devices.ValueRange(0, 60) With {.Prefix = "", .Suffix = " sec", .DecimalPlaces = 0}
			hs.AddStatusGraphicToFeature(oMQTT.Ref, New HomeSeer.PluginSdk.Devices.StatusGraphic(sGraphicPath & arrIcon(0), vr))
		End If

		'Set the Device Type - would really be nice to set by categegory but performance implication. 
		Dim deviceApiType As HomeSeer.PluginSdk.Devices.Identification.TypeInfo = New HomeSeer.PluginSdk.Devices.Identification.TypeInfo With {.ApiType = HomeSeer.PluginSdk.Devices.Identification.EApiType.Sensor}
		hs.UpdatePropertyByRef(oMQTT.Ref, EProperty.DeviceType, deviceApiType)
	End Sub

	''' <summary>
	''' Sets up a numeric feature: its name is "&lt;device&gt; &lt;Source suffix&gt;", it gets a
	''' range graphic over iMin to iMax, and it gets a slider only when it has a command topic.
	''' Topicless features such as temperature are display-only.
	''' </summary>
	Private Sub NumberProperties(ByVal oDevice As AbodeDevice, ByVal oMQTT As MqttReport, ByVal iMin As Integer, ByVal iMax As Integer, ByVal sIcon As String, ByVal sSuffix As String)
		Dim iStart As Integer = InStrRev(oMQTT.Source, ":")
		Dim sFeature As String = oMQTT.Source.Substring(iStart)
		Dim sDevice As String = "Abode/" & oDevice.Id.Replace(":", "^")
		hs.UpdatePropertyByRef(oMQTT.Ref, EProperty.Name, oDevice.Name & " " & sFeature)
		hs.UpdatePropertyByRef(oMQTT.Ref, EProperty.Location, "Abode Area " & oDevice.Area)
		hs.UpdatePropertyByRef(oMQTT.Ref, EProperty.Location2, "Abode")

		If MQTTReceiveDictionary.ContainsKey(sDevice) Then
			Dim iChildRef As Integer = MQTTReceiveDictionary(sDevice).Ref
			hs.UpdatePropertyByRef(iChildRef, EProperty.Location, "Abode Area " & oDevice.Area)
			hs.UpdatePropertyByRef(iChildRef, EProperty.Name, "Abode " & oDevice.Id & " " & oDevice.Name)
		End If

		Dim sngMin As Double = iMin
		Dim sngMax As Double = iMax

		Dim vr As New HomeSeer.PluginSdk.Devices.ValueRange(sngMin, sngMax) With {.Prefix = "", .Suffix = sSuffix, .DecimalPlaces = 0}

		If oMQTT.Topic <> "" Then
			hs.ClearStatusControlsByRef(oMQTT.Ref)
			Dim sc As New HomeSeer.PluginSdk.Devices.Controls.StatusControl(HomeSeer.PluginSdk.Devices.Controls.EControlType.ValueRangeSlider)
			sc.IsRange = True
			sc.ControlUse = HomeSeer.PluginSdk.Devices.Controls.EControlUse.[Dim]
			sc.TargetRange = vr
			hs.AddStatusControlToFeature(oMQTT.Ref, sc)
		End If

		hs.ClearStatusGraphicsByRef(oMQTT.Ref)
		hs.AddStatusGraphicToFeature(oMQTT.Ref, New HomeSeer.PluginSdk.Devices.StatusGraphic(sGraphicPath & sIcon, vr))

		'  Set the Device Type - would really be nice to set by categegory but performance implication. 
		Dim deviceApiType As HomeSeer.PluginSdk.Devices.Identification.TypeInfo = New HomeSeer.PluginSdk.Devices.Identification.TypeInfo With {.ApiType = HomeSeer.PluginSdk.Devices.Identification.EApiType.Sensor}
		hs.UpdatePropertyByRef(oMQTT.Ref, EProperty.DeviceType, deviceApiType)

	End Sub

	''' <summary>
	''' Creates a device's hasFaults feature only once. Its values are 0 for no faults and 1, 2, 4
	''' up to 64 for each fault in arrFault, matching the bits summed in UpdateHSFault.
	''' </summary>
	Private Sub AddFaults(ByVal sId As String, ByVal sName As String, ByVal sArea As String)
		Dim sDevice As String = "Abode/" & sId.Replace(":", "^")
		Dim sFeature As String = "hasFaults"
		Dim sName2 As String = sDevice & ":" & sFeature
		If Not MQTTReceiveDictionary.ContainsKey(sName2) Then

			Dim rptValue As New MqttReport
			Dim arrIcons As New List(Of VGPItem)
			Dim filepost() As String = {"alarmtest.png", "alarm.png"}
			arrIcons.Add(New VGPItem With {
				.MQTTKey = "0",
				.HSValue = 0,
				.HSControl = arrFault(0),
				.HSStatus = arrFault(0)
			})

			' Values double from 1 to 64 for arrFault indexes 1 to 7, matching the bits in
			' UpdateHSFault. The key and the value both hold the bit.
			Dim nValue As Integer = 1
			For index As Integer = 1 To arrFault.Length - 1
				Dim vgp As New VGPItem
				vgp.MQTTKey = nValue.ToString
				vgp.HSValue = nValue
				vgp.HSControl = arrFault(index)
				vgp.HSStatus = arrFault(index)
				arrIcons.Add(vgp)
				nValue += nValue
			Next
			With rptValue
				.Init()
				.StatusType = PluginSdk.Enums.eStatusType.Static
				.Source = sName2
				.VgpMax = arrIcons.Count
				For Each icon As VGPItem In arrIcons
					.AddVGP(icon)
				Next
				.Template = ""
				.Accept = True
				.PluginDevice = 1

				MQTTReceiveDictionaryAdd(sName2, rptValue)
				.Misc = .Misc And UPDATELASTCHANGE
				.Ref = InitNewSensor(sName2, "")
				hs.UpdatePropertyByRef(.Ref, EProperty.Name, sName & " " & sFeature)
				hs.UpdatePropertyByRef(.Ref, EProperty.Location, "Abode Area " & sArea)
				hs.UpdatePropertyByRef(.Ref, EProperty.Location2, "Abode")
				Dim iIndex As Integer = 0
				For Each icon As VGPItem In arrIcons
					hs.AddStatusGraphicToFeature(rptValue.Ref, New HomeSeer.PluginSdk.Devices.StatusGraphic(sGraphicPath & filepost(iIndex), icon.HSValue, icon.HSStatus))
					' After the first entry the index stays at 1, so value 0 shows alarmtest.png
					' and every fault value shows alarm.png.
					iIndex = 1
				Next

				'  Set the Device Type - would really be nice to set by categegory but performance implication. 
				Dim deviceApiType As HomeSeer.PluginSdk.Devices.Identification.TypeInfo = New HomeSeer.PluginSdk.Devices.Identification.TypeInfo With {.ApiType = HomeSeer.PluginSdk.Devices.Identification.EApiType.Sensor}
				hs.UpdatePropertyByRef(rptValue.Ref, EProperty.DeviceType, deviceApiType)


			End With
		End If
	End Sub


	''' <summary>
	''' Turns a control change on a feature into a REST call. The key is split at ":", so
	''' "Abode/Panel:Area1 Mode" gives "Abode/Panel" and "Area1 Mode", and Substring(6) removes
	''' "Abode/" to leave "Panel". The feature type after the colon chooses the request, body and
	''' retry count.
	''' </summary>
	Public Sub SendAbodeCommand(ByVal sSource As String, ByVal nControlValue As Double, ByVal sControlString As String)
		Dim sResult As String
		Dim rptValue As New MqttReport
		If MQTTReceiveDictionary.TryGetValue(sSource, rptValue) Then
			Dim arrSegments() As String = sSource.Split(":"c)
			arrSegments(0) = arrSegments(0).Substring(6)
			Dim sPanel As String = arrSegments(1)
			Dim iSend As Integer, sFileName As String
			Dim sRest As String = "/" & rptValue.Topic
			Dim sJson As String = Nothing
			If arrSegments(0) = "Panel" Then
				'Arm disarm the panel
				iSend = 0
				' Loop Until iSend > 3 allows up to four attempts, with iSend 0 to 3. A successful
				' reply returns at once.
				Do
					sRest = Replace(sRest, "$$LABEL:", sControlString)
					sResult = DoHttpRequest("PUT", sRest, sJson)
					If Not sResult.StartsWith("~") Then
						sLastModeCommandTopic = sSource
						' The panel's reply mode is shown as arming at first. The gateway mode
						' event that follows sets the final state and starts the exit countdown.
						Dim sCurrent As String = GetJSONItem("mode", sResult)
						If sCurrent = "away" Then
							sCurrent = "Arming - Away (Exit Timer Started)"
						ElseIf sCurrent = "home" Then
							sCurrent = "Arming - Home (Exit Timer Started)"
						Else
							sCurrent = ModeToStatus(sCurrent)
						End If
						If sCurrent <> "" Then
							' I will wait for the event to come in
							With rptValue
								.Payload = sCurrent
								.LastDate = Now
								.IsDirty = True
							End With
							SetDeviceValueString(rptValue)
							Console.WriteLine("Set Abode Panel Mode " & sSource & " " & sResult)
						Else
							hsWritelog(PLUGIN_NAME, "Unable to set Abode Panel Mode " & sSource & " " & sResult)
							Console.WriteLine("Unable to set Abode Panel Mode " & sSource & " " & sResult)
						End If
						Return
					End If
					hsWritelog("branelorMQTT Debug", "Abode Command " & sRest & " " & sJson & " Failed with response of " & sResult)
					iSend += 1
				Loop Until iSend > 3

			Else
				' A snapshot is a PUT with an empty body, tried up to four times. The new image
				' arrives later as a timeline capture event.
				If arrSegments(1) = "snapshot" Then
					sJson = ""
					iSend = 0
					Do
						sResult = DoHttpRequest("PUT", sRest, sJson)
						If Not sResult.StartsWith("~") Then
							Return
						End If
						iSend += 1
					Loop Until iSend > 3
					'Cuurently, the push of the button that grabs this image does nothing - likely because the camer is off.

				ElseIf arrSegments(1) = "privacy" Then
					iSend = 0
					' Privacy is sent once. Its topic has no leading "/", which DoHttpRequest
					' adds, and the privacy value from the reply becomes the feature's payload.
					sResult = DoHttpRequest("PUT", rptValue.Topic, Replace(rptValue.Template, "$$VALUE:", nControlValue.ToString))
					If Not sResult.StartsWith("~") Then
						Dim sPrivacy As String = GetJSONItem("privacy", sResult)
						With rptValue
							.Payload = sPrivacy
							.LastDate = Now
							.IsDirty = True
						End With
						SetDeviceValueString(rptValue)
					End If
					Return
				Else
					If arrSegments(1) = "brightness" Then

						sJson = Replace(rptValue.Template, "$$VALUE:", nControlValue.ToString)
						sResult = DoHttpRequest("POST", sRest, sJson)

						If sResult.StartsWith("~") Then hsWritelog(PLUGIN_NAME, "Abode Color Bulb On/Off Control is not functional")
						Return

					ElseIf arrSegments(1) = "color_temp" Then
						' Colour temperature, hue and saturation build their body here and are
						' sent by the shared POST loop below.
						sJson = Replace(rptValue.Template, "$$VALUE:", nControlValue.ToString)
					ElseIf arrSegments(1) = "switch" Then
						sJson = Replace(rptValue.Template, "$$LABEL:", sControlString.ToLower)
						sResult = DoHttpRequest("POST", sRest, sJson)

						If sResult.StartsWith("~") Then hsWritelog(PLUGIN_NAME, "Abode Color Bulb On/Off Control is not functional")
						Return

					ElseIf arrSegments(1) = "hue" Then
						Dim rptSaturation As MqttReport = MQTTReceiveDictionary(Replace(sSource, "hue", "saturation"))
						' If the partner feature has no numeric payload yet, it is set to a
						' default (saturation 50, hue 180) so the expanded template always
						' contains a number.
						If Not IsNumeric(rptSaturation.Payload) Then rptSaturation.Payload = "50"
						sJson = ExpandedPayload(Replace(rptValue.Template, "$$VALUE:", nControlValue.ToString), rptValue, "", 0, "")
					ElseIf arrSegments(1) = "saturation" Then
						Dim rptHue As MqttReport = MQTTReceiveDictionary(Replace(sSource, "saturation", "hue"))
						If Not IsNumeric(rptHue.Payload) Then rptHue.Payload = "180"
						sJson = ExpandedPayload(Replace(rptValue.Template, "$$VALUE:", nControlValue.ToString), rptValue, "", 0, "")

					ElseIf arrSegments(1) = "open" OrElse arrSegments(1) = "barrier" Then

						' Locks and barriers send {"status":<value>} by PUT to the device's
						' control URL, once, and the reply is only logged.
						sJson = Replace(rptValue.Template, "$$VALUE:", nControlValue.ToString)
						sResult = DoHttpRequest("PUT", rptValue.Topic, sJson)
						hsWritelog("branelorMQTT Debug", "Abode Control " & rptValue.Source & " " & arrSegments(1) & " with " & rptValue.Topic & " " & sJson & " returned " & sResult)
						Return
					Else
						hsWritelog("branelorMQTT Debug", "SendAbodeCommand do not recognize commandable device " & sSource)
						Return
					End If
				End If
			End If

			' Shared POST with up to four attempts. A reply naming idForPanel causes that device
			' to be fetched again so its features show the new state at once.
			iSend = 0

			Do
				sResult = DoHttpRequest("POST", sRest, sJson)
				If Not sResult.StartsWith("~") Then
					Dim sNewDeviceId As String = GetJSONItem("idForPanel", sResult)
					If sNewDeviceId <> "" Then
						Dim sDevice As String = GetDevice(sNewDeviceId)
						ParseDevice(sDevice)
					Else
						hsWritelog("branelorMQTT Debug", "Abode set " & arrSegments(1) & " " & sJson & " " & sResult)
					End If
					Return
				End If
				iSend += 1
			Loop Until iSend > 3
		Else
			hsWritelog("branelorMQTT Debug", "SendAbodeCommand cannot find record For sending To " & sSource)
		End If
	End Sub

	''' <summary>
	''' An event call (nValue below 0) sets the countdown to the panel's delay for the new mode when
	''' it is arming, and starts the timer if that delay is above 0. Any other mode sets it to 0 and
	''' stops. A tick reads the feature value, lowers it by one and stops at 0.
	''' </summary>
	Private Sub CountdownExit(ByVal sMode As String, ByVal nValue As Double)
		Dim nTimer As Double
		If nValue < 0 Then  'Only Event commands can invoke this Function
			If sMode.Contains("Arming") Then
				If sMode.Contains("Home") Then
					' Home arming reads the delay from AreasModes2, and every other arming mode
					' reads it from AreasModes1, both under area 1 of the last panel read.
					nTimer = oAbodePanel.Areas.Areas1.Modes.AreasModes2.Entry2
				Else
					nTimer = oAbodePanel.Areas.Areas1.Modes.AreasModes1.Entry2
				End If
				If nTimer > 0 Then exitTimer.Start()
			Else
				nTimer = 0
				exitTimer.Stop()
			End If
		Else
			nTimer = hs.GetPropertyByRef(iExitTimerRef, EProperty.Value)
			' A value of 0 or less is raised to 1 before the decrement, so the feature never goes
			' below 0: 30 becomes 29, and 0 stays 0 and stops the timer.
			If nTimer < 1 Then nTimer = 1
			nTimer -= 1
			If nTimer <= 0 Then exitTimer.Stop()
		End If
		If nTimer <= 0 Then
			hsWritelog("branelorMQTT Debug", "Abode Exit Timer Expired " & sMode & " " & nValue.ToString)
			Console.WriteLine("Abode Exit Timer Expired " & sMode & " " & nValue.ToString)
		End If

		hs.UpdateFeatureValueByRef(iExitTimerRef, nTimer)
	End Sub

	''' <summary>
	''' A JSON argument starts the countdown from its "timer" field, and a missing or non-numeric
	''' field gives 0. An empty argument is a timer tick that lowers the feature value by one and
	''' stops at 0.
	''' </summary>
	Private Sub CountdownEntry(ByVal sJSON As String)
		Dim nTimer As Double
		If sJSON <> "" Then
			Dim sTimer As String = GetJSONItem("timer", sJSON)
			If IsNumeric(sTimer) Then nTimer = CDbl(sTimer)
			If nTimer > 0 Then entryTimer.Start()
		Else
			nTimer = hs.GetPropertyByRef(iEntryTimerRef, EProperty.Value)
			If nTimer < 1 Then nTimer = 1
			nTimer -= 1
			If nTimer <= 0 Then entryTimer.Stop()
		End If
		If nTimer <= 0 Then
			hsWritelog("branelorMQTT Debug", "Abode Entry Timer Expired " & sJSON)
			Console.WriteLine("Abode Entry Timer Expired " & sJSON)
		End If
		hs.UpdateFeatureValueByRef(iEntryTimerRef, nTimer)
	End Sub

#End Region

	''' <summary>
	''' One queued capture. Filepath is the REST path from the event, and CameraId is the device id
	''' with ":" replaced by "^", which is used for the dictionary key and the folder name.
	''' </summary>
	Public Structure ImageInfo
		Dim Filepath As String
		Dim CameraId As String
	End Structure
	''' <summary>
	''' Session and socket state shared by every thread in the class. expires comes from the claims
	''' reply, lastMsgReceived is updated on each socket message, and the ping values are in
	''' milliseconds as the server sends them.
	''' </summary>
	Public Structure StateInfo
		Dim uuid As String
		Dim access_token As String
		Dim webSocketConnected As Boolean
		Dim cookies As String
		Dim token As String
		Dim localModeChange As String
		Dim expires As Date
		Dim webSocketConnectAttempt As Boolean
		Dim lastMsgReceived As Date
		Dim webSocketPingTimeout As Integer
		Dim webSocketSid As String
		Dim webSocketPingInterval As Integer
	End Structure
	''' <summary>
	''' Fields kept from the user reply. login also sets mfa_enabled to "1" when the server asks for
	''' MFA.
	''' </summary>
	Public Structure UserInfo
		Dim id As String
		Dim plan As String
		Dim mfa_enabled As String
	End Structure

End Class
