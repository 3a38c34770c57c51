' Keeps an MQTT client to the solar broker alive on a background loop and queues every received
' message for shared processing. The same loop counts down iDownloadSeconds by 20 on each pass and
' calls DownloadForecast when it runs out. DownloadForecast fetches a Solcast forecast over HTTP
' and spreads its estimates over eight devices, one per three-hour slot. The constructor creates
' those devices before the first download can store values. Reconnect and Disconnect drop the
' shared client so that the loop rebuilds it.
Imports System.Net
Imports System.Collections.Generic
Imports System.Threading

Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Authentication

Imports Scheduler
Imports MQTTnet.Client
Imports System.IO

Public Class Solar
	' Saved the mapping op solar MQTT short names to MqttReport

	Private oMQTTClient As ClientSetup
	''' <summary>
	''' ~1 and ~2 in this template are replaced by gSolarResourceID and gSolarApiKey in
	''' DoHttpRequest.
	''' </summary>
	Dim SOLCAST_URL As String = hs.GetINISetting("General", "SolcastURL", "https://api.solcast.com.au/rooftop_sites/~1/forecasts?format=json&api_key=~2", MQTT_INI_FILE)
	Const SOLCAST_HOST = "https://api.solcast.com.au"
	Const SOLCAST = "Solcast:"

	Dim SOLAR_PORT As Integer = CInt(hs.GetINISetting("General", "SolarMQTTPort", "1883", MQTT_INI_FILE))
	Const SOLAR_USER = ""
	Const SOLAR_PASS = ""

	''' <summary>
	''' Seconds in a day, the base that gSolarQuota is divided into to space the downloads.
	''' </summary>
	Const DOWNLOAD_SECONDS As Long = 86400
	''' <summary>
	''' Starts True so that the first failure to build a client is logged; it is then muted until a
	''' client is built again.
	''' </summary>
	Dim bSolarConnected As Boolean = True

	Dim iDownloadSeconds As Long = 0
	Dim bFirstTimeToday As Boolean = True
	''' <summary>
	''' The index of each name is the slot number that DownloadForecast computes, so the order must
	''' match that formula.
	''' </summary>
	Dim arrTimeName() As String = {"Early morning", "Late morning", "Early afternoon", "Late afternoon", "Early evening", "Late evening", "Early night", "Last night"}

	Public Sub New()

		' The loop starts on a pool thread before the devices below exist. An early download
		' simply skips any name not yet in MQTTReceiveDictionary.
		ThreadPool.QueueUserWorkItem(AddressOf StartMQTTThread)
		'do 8 times, early morning, late morning, early afternoon, late early, early evening, late evening, early night, last night
		Dim sIconPath As String = "/images/HomeSeer/status/"
		For i As Integer = 0 To arrTimeName.Length - 1
			Dim sSolarname As String = SOLCAST & arrTimeName(i)
			' Skipping names that are already registered keeps repeated construction from making
			' duplicate devices.
			If Not MQTTReceiveDictionary.ContainsKey(sSolarname) Then
				Dim mR As New MqttReport
				With mR
					.Init()
					.StatusType = StatusTypes.Number 'Normal MQTT source
					.Source = sSolarname
					.Accept = True
					' The report goes into the dictionary before it has a Ref. InitNewSensor then
					' assigns the Ref, and SaveReceive stores the report with it.
					MQTTReceiveDictionaryAdd(sSolarname, mR)
					.Ref = hsCommon.InitNewSensor(sSolarname, "")
					SaveReceive(mR)
				End With
				' The status graphic covers 0 to 100 and shows four decimals with a kW suffix,
				' matching the summed estimates written in DownloadForecast.
				Dim oValueRange As New HomeSeer.PluginSdk.Devices.ValueRange(0, 100)
				oValueRange.Prefix = ""
				oValueRange.Suffix = " kW"
				oValueRange.DecimalPlaces = 4
				hs.AddStatusGraphicToFeature(mR.Ref, New HomeSeer.PluginSdk.Devices.StatusGraphic(sIconPath & "electricity.gif", oValueRange))

				Dim typeInfo As New HomeSeer.PluginSdk.Devices.Identification.TypeInfo
				typeInfo.ApiType = CType(513, HomeSeer.PluginSdk.Devices.Identification.EApiType)
				hs.UpdatePropertyByRef(mR.Ref, CType(10, HomeSeer.PluginSdk.Devices.EProperty), typeInfo)
			End If
		Next
	End Sub

	Friend Sub Shutdown()
	End Sub
	''' <summary>
	''' Lets other code shorten or lengthen the countdown. Setting it to 0 triggers DownloadForecast
	''' on the next 20-second pass, but that call can still defer the download if the last one was
	''' too recent.
	''' </summary>
	Public Property SecondsToDownloadForecast() As Integer
		Get
			Return iDownloadSeconds
		End Get
		Set(value As Integer)
			iDownloadSeconds = value
		End Set
	End Property

	Public Sub StartMQTTThread()
		Dim sIP As String = "1"
		Dim sResponse() As String = {"Accepted", "Refused, unacceptable protocol version", "Refused, identifier rejected", "Refused, server unavailable", "Refused, bad username/password", "Refused not authorized"}
		Dim iConnectResponseCode As Byte = 0
		Dim iConnectionAttempts As Integer = 0

		Dim bWasConnected As Boolean = False
		Dim bDebug As Boolean = True

		Dim bSubscribed As Boolean = False
		Dim bThreadErrorLog As Boolean = True

		Dim oNetwork As New Network()

		' Each pass takes about 20 seconds of sleep, and shutdown is checked every 2 seconds.
		' While gSolarDisconnect is set, the loop only polls once a second and never connects.
		Do While Not gShutdown
			Try
				If gSolarDisconnect Then
					Thread.Sleep(1000)
					Continue Do
				End If
				'connect to the MQTT server if not yet connected
				If oMQTTClient Is Nothing OrElse Not oMQTTClient.isConnected Then

					If bDebug Then hsCommon.hsWritelog("mcsMQTT Debug", "Solar Not Connected Yet")

					Dim bCrypto As Boolean = False
					Dim oCrypto As X509Certificate2 = Nothing
					Dim oX509Certificate2 As X509Certificate2 = Nothing
					Dim eSslProtocol As SslProtocols = SslProtocols.None
					Dim eMqttProtocolVersion As MQTTnet.Formatter.MqttProtocolVersion = MQTTnet.Formatter.MqttProtocolVersion.V311

					Try
						' No TLS and no certificates are used, with MQTT 3.1.1.
						oMQTTClient = New ClientSetup(gSolarMQTTIP, SOLAR_PORT, bCrypto, oCrypto, oX509Certificate2, eSslProtocol, eMqttProtocolVersion, AddressOf ValidateBrokerCertificate)
						bSolarConnected = True
					Catch ex As Exception

						Dim sInnerException As String
						If ex.InnerException Is Nothing Then
							sInnerException = ""
						Else
							sInnerException = ":" & ex.InnerException.Message
						End If
						If bSolarConnected Then
							hsWritelog(PLUGIN_NAME, "Failed to Connect to Solar Server " & ex.Message & sInnerException)

							bSolarConnected = False
						End If
					End Try

					bSubscribed = False

					If bDebug Then hsCommon.hsWritelog("mcsMQTT Debug", "Thread Client Created for Solar Server")
					If oMQTTClient IsNot Nothing Then
						' The handler is attached to each newly built client, because a failed
						' connect discards the client and the next pass builds a fresh one.
						AddHandler oMQTTClient.MqttMsgPublishReceived, AddressOf client_MqttMsgPublishReceived

						Dim sName As String = PLUGIN_NAME & " Solar on " & Dns.GetHostName()
						Try
							Dim sUser As String = ""
							Dim sPass As String = ""
							' The will message "Offline" is registered on
							' gLWTTopic(eBroker.SOLAR).
							oMQTTClient.Connect(sName, sUser, sPass, gDefaultRetain, gDefaultQOS, True, gLWTTopic(eBroker.SOLAR), "Offline", True, 60)
							If bDebug Then hsCommon.hsWritelog("mcsMQTT Debug", "Solar Server Connect Response=" & iConnectResponseCode.ToString)
						Catch ex As Exception
							If gDebugLog Then
								Dim sInnerException As String
								If ex.InnerException Is Nothing Then
									sInnerException = ""
								Else
									sInnerException = ":" & ex.InnerException.Message
								End If
								hsWritelog("mcsMQTT Debug", "Connection attempt to Solar Assistant Server " & ex.Message & sInnerException)
							End If
							' Clearing the client makes the next pass retry the whole setup.
							oMQTTClient = Nothing
						End Try
					End If
					If iConnectResponseCode < 0 OrElse iConnectResponseCode > 5 Then
						hsCommon.hsWritelog("mcsMQTT Debug", "Connection attempt2 Failed to Solar Server Broker Response:" & iConnectResponseCode.ToString)
					End If

					If oMQTTClient IsNot Nothing Then
						' The range check keeps sResponse, which has six entries, from being
						' indexed out of bounds. Only the first five status lines are logged.
						If iConnectResponseCode < 0 OrElse iConnectResponseCode > 5 Then
							'received bad response from MQTT server
						Else
							If iConnectionAttempts < 5 Then
								iConnectionAttempts += 1
								hsCommon.hsWritelog("mcsMQTT Debug", "Solar Server Connection " & sResponse(iConnectResponseCode) & ", Connected=" & oMQTTClient.isConnected.ToString)
							End If
						End If
						If oMQTTClient.isConnected Then
							hsWritelog(PLUGIN_NAME, "Connected to Solar Server")

							If iConnectResponseCode <> 0 Then
								oMQTTClient = Nothing
							Else
								bWasConnected = True
								' If the subscribe fails, it is retried after the sleep below on
								' each later pass until it succeeds.
								bSubscribed = MQTTSubscribe()
							End If
						End If
					Else
						oMQTTClient = Nothing
					End If
				End If
				For i As Integer = 0 To 9
					Thread.Sleep(2000)
					If gShutdown Then
						hsWritelog("mcsMQTT Debug", "Solar Shutdown")
						Exit Sub
					End If
				Next
				If oMQTTClient IsNot Nothing AndAlso oMQTTClient.isConnected AndAlso Not bSubscribed Then
					bSubscribed = MQTTSubscribe()
				End If
				If bWasConnected Then
					If oMQTTClient Is Nothing OrElse Not oMQTTClient.isConnected Then
						'Not Connected anymore
						bWasConnected = False
					End If
				End If

				' Decrements by the 20 seconds just slept. The initial value is 0, so the first
				' pass downloads at once. The 3600 set here only stands if DownloadForecast exits
				' early, for example when the first slot's report is missing.
				iDownloadSeconds -= 20

				If iDownloadSeconds <= 0 Then
					iDownloadSeconds = 3600 'check again in an hour or in case of an error
					DownloadForecast()
				End If


			Catch ex As Exception
				If bThreadErrorLog AndAlso Not gShutdown Then
					' Only the first exception in the thread's lifetime is logged, to keep a
					' repeating fault from flooding the log.
					hsWritelogEx(PLUGIN_NAME, "Solar thread", ex)
					bThreadErrorLog = False
				End If
			End Try
		Loop

	End Sub
	Public Sub DownloadForecast()
		'If the last forecast download was too recent, wait
		Dim sSolarname As String = SOLCAST & arrTimeName(0)
		Dim mR As New MqttReport
		If Not MQTTReceiveDictionary.TryGetValue(sSolarname, mR) Then Exit Sub
		' The time since the first slot's report was last updated is used as the time of the last
		' successful download, because LastDate is set only after a successful parse.
		Dim iDiffSeconds = DateDiff(DateInterval.Second, mR.LastDate, Now())
		' A quota of 10, for example, gives 86400 / 10 * 10 / 9 = 9600 seconds. A quota of 0 makes
		' the value infinite, and the conversion to Long throws outside this method's Try, so the
		' exception reaches the thread loop's handler.
		Dim iForecastSeconds As Long = DOWNLOAD_SECONDS / gSolarQuota * 10 / 9		'Stay 10% below the daily quota. If quota is 50 then attempt every 32 minutes

		' The very first call ignores LastDate. A failed download leaves bFirstTimeToday
		' unchanged, so the next attempt also ignores it.
		If iDiffSeconds < iForecastSeconds AndAlso Not bFirstTimeToday Then
			iDownloadSeconds = iForecastSeconds - iDiffSeconds
			Exit Sub
		End If
		iDownloadSeconds = iForecastSeconds

		Try
			Dim sHTML As String = DoHttpRequest()
			' DoHttpRequest marks a failure by returning the error text prefixed with ~.
			If Not sHTML.StartsWith("~") Then
				bFirstTimeToday = False
				Dim oSolcastForecasts As SolcastForecasts = hsCommon.ToClass(Of SolcastForecasts)(sHTML, Nothing) 'Get error message if cannot deserialize class
				Dim dNow = Now()
				Dim dTomorrow = DateAdd(DateInterval.Day, 1, dNow)
				Dim dHours(7) As Double

				For Each oSolcastForecast As SolcastForecast In oSolcastForecasts.Forecasts
					Dim dLocal As DateTime = oSolcastForecast.period_end.ToLocalTime
					' Only periods that end within the next 24 hours are counted.
					If dLocal >= dNow AndAlso dLocal < dTomorrow Then
						Dim iHour As Integer = dLocal.Hour
						' Hour 8 gives 8/3 + 6 ≈ 8.67, which CInt rounds to 9, and 9 Mod 8 = 1,
						' Late morning. Each slot therefore covers three hours starting at hours
						' 23, 2, 5, 8 and so on. Hour 5 rounds to 8, which maps to slot 0, Early
						' morning.
						Dim iTimeFrame As Integer = CInt((iHour / 3) + 6) Mod 8
						' Estimates for the same slot are summed, so each device holds the total
						' over up to three hourly periods, or 0 if none fall in it.
						dHours(iTimeFrame) += oSolcastForecast.Pv_estimate
					End If
				Next
				For iTimeFrame = 0 To 7
					sSolarname = SOLCAST & arrTimeName(iTimeFrame)
					mR = New MqttReport
					If MQTTReceiveDictionary.TryGetValue(sSolarname, mR) Then
						With mR
							.IsDirty = True
							.LastDate = Now()
							.Payload = dHours(iTimeFrame).ToString
						End With
						SetDeviceValueString(mR)
					End If
				Next
			End If
		Catch ex As Exception
			hsWritelogEx(PLUGIN_NAME, "Solcast Request error", ex)
		End Try
	End Sub

	''' <summary>
	''' Runs on the client's callback. The message is only queued, tagged with the SOLAR broker,
	''' under the queue's SyncRoot lock. The event is then set to wake the queue's consumer.
	''' </summary>
	Public Sub client_MqttMsgPublishReceived(ByVal sender As Object, ByVal eventArg As MQTTnet.MqttApplicationMessage)
		Dim sTopic = eventArg.Topic
		Dim q As ReceiveQueueArgs = Nothing
		With q
			.EventArg = eventArg
			.Broker = eBroker.SOLAR
		End With
		SyncLock ReceiveQueue.SyncRoot
			ReceiveQueue.Enqueue(q)
		End SyncLock
		oReceiveQueueWaiting.Set()	'Signal receive queue handler that a message is in the queue
	End Sub

	Private Function MQTTSubscribe() As Boolean
		' The wildcard # subscribes to every topic on the broker. False on failure lets the loop
		' retry.
		Dim sTopic As String = "#"
		Dim topic() As String = {sTopic}
		Dim qos() As Byte = {gDefaultQOS}

		Try
			oMQTTClient.Subscribe(topic, qos)
		Catch ex As Exception
			hsWritelogEx("mcsMQTT Debug", "MQTT Subscribe", ex)
			Return False
		End Try

		Return True
	End Function
	''' <summary>
	''' Drops the client only if it is connected. The loop then builds a new one on its next pass.
	''' </summary>
	Friend Sub Reconnect()
		Try
			If oMQTTClient IsNot Nothing AndAlso oMQTTClient.isConnected Then
				oMQTTClient.Disconnect()
				oMQTTClient = Nothing
			End If
		Catch ex As Exception
			oMQTTClient = Nothing
		End Try
	End Sub
	''' <summary>
	''' Drops any client, whether or not it is connected. This does not set gSolarDisconnect, so the
	''' loop reconnects unless that flag is set elsewhere.
	''' </summary>
	Friend Sub Disconnect()
		Try
			If oMQTTClient IsNot Nothing Then
				oMQTTClient.Disconnect()
				oMQTTClient = Nothing
			End If
		Catch ex As Exception
			oMQTTClient = Nothing
		End Try
	End Sub
	Private Function DoHttpRequest() As String

		Dim sResult As String = ""
		Dim sError As String = ""

		Dim sHTML As String = ""

		' Collect any new cookies so we can pass them to the next call
		Dim newcookies = New List(Of String)()

		' ServicePointManager settings apply to the whole process, not just this request.
		ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

		' The certificate is accepted only when validation reports no policy errors.
		Dim ValidateServerCertificate As New System.Net.Security.RemoteCertificateValidationCallback(Function(se As Object, cert As System.Security.Cryptography.X509Certificates.X509Certificate,
chain As System.Security.Cryptography.X509Certificates.X509Chain, sslerror As System.Net.Security.SslPolicyErrors) sslerror = System.Net.Security.SslPolicyErrors.None)


		System.Net.ServicePointManager.ServerCertificateValidationCallback = ValidateServerCertificate
		System.Net.ServicePointManager.Expect100Continue = False
		System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

		Dim req As HttpWebRequest = DirectCast(WebRequest.Create(Replace(Replace(SOLCAST_URL, "~1", gSolarResourceID), "~2", gSolarApiKey)), HttpWebRequest)

		req.Method = "GET"
		req.Timeout = 10000
		req.Referer = SOLCAST_HOST
		req.Accept = "application/json, text/plain, */*"
		req.UserAgent = "Mozilla/5.0 (X11; Linux x86_64) AppleWebKit/537.36 (KHTML, Like Gecko) Chrome/72.0.3626.81 Safari/537.36"

		For Each cook As String In newcookies
			req.Headers.Add(cook)
		Next

		req.Host = SOLCAST_HOST.Substring(8)

		Dim sErrorGet As String = ""
		Dim sHTMLGet As String = ""
		Dim resp As HttpWebResponse = Nothing
		Try

			resp = DirectCast(req.GetResponse(), HttpWebResponse)
			Using sr As New StreamReader(resp.GetResponseStream())
				sHTMLGet = sr.ReadToEnd()
			End Using
			sHTMLGet = sHTMLGet
		Catch ex As Exception
			sErrorGet = ex.Message
			If ex.InnerException IsNot Nothing Then sErrorGet = sErrorGet & " " & ex.InnerException.Message
			' The ~ prefix is what DownloadForecast checks to tell an error apart from a forecast
			' body.
			sHTMLGet = "~" & sErrorGet
			hsWritelogEx(PLUGIN_NAME, "Solcast download failed due to ", ex)
		Finally
			' The response is closed even when reading the body fails.
			If resp IsNot Nothing Then
				resp.Close()
				resp.Dispose()
			End If
		End Try
		hsWritelog("mcsMQTT Debug", "Solar DoHttpResponse " & sHTMLGet)
		Return sHTMLGet
	End Function

End Class
